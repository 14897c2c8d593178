/*
 * Sets the add-in up inside Revit. OnStartup picks a culture for Data.Language from Revit's
 * language, loads the log4net setup from an xml file next to the assembly, and makes sure a
 * per-user registry key with settings and handbook and terms-of-use paths exists. It then hooks
 * FamilyInstanceUpdater to changes of family instances, subscribes AppEventHandler to document
 * events and finally builds the ribbon. The language comes first because the registry and ribbon
 * steps both read Data.Language.Name. OnShutdown removes document handlers and unregisters the
 * updater kept in the static m_fiUpdater.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Globalization;
using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.ApplicationServices;
using Microsoft.Win32;
using EvroTix;
using DalroMex;
using log4net.Config;
using log4net.Repository.Hierarchy;
using Transitions.Properties;
using Application = Autodesk.Revit.ApplicationServices.Application;
using Binding = Autodesk.Revit.DB.Binding;
using MessageBox = System.Windows.Forms.MessageBox;
namespace Transitions
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.UsingCommandData)]
	public class App : IExternalApplication
	{
		/// <summary>
		/// Compared with the "timestamp" registry value at startup: when that value is missing or
		/// differs, the whole Transitions key tree is deleted and rebuilt, so changing this
		/// constant resets each user's stored settings on their next start.
		/// </summary>
		private const int timestamp = 20140902;
		private static UIControlledApplication m_uiControlledApplication;
		/// <summary>
		/// Kept static so OnShutdown can unregister the same updater; if startup never got as far
		/// as creating it, OnShutdown's call throws and is caught there, returning Failed.
		/// </summary>
		private static FamilyInstanceUpdater m_fiUpdater;
		private static string AddInPath = typeof(App).Assembly.Location;
		private static string ButtonIconsFolder = Path.GetDirectoryName(AddInPath);
		public Result OnStartup(UIControlledApplication application)
		{
			try
			{
				LanguageType lt = application.ControlledApplication.Language;
				try
				{
					// LanguageCode returns null for languages it does not list: these get German,
					// as when it throws.
					Data.Language = LanguageCode(lt) ?? new CultureInfo("de-DE");
				}
				catch (Exception) { Data.Language = new CultureInfo("de-DE"); }
				string path = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				XmlConfigurator.Configure(new FileInfo(Path.Combine(path, "VelvaTro.log4net.xml")));
				try
				{
					RegistryKey rk = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter", true);
					if (rk != null)
					{
						// A stored value that is not a whole number makes int.Parse throw; the
						// catch below then writes it to Trace and skips the rest of this block,
						// including registering the updater, while the event subscriptions still
						// run.
						if (rk.GetValue("timestamp") == null || timestamp != int.Parse(rk.GetValue("timestamp").ToString()))
						{
							// The key is closed before its tree is deleted; the false argument
							// keeps a missing tree from throwing, and the reopen then returns
							// null, which sends control into the creation branch.
							rk.Close();
							Registry.CurrentUser.DeleteSubKeyTree(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions", false);
							rk = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter", true);
						}
					}
					if (rk == null)
					{
						rk = Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter");
						// Formats the current time as day, seconds, minutes, hour, month and
						// two-digit year; in .NET format strings lowercase mm is minutes and
						// uppercase MM is months.
						String dateiname = DateTime.Now.ToString("dd-ss-mm-HH-MM-yy");
						rk.SetValue("wallParam", dateiname, RegistryValueKind.String);
						rk.SetValue("timestamp", timestamp, RegistryValueKind.DWord);
					}
					// Only the de-DE culture gets the German file; en-US, fr-FR, it-IT and any
					// other culture get the _E file. Both paths are rewritten on every start, so a
					// language change takes effect at the next start.
					string HandbookPath = Path.Combine(path, Data.Language.Name == "de-DE" ? @"..\REVIT_TOOOLBOX_Handbuch.exe" : @"..\REVIT_TOOOLBOX_Handbuch_E.exe");
					rk.SetValue("HandbookPath", HandbookPath, RegistryValueKind.String);
					string TermsOfUsePath = Path.Combine(path, Data.Language.Name == "de-DE" ? @"..\REVIT_TOOOLBOX_termsOfUse.pdf" : @"..\REVIT_TOOOLBOX_termsOfUse_E.pdf");
					rk.SetValue("TermsOfUsePath", TermsOfUsePath, RegistryValueKind.String);
					rk.Close();
					/* Initialize Updater*/
					m_uiControlledApplication = application;
					m_fiUpdater = new FamilyInstanceUpdater(m_uiControlledApplication.ActiveAddInId);
					UpdaterRegistry.RegisterUpdater(m_fiUpdater);
					// An optional updater lets documents changed by it open without a warning
					// where the add-in is not loaded.
					UpdaterRegistry.SetIsUpdaterOptional(m_fiUpdater.GetUpdaterId(), true);
					ElementClassFilter familyInstanceFilter = new ElementClassFilter(typeof(FamilyInstance));
					// ChangeTypeAny makes any change to a FamilyInstance fire this trigger.
					UpdaterRegistry.AddTrigger(m_fiUpdater.GetUpdaterId(), familyInstanceFilter, Element.GetChangeTypeAny());
				}
				catch (Exception e)
				{
					Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
					Trace.Indent();
					Trace.WriteLine(e.StackTrace);
					Trace.Unindent();
					Trace.Flush();
				}
				// Created and Opened share one handler; it takes plain EventArgs and casts to
				// RevitAPIPostDocEventArgs, the base of both argument types.
				application.ControlledApplication.DocumentCreated += new EventHandler<DocumentCreatedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
				application.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(AppEventHandler.AppEvent_DocumentOpened_Handler);
				application.ControlledApplication.DocumentClosing += AppEventHandler.AppEvent_DocumentClosing_Handler;
			}
			catch (Exception a)
			{
				// Any failure outside the inner try, such as in the log4net setup or the event
				// subscriptions, stops startup here before the ribbon is built.
				MessageBox.Show(a.ToString());
				return Result.Failed;
			}
			try
			{
				CreateRibbonPanel(application);
				return Result.Succeeded;
			}
			catch (Exception ert)
			{
				MessageBox.Show(ert.ToString(), "RALDERIO Tools");
				return Result.Failed;
			}
		}
		public Result OnShutdown(UIControlledApplication application)
		{
			try
			{
				application.ControlledApplication.DocumentOpened -= AppEventHandler.AppEvent_DocumentOpened_Handler;
				application.ControlledApplication.DocumentClosing -= AppEventHandler.AppEvent_DocumentClosing_Handler;
				UpdaterRegistry.UnregisterUpdater(m_fiUpdater.GetUpdaterId());
			}
			catch (Exception e)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, e.Message));
				Trace.Indent();
				Trace.WriteLine(e.StackTrace);
				Trace.Unindent();
				Trace.Flush();
				return Result.Failed;
			}
			return Result.Succeeded;
		}
		private static void CreateRibbonPanel(UIControlledApplication application)
		{
			/* Tab vertretten ? */
			bool tabexist = true;
			/* Panel vertretten?*/
			bool panelexist = false;
			var assemblyExe = Assembly.GetExecutingAssembly().FullName;
			var assemblyPath = typeof(App).Assembly.Location;
			var myFolder = Path.GetDirectoryName(assemblyPath);
			try
			{
				List<RibbonPanel> allRibbonPanels_RALDERIO = application.GetRibbonPanels("RALDERIO");
				foreach (RibbonPanel item in allRibbonPanels_RALDERIO)
				{
					if (item.Name == "RALDERIO")
					{
						panelexist = true;
					}
				}
			}
			catch (Exception ex)
			{
				// With no tab, the tab is created here; if creating it throws too, the exception
				// leaves this method and OnStartup's second catch reports Failed.
				tabexist = false;
				panelexist = false;
				application.CreateRibbonTab("RALDERIO");
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
				Trace.Indent();
				Trace.WriteLine(ex.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
			try
			{
				// The Support panel is only made when it was not found, since creating a panel
				// whose name already exists on the tab throws.
				if (!tabexist || !panelexist) /* erstelle RALDERIO Panel */
				{
					RibbonPanel raldeRioPanel3 = application.CreateRibbonPanel("RALDERIO", "RALDERIO");
					raldeRioPanel3.Enabled = true;
					raldeRioPanel3.Visible = true;
					// The Support button runs the Support dialog of the ApplicationsManager (EvroTix).
					PushButtonData raldeRioPushButtonData = new PushButtonData("ServicePush", "Support",  typeof(EvroTix.SupportDialog).Assembly.Location, "EvroTix.SupportDialog");
					PushButton pushButtonService = raldeRioPanel3.AddItem(raldeRioPushButtonData) as PushButton;
					// These are plain file paths used as absolute URIs; if loading one fails,
					// SetImages traces it and the button goes on without an image.
					SetImages(pushButtonService, Path.Combine(ButtonIconsFolder, "images\\ralderio_logo32.png"), Path.Combine(ButtonIconsFolder, "images\\CreateWall-S.png"));
					pushButtonService.ToolTip = "RALDERIO MELROZO Support.";
				}
				// The tools panel is created on every call, named from the settings value; if that
				// name is already taken, the catch below only traces it and no buttons are added.
				RibbonPanel raldeRioPanel2 = application.CreateRibbonPanel("RALDERIO", Properties.Settings.Default.RibbonTabName);
				raldeRioPanel2.Enabled = true;
				raldeRioPanel2.Visible = true;
				// Chosen by language like the handbook path: de-DE gets the German file, every
				// other culture the _E one.
				string HelpPath = Data.Language.Name == "de-DE" ? Path.Combine(myFolder, "..\\REVIT_TOOOLBOX_Handbuch.pdf") : Path.Combine(myFolder, "..\\REVIT_TOOOLBOX_Handbuch_E.pdf");
				ContextualHelp contextHelp = new ContextualHelp(ContextualHelpType.ChmFile, HelpPath);
				SplitButtonData splitButtonData = new SplitButtonData("SplitGroup1", "Split Group 1");
				SplitButton splitButton = raldeRioPanel2.AddItem(splitButtonData) as SplitButton;
				// The last argument must be the full name of an IExternalCommand class in the
				// assembly at assemblyPath, or Revit cannot run the button.
				PushButtonData pushButtonData1 = new PushButtonData("CreateTransition", Resources.VelvaTro.Transition_piece,  assemblyPath, "Transitions.CreateTransitionPiece");
				PushButtonData pushButtonData2 = new PushButtonData("CreateFloor", Resources.VelvaTro.Floor_piece,  assemblyPath, "Transitions.CreateOffsetPiece");
				PushButtonData pushButtonData3 = new PushButtonData("Duct_Calculator", Resources.VelvaTro.Duct_Calculator,  assemblyPath, "Transitions.RevitCommand");
				PushButton pushButton1 = splitButton.AddPushButton(pushButtonData1);
				SetImages(pushButton1, "pack://application:,,,/" + assemblyExe + ";component/Resources/Übergang32.png", null);
				pushButton1.SetContextualHelp(contextHelp);
				PushButton pushButton2 = splitButton.AddPushButton(pushButtonData2);
				SetImages(pushButton2, "pack://application:,,,/" + assemblyExe + ";component/Resources/Etage32.png", null);
				pushButton2.SetContextualHelp(contextHelp);
				PushButton pushButton3 = splitButton.AddPushButton(pushButtonData3);
				SetImages(pushButton3, "pack://application:,,,/" + assemblyExe + ";component/Resources/Calc_icon.png", "pack://application:,,,/" + assemblyExe + ";component/Resources/Calc_icon_small.png");
				pushButton3.ToolTip = Resources.VelvaTro.ToolTipS;
				pushButton3.SetContextualHelp(contextHelp);
				splitButton.CurrentButton = pushButton1;
				// Any exception in this block is only traced, so a panel may be left half built
				// while OnStartup still reports Succeeded.
				EvroTix.App.registerPanel(); /*ApplicationsManager */
			}
			catch (Exception a)
			{
				Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, a.Message));
				Trace.Indent();
				Trace.WriteLine(a.StackTrace);
				Trace.Unindent();
				Trace.Flush();
			}
		}
		/// <summary>
		/// Sets a button's images. Where WPF is missing (Mono) the images can't be made: the
		/// button stays without them and the ribbon is built on.
		/// </summary>
		private static void SetImages(PushButton button, string largeImage, string image)
		{
			try
			{
				LoadImages(button, largeImage, image);
			}
			catch (Exception e)
			{
				Trace.WriteLine(string.Format("[{0}]:{1} {2}", DateTime.Now, button.Name, e.Message));
			}
		}
		/// <summary>
		/// Throws on a relative path or an image that cannot be read, and SetImages catches it; the
		/// small image is left unset when image is null.
		/// </summary>
		private static void LoadImages(PushButton button, string largeImage, string image)
		{
			button.LargeImage = new BitmapImage(new Uri(largeImage, UriKind.Absolute));
			if (image != null)
			{
				button.Image = new BitmapImage(new Uri(image, UriKind.Absolute));
			}
		}
			public static void SetTextBoxValue(Object sender, TextBoxEnterPressedEventArgs args)
		{
			MessageBox.Show("New wall's mark changed.", "TextBox EnterPressed Event");
		}
		/// <summary>
		/// Maps Revit's language to a culture: German to de-DE, French and Italian to their own
		/// cultures, the other listed languages to en-US, and any unlisted one to null. Only the
		/// German case also sets the calling thread's UI culture.
		/// </summary>
		private static CultureInfo LanguageCode(LanguageType lt)
		{
			CultureInfo spracheDialog = null;
				switch (lt) /*enum LanguageType*/
			{
				case LanguageType.German:
					spracheDialog = Thread.CurrentThread.CurrentUICulture = new CultureInfo("de-DE"); /*zeige KontextMenu auf deutsch*/
					break;
				case LanguageType.English_USA:
				case LanguageType.English_GB:
				case LanguageType.Spanish:
				case LanguageType.Dutch:
				case LanguageType.Chinese_Simplified:
				case LanguageType.Chinese_Traditional:
				case LanguageType.Japanese:
				case LanguageType.Korean:
				case LanguageType.Russian:
				case LanguageType.Czech:
				case LanguageType.Polish:
				case LanguageType.Hungarian:
				case LanguageType.Brazilian_Portuguese:
					spracheDialog = new CultureInfo("en-US"); /*zeige Kontextmenu unbedingt auf englisch*/
					break;
				case LanguageType.French:
					spracheDialog = new CultureInfo("fr-FR");
					break;
				case LanguageType.Italian:
					spracheDialog = new CultureInfo("it-IT");
					break;
			}
			return spracheDialog;
		}
	}
	public class AppEventHandler
	{
		public static void AppEvent_DocumentOpened_Handler(object sender, EventArgs args)
		{
			RegistryKey rk = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter");
			if (rk != null) rk.Close();
			RevitAPIPostDocEventArgs docArgs = args as RevitAPIPostDocEventArgs;
			if (docArgs != null)
			{
				Autodesk.Revit.DB.Document doc = docArgs.Document;
			}
		}
		public static void AppEvent_DocumentClosing_Handler(object sender, EventArgs args)
		{
			RegistryKey rk = Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter");
			if (rk != null)
			{
				// CreateSubKey on an existing key just opens it, so this call creates nothing; the
				// returned handle is closed at once.
				Registry.CurrentUser.CreateSubKey(@"SOFTWARE\RALDERIO\REVIT\2019\Transitions\Parameter").Close();
				Data data = new Data();
				RevitAPIPreDocEventArgs docArgs = args as RevitAPIPreDocEventArgs;
				if (docArgs != null)
				{
					Autodesk.Revit.DB.Document doc = docArgs.Document;
				}
				// A fixed format with '.' as decimal and ',' as group separator: 1234.5 with
				// format N1 gives 1,234.5 whatever the user's culture.
				NumberFormatInfo nfi = new NumberFormatInfo();
				nfi.NumberDecimalSeparator = ".";
				nfi.NumberGroupSeparator = ",";
				rk.Close();
			}
		}
	}
}
