/*
 * Revit command that loads the openings whose model values differ from a chosen SQLite database
 * and shows the exchange form for them. It ends with Cancelled when the licence check fails,
 * closes any open transfer read and write forms, stores the result of
 * OpeningsTransferHelper.ReadElementDBParameters in App.OpeningsList, and then opens the exchange
 * form.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Microsoft.Win32;
using System.Data.SQLite;

using VelvaTro_Utils;


namespace LanvaRen
{
   [Transaction(TransactionMode.Manual)]
   public class AdjustOpeningsParameters : IExternalCommand
   {
      public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
      {
         UIApplication uiApp = commandData.Application;
         UIDocument uiDoc = uiApp.ActiveUIDocument;
         Autodesk.Revit.ApplicationServices.Application app = uiApp.Application;
         Autodesk.Revit.DB.Document doc = uiDoc.Document;

         string aktView = doc.Title;
         string aktPath = doc.PathName;

         DalroMex.Manager myManager = DalroMex.Manager.Instance;
         bool valid = myManager.IsValidLicense(false);
         if (!valid)
         {
            return Autodesk.Revit.UI.Result.Cancelled;
         }

         if (null != App.ThisApp.MyOTWriteForm)
            App.ThisApp.MyOTWriteForm.Close();
         if (null != App.ThisApp.MyOTReadForm)
            App.ThisApp.MyOTReadForm.Close();

         // The read asks for the database file and password itself; an exception from it is
         // rethrown, so it leaves Execute before the form opens.
         App.OpeningsList = OpeningsTransferHelper.ReadElementDBParameters(doc);

         // Hauptform mit Selektion starten
         App.ThisApp.ShowOTXchangeForm(commandData.Application);


         return Result.Succeeded;
      }
   }
}
