/*
 * Handlers for Revit application events that move the add-in's wall, door and window settings
 * between a Revit document, the static Data class, a SQLite config database and the current user's
 * registry. When a view is activated, the handler reads the project GUID stored in the document,
 * lets Data load from the document, and then applies the first saved parameter row whose
 * projectGuid matches that GUID. When a document is opened, the handler fills the shared
 * App.Named_guid field. When a document is closing, the handler writes the current static Data
 * values to the registry. Nothing is written unless the parameter key already exists there.
 */
using System;
using System.Linq;
using System.Data.SQLite;
using System.Diagnostics;
using System.Globalization;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.UI.Selection;
using VelvaTro;
using VelvaTro_Utils;
using Microsoft.Win32;

namespace DalroMex
{
    public class AppEventHandler
    {
        /// <summary>
        /// Runs on every view activation, so the settings are reloaded each time the user switches
        /// views. Any exception is caught here and sent to Trace, so a failure leaves Data partly
        /// updated but does not reach Revit.
        /// </summary>
        public static void AppEvent_ViewActivated_Handler(object sender, EventArgs args)
        {
            try
            {

                Document rvtDoc =
                    (args as ViewActivatedEventArgs).Document;

                string GUID_PROJECT_IDENTIFIER = "GUID_project_identifier";
                Guid named_guid = Guid.Empty;

                // The return value is ignored; the query below uses whatever GUID this call writes
                // to named_guid.
                NamedGuidStorage.Get(rvtDoc, GUID_PROJECT_IDENTIFIER, out named_guid, true);

                // Data.ObtainData runs before the database values are applied, so saved settings
                // override what it sets.
                Data.ObtainData(rvtDoc);

                DatabaseHelper db = new DatabaseHelper(App.ConfigDBFilePath);
                // Matches rows on the GUID's default string form, for example
                // "xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx" with lowercase hex digits.
                var data = db.GetItemData("SELECT * FROM MagicWallParameter WHERE projectGuid = '" + named_guid.ToString() + "'");
                if(data != null && data.Any())
                {
                    // If several rows share the GUID, only the first one returned is used.
                    var _data = data.First();

                    Data.DoorsFamilyName = _data.DoorsFamilyName;
                    // Each name is stored first and then resolved against the document. A family
                    // is chosen before its symbol, because the symbol calls receive only a name
                    // and no document.
                    Data.ChooseDoorFamily(rvtDoc, Data.DoorsFamilyName);

                    Data.DoorsFamilySymbolName = _data.DoorsFamilySymbolName;
                    Data.ChooseDoorFamilySymbol(Data.DoorsFamilySymbolName);

                    Data.WindowsFamilyName = _data.WindowsFamilyName;
                    Data.ChooseWindowFamily(rvtDoc, Data.WindowsFamilyName);

                    Data.WindowsFamilySymbolName = _data.WindowsFamilySymbolName;
                    Data.ChooseWindowFamilySymbol(Data.WindowsFamilySymbolName);

                    Data.DoorSelectionType = _data.DoorSelectionType;
                    Data.DoorHeight = _data.DoorHeight;
                    Data.DoorHeadheight = _data.DoorHeadheight;
                    Data.DoorFloorHeight = _data.DoorFloorHeight;
                    Data.WindowSelectionType = _data.WindowSelectionType;
                    Data.WindowHeight = _data.WindowHeight;
                    Data.WindowHeadheight = _data.WindowHeadheight;
                    Data.WallHeight = _data.WallHeight;
                    Data.WallSelectionType = _data.WallSelectionType;
                    Data.StartLevelName = _data.StartLevelName;
                    Data.StopLevelName = _data.StopLevelName;

                    Data.MaterialName = _data.MaterialName;
                    // The material is resolved in the same way, by name within rvtDoc.
                    Data.ChooseMaterial(rvtDoc, Data.MaterialName);

                    Data.NoPolylines = _data.NoPolylines;
                    Data.InsideWall = _data.InsideWall;
                    Data.OutsideWall = _data.OutsideWall;
                }
                
            }
            catch (Exception ex)
            {
                Trace.WriteLine(ex.Message);
                Trace.WriteLine(ex.StackTrace);
                Trace.Flush();
            }
        }


        public static void AppEvent_DocumentOpened_Handler(object sender, EventArgs args)
        {
            RegistryKey ospr_data = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall\\Parameter");
            if (ospr_data != null) ospr_data.Close();

            RevitAPIPostDocEventArgs revitAPIPostDocEventArgs = (RevitAPIPostDocEventArgs)args;
            if (revitAPIPostDocEventArgs != null)
            {
                Document rvtDoc = revitAPIPostDocEventArgs.Document;

                //大事
                string GUID_PROJECT_IDENTIFIER = "GUID_project_identifier";
                // A false last argument is tried first. The call is repeated with true only when
                // it returns false, and both calls write straight into App.Named_guid.
                bool db_has_own_named_guid = NamedGuidStorage.Get(rvtDoc, GUID_PROJECT_IDENTIFIER, out App.Named_guid, false);
                if (!db_has_own_named_guid)
                {
                    bool substituted = NamedGuidStorage.Get(rvtDoc, GUID_PROJECT_IDENTIFIER, out App.Named_guid, true);
                    // If both calls fail, the user sees an error and App.Named_guid keeps whatever
                    // the second call left in it.
                    if (!substituted)
                    {
                        Util.ErrorMsg("Something went wrong");
                        return;
                    }
                }
            }
        }


        /// <summary>
        /// Settings are saved only if the Parameter key already exists. OpenSubKey returns null for
        /// a missing key, and then the handler writes nothing.
        /// </summary>
        public static void AppEvent_DocumentClosing_Handler(object sender, EventArgs args)
        {
            //レジストリに保存
            using (RegistryKey ospr_data = Registry.CurrentUser.OpenSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall\\Parameter"))
            {
            if (ospr_data != null)
            {
                //デフォルトで「Current User」に対して「書き込み」権限が無い。
                using (RegistryKey writableKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\\RALDERIO\\REVIT\\2020\\MagicWall\\Parameter"))
                {
                // CreateSubKey opens the existing key with write access, and every value below
                // goes to that same key.
                Data data = new Data();

                RevitAPIPreDocEventArgs revitAPIPreDocEventArgs = (RevitAPIPreDocEventArgs)args;

                if (revitAPIPreDocEventArgs != null)
                {
                    Document rvtDoc = revitAPIPreDocEventArgs.Document;
                    NumberFormatInfo info = new NumberFormatInfo();
                    info.NumberDecimalSeparator = ".";
                    info.NumberGroupSeparator = ",";
                    // Saves the document's decimal symbol alongside the numbers, which are written
                    // below with ToString in the current culture.
                    writableKey.SetValue("decimalSymbolType", rvtDoc.GetUnits().DecimalSymbol.ToString());
                }


                // Selection types and level names are stored as string values, taken unchanged
                // from Data.
                writableKey.SetValue("wallSelectionType", Data.WallSelectionType);
                writableKey.SetValue("doorSelectionType", Data.DoorSelectionType);
                writableKey.SetValue("windowSelectionType", Data.WindowSelectionType);
                writableKey.SetValue("doorHeadheight", Data.DoorHeadheight.ToString());
                writableKey.SetValue("doorFloorHeight", Data.DoorFloorHeight.ToString());
                writableKey.SetValue("windowHeadheight", Data.WindowHeadheight.ToString());
                writableKey.SetValue("wallHeight", Data.WallHeight.ToString());
                writableKey.SetValue("doorHeight", Data.DoorHeight.ToString());
                writableKey.SetValue("windowHeight", Data.WindowHeight.ToString());
                writableKey.SetValue("startLevelName", Data.StartLevelName);
                writableKey.SetValue("stopLevelName", Data.StopLevelName);
                // Data.Material and the four family and symbol objects must be set before closing.
                // Their Name is read directly, and an exception here is not caught by this
                // handler.
                writableKey.SetValue("materialName", Data.Material.Name.ToString());
                writableKey.SetValue("windowsFamilyName", Data.WindowsFamily.Name.ToString());
                writableKey.SetValue("windowsFamilySymbolName", Data.WindowsFamilySymbol.Name.ToString());
                writableKey.SetValue("doorsFamilyName", Data.DoorsFamily.Name.ToString());
                writableKey.SetValue("doorsFamilySymbolName", Data.DoorsFamilySymbol.Name.ToString());
                //明示的にDWORD型で値を登録　documentにおいてはこっちのほうが気をつかう必要がない & ToString()の仕様でbooleanの出力が、ちょっと面倒くさいので回避

                writableKey.SetValue("insideWall", Data.InsideWall ? 1 : 0 , RegistryValueKind.DWord);
                writableKey.SetValue("outsideWall", Data.OutsideWall ? 1 : 0 , RegistryValueKind.DWord);
                }
            }
            }
        }

    }
}
