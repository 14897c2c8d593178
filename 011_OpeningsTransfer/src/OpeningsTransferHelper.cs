/*
 * Reads "AUSSP" generic-model openings from a Revit document into DataItem objects keyed by
 * element UniqueId, in two ways. ReadElementParameters uses model values only: ids, timestamps,
 * family names, location, levels and orientations, then hands each item to InsertParamsInList.
 * ReadElementDBParameters does not ask for a file when refreshOnly is set; otherwise
 * ChooseDatabase asks for a SQLite file and password. It then loads the CAx_Openings table and
 * decides whether the model's ids match the exported or the imported id column. It keeps only
 * items whose compared Revit values differ from the stored row. Both methods set App.TimeStamp,
 * and the database path also sets App.FieldIdx and may add a FromUser column to the file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using VelvaTro_Utils;
using Microsoft.Win32;
using OpeningsTransfer.Resources;
using System.Data.SQLite;
using static OpeningsTransfer.RequestHandler;

namespace OpeningsTransfer
{
    // the resource class, not DalroMex's namespace VelvaTro
    using VelvaTro = OpeningsTransfer.Resources.VelvaTro;
    public class OpeningsTransferHelper
    {
        /// <summary>
        /// Builds one DataItem per "AUSSP" opening, pairing Revit values (ParaDict) with the stored
        /// database row (DataDict), and returns only items where some compared value set
        /// otherWrote. Returns an empty map on cancel or on an empty model, and null when no
        /// stored row matches any element's id; an exception is traced and passed on.
        /// </summary>
        public static Dictionary<string, DataItem> ReadElementDBParameters(Autodesk.Revit.DB.Document doc, bool refreshOnly = false, bool elementsNeccessary = true)
        {
            // The map stays empty when there are no instances, when a dialog is cancelled, or when
            // no compared value differs; errors are rethrown instead of giving a partial map.
            var elements = new Dictionary<string, DataItem>();
            try
            {
                // The Where makes familyInstances a deferred query over the collector, so Any, the
                // id set and the main loop each enumerate it again, all inside this using block.
                using (var collector = new FilteredElementCollector(doc))
                {
                    // Links, hidden and invalid elements are left out; the "AUSSP" test further
                    // down decides which elements get processed.
                    var familyInstances = collector.WhereElementIsNotElementType()
                        .OfCategory(BuiltInCategory.OST_GenericModel)
                        .OfClass(typeof(FamilyInstance))
                        .Where(e => !e.IsExternalFileReference() && !e.IsHidden(doc.ActiveView) && e.IsValidObject);

                    // With elementsNeccessary false, an empty model still goes on to the dialogs
                    // and the query, and the loops below then produce an empty result.
                    if (elementsNeccessary && !familyInstances.Any())
                    {
                        // The TopMost form acts as owner, so the message box appears in front of
                        // other windows; the form is disposed right after.
                        using (var form = new Form() { TopMost = true })
                        {
                            MessageBox.Show(form, VelvaTro.NoCaxElementsInProject, "Elemente importiert");
                        }

                        return elements;
                    }

                    var uniqueIds = new HashSet<string>();
                    // One timestamp is taken per call and written as LastWrite into every item of
                    // this run, so all of them share it.
                    App.TimeStamp = DateTime.Now;
                    // With refreshOnly no dialog is shown and App.ThisApp.FileName is used as it
                    // stands; otherwise a cancelled file or password dialog ends the call with the
                    // empty map.
                    if (!refreshOnly && !ChooseDatabase())
                    {
                        ///// no database to use or create/open
                        return elements;
                    }

                    // Opens the file named in App.ThisApp.FileName as a SQLite version 3 database;
                    // the connection and the command are disposed when their blocks end.
                    using (var cn = new SQLiteConnection($"Data Source={App.ThisApp.FileName};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;"))
                    {
                        using (var cmd = new SQLiteCommand())
                        {
                            cmd.Connection = cn;
                            // Rows whose ImportedUniqueId equals the text of Guid.Empty are left
                            // out; the pattern holds no wildcard characters, so NOT LIKE acts as
                            // an inequality test.
                            cmd.CommandText = @"SELECT * FROM CAx_Openings WHERE ImportedUniqueId NOT LIKE '" + Guid.Empty + "'"; 
                            cn.Open();
                            // Reset before matching, so a column choice from an earlier call
                            // cannot decide which id column is used now.
                            App.FieldIdx = TransferIndex.Undefined;
                            var uniqueIdTable = new DataTable("uniqueIds");
                            SQLiteDataReader reader = cmd.ExecuteReader();
                            // Load reads the whole reader into the table; the loaded rows count as
                            // current, so the CurrentRows filters below see all of them.
                            uniqueIdTable.Load(reader, LoadOption.OverwriteChanges);
                            var rowCount = uniqueIdTable.Rows.Count;

                            // Older database files lack FromUser. The column is added to both the
                            // loaded table and the file, so later reads of dbRow["FromUser"]
                            // succeed.
                            if (!uniqueIdTable.Columns.Contains("FromUser"))
                            {
                                // The rows that are already loaded hold DBNull in the added
                                // column, and that DBNull is what FromUser later carries into
                                // DataDict.
                                uniqueIdTable.Columns.Add("FromUser", typeof(int));
                                cmd.CommandText = @"ALTER TABLE CAx_Openings ADD FromUser INT NULL";
                                cmd.ExecuteNonQuery();
                            }
                            // The set holds the ids of every visible generic-model instance, not
                            // only AUSSP ones, and it is used only for choosing the id column.
                            uniqueIds = new HashSet<string>(familyInstances.Select(e => (e as FamilyInstance).UniqueId));

                            // The model's ids are searched first in ExportedUniqueId; the first id
                            // found there makes that column the key for every row and ends the
                            // search.
                            foreach (var uniqueId in uniqueIds)
                            {
                                // For an id without wildcard characters, the LIKE filter behaves
                                // as an equality test against the stored column.
                                var dv = new DataView { Table = uniqueIdTable, RowFilter = "ExportedUniqueId LIKE '" + uniqueId + "'", RowStateFilter = DataViewRowState.CurrentRows };
                                if (dv.Count > 0)
                                {
                                    // Making the column the primary key needs its values to be
                                    // unique and non-null; otherwise setting it throws, and the
                                    // catch traces and rethrows.
                                    uniqueIdTable.PrimaryKey = new[] { uniqueIdTable.Columns["ExportedUniqueId"] };
                                    App.FieldIdx = TransferIndex.ExportIdx;
                                    break;
                                }
                            }
                            // The imported column is tried only when no model id appears as an
                            // exported id, so ExportIdx wins when both columns would match.
                            if (App.FieldIdx == TransferIndex.Undefined)
                            {
                                foreach (var uniqueId in uniqueIds)
                                {
                                    var dv = new DataView { Table = uniqueIdTable, RowFilter = "ImportedUniqueId LIKE '" + uniqueId + "'", RowStateFilter = DataViewRowState.CurrentRows };
                                    if (dv.Count > 0)
                                    {
                                        uniqueIdTable.PrimaryKey = new[] { uniqueIdTable.Columns["ImportedUniqueId"] };
                                        App.FieldIdx = TransferIndex.ImportIdx;
                                        break;
                                    }
                                }
                            }

                            // The numeric value of App.FieldIdx is used as the column position, so
                            // each row is keyed by its id in the chosen column; a duplicate or
                            // null key makes ToDictionary throw.
                            var values = uniqueIdTable.AsEnumerable().ToDictionary(row => row.Field<string>((int)App.FieldIdx), row => (object)row);
                            uniqueIdTable.Dispose();

                            // Every instance is visited again so that its Symbol and parameters
                            // can be read; a non-AUSSP instance builds an item that is then
                            // dropped.
                            foreach (var element in familyInstances)
                            {
                                // CAx_KZ is read from the family type (Symbol), not the instance,
                                // so all instances of one type share the value that selects them.
                                var parameter = (element as FamilyInstance).Symbol.LookupParameter("CAx_KZ");

                                var item = new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>());

                                // Reset for each element; any differing Integer, Double or String
                                // parameter sets it, and it alone decides whether the item is
                                // returned.
                                bool otherWrote = false;
                                if (parameter != null && parameter.HasValue && parameter.AsString().Equals("AUSSP"))
                                {
                                    item.RowType = DataRowType.Default;
                                    item.ParaDict["CAx_KZ"] = parameter.AsString();
                                    // An element that has no stored row has nothing to compare
                                    // and is passed over.
                                    if (!values.ContainsKey(element.UniqueId)) continue;
                                    // The ContainsKey check above guarantees this lookup, and the
                                    // stored object is the DataRow from the loaded table.
                                    var dbRow = (values[element.UniqueId] as DataRow);
                                    // A null ID_Number leaves the key out of both dictionaries; a
                                    // non-null value is unboxed as long, which needs the stored
                                    // value to be an Int64.
                                    if (dbRow["ID_Number"] != DBNull.Value)
                                    {
                                        item.ParaDict["ID_Number"] = item.ID_Number = (long)dbRow["ID_Number"];
                                        item.DataDict["ID_Number"] = (long)dbRow["ID_Number"];
                                    }

                                    // With the exported column as key, the element is the export
                                    // side: ParaDict gets Guid.Empty's text as its import id,
                                    // while DataDict keeps the stored import id.
                                    if (App.FieldIdx == TransferIndex.ExportIdx)
                                    {                                    
                                        item.ParaDict["ExportedUniqueId"] = item.ExportedUniqueId = element.UniqueId;
                                        item.ParaDict["ImportedUniqueId"] = item.ImportedUniqueId = Guid.Empty.ToString();

                                        item.DataDict["ExportedUniqueId"] = element.UniqueId;
                                        item.DataDict["ImportedUniqueId"] = dbRow["ImportedUniqueId"].ToString();

                                    }
                                    else if (App.FieldIdx == TransferIndex.ImportIdx)
                                    {
                                        // With the imported column as key, the element's id is the
                                        // import id, and both dictionaries take the exported id
                                        // from the stored row.
                                        item.ParaDict["ImportedUniqueId"] = item.ImportedUniqueId = element.UniqueId;
                                        item.ParaDict["ExportedUniqueId"] = dbRow["ExportedUniqueId"].ToString();

                                        item.DataDict["ImportedUniqueId"] = element.UniqueId;
                                        item.DataDict["ExportedUniqueId"] = dbRow["ExportedUniqueId"].ToString();
                                    }
                                    else
                                        return null;

                                    // ParaDict gets the run's timestamp and DateTime.MinValue,
                                    // while DataDict keeps the stored times; none of these fields
                                    // takes part in setting otherWrote.
                                    item.ParaDict["LastWrite"] = item.LastWrite = App.TimeStamp;
                                    item.ParaDict["LastRead"] = item.LastRead = DateTime.MinValue;

                                    // The stored LastWrite, LastRead, Modified and FromUser values
                                    // are copied unchanged, DBNull included.
                                    item.DataDict["LastWrite"] = dbRow["LastWrite"];
                                    item.DataDict["LastRead"] = dbRow["LastRead"];
                                    item.DataDict["Modified"] = dbRow["Modified"];
                                    item.DataDict["FromUser"] = dbRow["FromUser"];

                                    // Category, family and type names come from the model for both
                                    // dictionaries, so the two never differ in them.
                                    item.ParaDict["CategoryName"] = (element as FamilyInstance).Symbol.Family.FamilyCategory.Name;
                                    item.ParaDict["FamilyName"] = item.FamilyName = (element as FamilyInstance).Symbol.Family.Name;
                                    item.ParaDict["FamilySymbolName"] = (element as FamilyInstance).Symbol.Name;

                                    item.DataDict["CategoryName"] = (element as FamilyInstance).Symbol.Family.FamilyCategory.Name;
                                    item.DataDict["FamilyName"] = item.FamilyName = (element as FamilyInstance).Symbol.Family.Name;
                                    item.DataDict["FamilySymbolName"] = (element as FamilyInstance).Symbol.Name;

                                    // Each entry maps a Revit instance parameter name (Key) to a
                                    // database column name (Value); a parameter the element lacks
                                    // is skipped.
                                    foreach (var paraName in App.DbParamNamesNonGeoDict)
                                    {
                                        var para = element.LookupParameter(paraName.Key);
                                        if (para != null)
                                        {
                                            var storageType = para.StorageType;
                                            // The runtime type of the stored value decides how it
                                            // is converted; a DBNull value becomes zero, 0.0 or an
                                            // empty string to match the Revit storage type.
                                            var type = dbRow[paraName.Value].GetType();
                                            // Revit keeps yes/no parameters as integers, so a
                                            // stored bool is turned into 1 or 0 before comparing;
                                            // for example, stored true against a parameter value
                                            // of 1 compares equal.
                                            if (storageType == StorageType.Integer)
                                            {
                                                item.ParaDict[paraName.Value] = para.AsInteger();
                                                if (type == typeof(Int32))
                                                {
                                                    var val = (int)dbRow[paraName.Value];
                                                    item.DataDict[paraName.Value] = val;
                                                }
                                                else if (type == typeof(bool))
                                                {
                                                    var val = (bool)dbRow[paraName.Value];
                                                    item.DataDict[paraName.Value] = val ? 1 : 0;
                                                }
                                                else if (type == typeof(DBNull))
                                                {
                                                    item.DataDict[paraName.Value] = 0;
                                                }
                                                // object.Equals on two boxed ints compares their
                                                // values, so a stored 0 against a parameter value of
                                                // 1 sets otherWrote.
                                                if (!object.Equals(item.DataDict[paraName.Value], item.ParaDict[paraName.Value])) otherWrote = true;

                                            }
                                            else if (storageType == StorageType.Double)
                                            {
                                                item.ParaDict[paraName.Value] = para.AsDouble();
                                                if (type == typeof(double))
                                                {
                                                    item.DataDict[paraName.Value] = dbRow[paraName.Value];
                                                }
                                                else if (type == typeof(DBNull))
                                                {
                                                    item.DataDict[paraName.Value] = 0.0;
                                                }
                                                // Doubles are compared with the IsEqual extension
                                                // instead of object.Equals; the stored value is cast
                                                // to double for the call.
                                                if (!((double)item.DataDict[paraName.Value]).IsEqual((double)item.ParaDict[paraName.Value])) otherWrote = true;
                                            }
                                            else if (storageType == StorageType.ElementId)
                                                item.ParaDict[paraName.Value] = para.AsElementId();
                                            else if (storageType == StorageType.String)
                                            {
                                                // object.Equals on strings is an ordinal,
                                                // case-sensitive comparison, so "a" against "A" sets
                                                // otherWrote.
                                                item.ParaDict[paraName.Value] = para.AsString();
                                                if (type == typeof(string))
                                                {
                                                    item.DataDict[paraName.Value] = dbRow[paraName.Value].ToString();
                                                }
                                                else if (type == typeof(DBNull))
                                                {
                                                    item.DataDict[paraName.Value] = string.Empty;
                                                }
                                                if (!object.Equals(item.DataDict[paraName.Value], item.ParaDict[paraName.Value])) otherWrote = true;
                                            }
                                        }
                                    }
                                    // Only items with at least one differing compared value are
                                    // added, even though ParaDict and DataDict always differ in
                                    // timestamps.
                                    if (otherWrote) elements.Add(element.UniqueId, item);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Errors are traced and passed on, so no part of the list stands for the whole.
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
                // The exception is rethrown with its original stack trace after the trace output
                // has been flushed.
                throw;
            }

            return elements;
        }

        /// <summary>
        /// Asks for the database file and its password; false when either is cancelled. Kept
        /// apart so that the comparison runs where the WPF dialogs can't (refreshOnly).
        /// </summary>
        private static bool ChooseDatabase()
        {
            // The dialog starts in the folder of the last chosen file; when that folder is unknown
            // or no longer exists, it starts in the add-in directory.
            var path = Path.GetDirectoryName(App.ThisApp.FileName);
            if (path == null || !Directory.Exists(path))
                path = App.AddinDirectory;
            // This is the WPF dialog from Microsoft.Win32, not the Windows Forms one, and its
            // filter shows only .db3 files.
            var fileDialog = new Microsoft.Win32.OpenFileDialog { DefaultExt = ".db3", Filter = "sqlite database (.db3)|*.db3", InitialDirectory = path };
            
            // ShowDialog returns a nullable bool, and false means the user cancelled the dialog.
            bool? result = fileDialog.ShowDialog();
            if (result == false)
            {
                ///// no database to use or create/open
                return false;
            }
            // The file name is stored before the password step, so cancelling the password dialog
            // still leaves the new file name set on App.ThisApp.
            App.ThisApp.FileName = fileDialog.FileName;

            //get password
            var pd = new PasswordDialog { WriteOpenings = false, SetPassword = false};
            // Only the dialog's result is used here; no value is read back from it in this method.
            result = pd.ShowDialog();
            if (result == false)
            {
                ///// no database to use or create/open
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds one DataItem for each AUSSP opening from model values alone, with no database
        /// access. Errors are traced but not rethrown, so the caller gets the items built before
        /// the failure.
        /// </summary>
        public static Dictionary<string, DataItem> ReadElementParameters(Autodesk.Revit.DB.Document doc)
        {
            var elements = new Dictionary<string, DataItem>();
            try
            {
                using (var collector = new FilteredElementCollector(doc))
                {
                    var familyInstances = collector.WhereElementIsNotElementType()
                        .OfCategory(BuiltInCategory.OST_GenericModel)
                        .OfClass(typeof(FamilyInstance))
                        .Where(e => !e.IsExternalFileReference() && !e.IsHidden(doc.ActiveView) && e.IsValidObject);

                    // An empty model gives an empty map and no message, unlike the database path.
                    if (familyInstances.Any())
                    {
                        var uniqueIds = new HashSet<string>();
                        App.TimeStamp = DateTime.Now;

                        HashSet<string> paramNames = null;

                        foreach (var element in familyInstances)
                        {
                            var parameter = (element as FamilyInstance).Symbol.LookupParameter("CAx_KZ");

                            if (parameter != null && parameter.HasValue && parameter.AsString().Equals("AUSSP"))
                            {
                                elements.Add(element.UniqueId, new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>()));
                                elements.Last().Value.RowType = DataRowType.Default;
                                elements.Last().Value.ParaDict["CAx_KZ"] = parameter.AsString();

                                if (paramNames != null)
                                {
                                    paramNames.UnionWith(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));
                                }
                                else
                                {
                                    paramNames = new HashSet<string>(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));
                                }

                                // The element's own id becomes ExportedUniqueId and Guid.Empty's
                                // text the import id; LastWrite is the run's timestamp and
                                // LastRead is DateTime.MinValue.
                                elements.Last().Value.ParaDict["ExportedUniqueId"] = elements.Last().Value.ExportedUniqueId = element.UniqueId;
                                elements.Last().Value.ParaDict["ImportedUniqueId"] = elements.Last().Value.ImportedUniqueId = Guid.Empty.ToString();
                                elements.Last().Value.ParaDict["LastWrite"] = elements.Last().Value.LastWrite = App.TimeStamp;
                                elements.Last().Value.ParaDict["LastRead"] = elements.Last().Value.LastRead = DateTime.MinValue;
                                // Deleted is false for every opening read from the model.
                                elements.Last().Value.ParaDict["Deleted"] = false;                                

                                elements.Last().Value.ParaDict["CategoryName"] = (element as FamilyInstance).Symbol.Family.FamilyCategory.Name;
                                elements.Last().Value.ParaDict["FamilyName"] = elements.Last().Value.FamilyName = (element as FamilyInstance).Symbol.Family.Name;
                                elements.Last().Value.ParaDict["FamilySymbolName"] = (element as FamilyInstance).Symbol.Name;

                                // Only a point-based instance has a location point; for a
                                // line-based family these values stay absent.
                                if (element.Location is LocationPoint locationPoint)
                                {
                                    elements.Last().Value.ParaDict["LocationPoint"] = locationPoint.Point.PointString();
                                    elements.Last().Value.LocationPoint = locationPoint.Point.PointString();
                                    // The rotation is the LocationPoint angle, which Revit reports
                                    // in radians.
                                    elements.Last().Value.ParaDict["Rotation"] = locationPoint.Rotation;
                                }

                                // The element's LevelId gives the level name (Par_Ebene_B) and
                                // elevation (Par_Ebene_H); when it resolves to no Level, both keys
                                // stay absent.
                                var level = doc.GetElement(element.LevelId) as Level;
                                if (level != null)
                                {
                                    elements.Last().Value.ParaDict["Par_Ebene_B"] = elements.Last().Value.LevelName_B = level.Name;
                                    elements.Last().Value.ParaDict["Par_Ebene_H"] = elements.Last().Value.Level = level.Elevation;
                                }

                                // FAMILY_LEVEL_PARAM is read separately, and its level name is
                                // stored as Par_Ebene_O, so it can differ from the name found
                                // through LevelId.
                                var param = element.get_Parameter(BuiltInParameter.FAMILY_LEVEL_PARAM);
                                if (param != null && param.HasValue)
                                {
                                    var parlevel = doc.GetElement(param.AsElementId()) as Level;
                                    if(parlevel != null) elements.Last().Value.ParaDict["Par_Ebene_O"] = elements.Last().Value.LevelName_O = parlevel.Name;
                                }

                                // The facing and hand orientations are written for every AUSSP
                                // instance, whether or not it has a location point.
                                elements.Last().Value.ParaDict["FacingOrientation"] = (element as FamilyInstance).FacingOrientation.PointString();
                                elements.Last().Value.ParaDict["HandOrientation"] = (element as FamilyInstance).HandOrientation.PointString();

                                // Called last, after all the fixed keys of the item have been set.
                                InsertParamsInList(element as FamilyInstance, elements.Last().Value);
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Unlike ReadElementDBParameters, the exception is not rethrown, so execution goes
                // on to the return with whatever has been built so far.
                Trace.WriteLine($"[{DateTime.Now}]:{exc.Message}");
                Trace.Indent();
                Trace.WriteLine(exc.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }

            return elements;
        }
    }
}
