using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using EvroTix;
using System;
using System.Globalization;
using System.Threading;
using View = Autodesk.Revit.DB.View;

namespace Referenced_Element_Planer
{
    public partial class RevitApplication : IExternalApplication
    {
        /// <summary>
        /// Culture chosen once at startup from the host language; null until OnStartup runs.
        /// </summary>
        public static CultureInfo LgType { get; private set; } = null;

        Result IExternalApplication.OnStartup(UIControlledApplication application)
        {
            try
            {
                LgType = LanguageCode(application.ControlledApplication.Language) ?? new CultureInfo("de-DE");
            }
            catch (Exception)
            {
                // If the host language cannot be read or mapped, German is used as the fallback.
                LgType = new CultureInfo("de-DE");
            }
            // The UI culture is set before the ribbon is built so resource strings for the button
            // come out in the chosen language.
            Data.Language = Thread.CurrentThread.CurrentUICulture = LgType;
            CreateRibbonPanel(application, typeof(RevitCommand));
            return Result.Succeeded;
        }

        Result IExternalApplication.OnShutdown(UIControlledApplication application) => Result.Succeeded;

        /// <summary>
        /// Returns null for any language not listed (OnStartup then takes German); only German,
        /// French and Italian get their own culture, the rest use English.
        /// </summary>
        public static CultureInfo LanguageCode(LanguageType lt)
        {
            CultureInfo lgT = null;
            switch (lt)
            {
                // The German case also sets the thread UI culture directly, unlike the others.
                case LanguageType.German: lgT = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE"); break;
                case LanguageType.English_USA: lgT = new CultureInfo("en-US"); break;
                case LanguageType.French: lgT = new CultureInfo("fr-FR"); break;
                case LanguageType.Italian: lgT = new CultureInfo("it-IT"); break;
                case LanguageType.Spanish: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Dutch: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Russian: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Czech: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Polish: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Hungarian: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Chinese_Simplified: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Chinese_Traditional: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Japanese: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Korean: lgT = new CultureInfo("en-US"); break;
                case LanguageType.Brazilian_Portuguese: lgT = new CultureInfo("en-US"); break;
            }
            return lgT;
        }
    }


	/// <summary>
	/// This Revit API external command opens the planer form, or brings an already open one back to the front
	/// </summary>
	[Transaction(TransactionMode.Manual)]
	public class RevitCommand : IExternalCommand
	{
		/// <summary>
		/// Static so that a second click of the command reuses the one open window instead of
		/// opening another.
		/// </summary>
		private static Forms.ElementPlanerForm Form { get; set; } = null;

        /// <summary>
		/// This is the external command Execute method - the Execute method is called directly after the user has selected our button (see link to <see cref="RevitApplication.CreateRibbonPanel(UIControlledApplication, Type)"/> & <see cref="RevitCommand"/> objects as they are needed for our CreateRibbonPanel method)
		/// </summary>
		/// <param name="commandData">provides the active document the form is opened for</param>
		/// <param name="message">not used; required by the interface</param>
		/// <param name="elements">this variable is necessary for our method to be constructed</param>
		/// <returns>Succeeded, or Failed if the form could not be opened</returns>
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			UIApplication uiApp = commandData.Application;
			UIDocument uiDoc = uiApp.ActiveUIDocument;
			Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
			Autodesk.Revit.DB.Document doc = uiDoc.Document;
			try
			{
				if (Form == null)
				{
					// The form is bound to the document active at the first click; later clicks
					// only bring it back, even if another document is active then.
					Form = Forms.ElementPlanerForm.Instance(doc);
					Form.FormClosed += Form_FormClosed;
					// Shown modeless so the user can keep working in the model while it stays
					// open.
					Form.Show();
				}
				else
				{
					// Restoring a minimized window is needed because BringToFront alone does not
					// unminimize it.
					if (Form.WindowState.Equals(System.Windows.Forms.FormWindowState.Minimized))
					{
						Form.WindowState = System.Windows.Forms.FormWindowState.Normal;
					}
					else
					{
						Form.BringToFront();
					}
				}
				return Result.Succeeded;
			}
			catch (Exception ex)
			{
				System.Windows.Forms.MessageBox.Show(string.Format(Resources.VelvaTro.ErrorProgramFailedToStart, ex.Message), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				return Result.Failed;
			}
		}

		private void Form_FormClosed(object sender, System.Windows.Forms.FormClosedEventArgs e)
		{
			// Unsubscribing and clearing the reference lets the next command call create a new
			// form after this one is closed.
			Form.FormClosed -= Form_FormClosed;
			Form = null;
		}
	}
}
