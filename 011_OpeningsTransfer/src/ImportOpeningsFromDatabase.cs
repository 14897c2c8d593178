/*
 * Revit command that, after a license check, closes the write form and replaces the shared
 * App.OpeningsList with element parameters read from the active document. It then shows the read
 * form. The file also holds a small record of a template path, a default name and a list of names,
 * and a map from Revit language to a three-letter code.
 */
using System.Collections.Generic;
using System.Windows.Forms;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using Form = System.Windows.Forms.Form;

namespace OpeningsTransfer
{
	[Transaction(TransactionMode.Manual)]
	public class ImportOpeningsFromDatabase : IExternalCommand
	{
		private class ArchFamiliesObject
		{
			public string TemplatePath { get; private set; }
			public string DefaultName { get; private set; }
			public List<string> TemplateNames { get; private set; }

			public ArchFamiliesObject(string templatePath, string defaultName)
			{
				this.TemplatePath = templatePath;
				this.DefaultName = defaultName;
				this.TemplateNames = new List<string>();
			}

			/// <summary>
			/// Appends without checking for null or duplicates and always returns true.
			/// </summary>
			public bool AddName(string name)
			{
				this.TemplateNames.Add(name);
				return true;
			}
		}

		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			if (!DalroMex.Manager.Instance.IsValidLicense(false))
			{
				return Result.Cancelled;
			}
			return Run(commandData);
		}

		internal Result Run(ExternalCommandData commandData)
		{
			UIApplication uiApp = commandData.Application;
			UIDocument uiDoc = uiApp.ActiveUIDocument;
			Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
			Document doc = uiDoc.Document;
			string docTitle = doc.Title;
			string docPath = doc.PathName;

			// Only the write form is closed here, and an open read form is left as it is before
			// ShowOTReadForm is called.
			if (App.ThisApp.MyOTWriteForm != null)
			{
				App.ThisApp.MyOTWriteForm.Close();
			}

			App.OpeningsList = OpeningsTransferHelper.ReadElementParameters(doc);

			// The read form is shown even when the list is empty.
			App.ThisApp.ShowOTReadForm(commandData.Application);

			return Result.Succeeded;
		}

		/// <summary>
		/// For example, LanguageType.French gives "FRA", while any language not listed, such as an
		/// English variant other than English_USA, returns null.
		/// </summary>
		private static string LanguageCode(LanguageType lt)
		{
			switch (lt)
			{
				case LanguageType.German:
					return "DEU";
				case LanguageType.English_USA:
					return "ENU";
				case LanguageType.French:
					return "FRA";
				case LanguageType.Dutch:
					return "NLD";
				case LanguageType.Spanish:
					return "ESP";
				case LanguageType.Hungarian:
					return "HUN";
				case LanguageType.Russian:
					return "RUS";
				default:
					return null;
			}
		}
	}
}
