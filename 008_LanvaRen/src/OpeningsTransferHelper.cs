/*
 * Reads the opening instances of a Revit model (generic-model family instances whose type
 * parameter CAx_KZ is "AUSSP") into DataItem dictionaries keyed by element UniqueId.
 * ReadElementParameters snapshots every such instance with its identity, family, location, level
 * and orientation values. ReadElementDBParameters lets the user pick a SQLite file, works out from
 * the CAx_Openings table whether this model is the export or the import side, and keeps only
 * instances whose mapped parameter values differ from their stored row. Both methods set
 * App.TimeStamp; the database read also sets App.FileName and App.FieldIdx. Config and IniFile are
 * small standalone helpers for a database path string and Windows INI access.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Diagnostics;
using System.Diagnostics.Eventing.Reader;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Analysis;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;


using VelvaTro_Utils;

using Microsoft.Win32;

namespace LanvaRen
{
   /// <summary>
   /// Holds only static methods and no state of its own; everything it shares lives on App.
   /// </summary>
   public class OpeningsTransferHelper
   {           
      #region Allgemeine Helperfunktionen

      #region Elementparameter auslesen --> Dictionary instanzieren
      /// <summary>
      /// Der gesamte Bereich unter- und oberhalb der Arbeitsebene wird ausgelesen und in einer neuen Liste zur Verfügung gestellt.
      /// </summary>
      /// <param name="doc">Aktuelles Dokument.</param>
      /// <returns>Liste der aktuellen Öffnungen.</returns>
      public static Dictionary<string, DataItem> ReadElementParameters(Autodesk.Revit.DB.Document doc)
      {
         // Stays empty when no element passes the filters; if a failure comes after some matches,
         // the entries gathered so far are returned, because the catch below only traces.
         Dictionary<string, DataItem> retList = new Dictionary<string, DataItem>();
         try
         {
            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {
               // Narrows the model to family instances of the generic-model category; the CAx_KZ
               // test inside the loop then picks the openings among them.
               IEnumerable<Element> elems = collector.WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_GenericModel).OfClass(typeof(FamilyInstance))
                  .Where(e => !e.IsExternalFileReference() || !e.IsHidden(doc.ActiveView) || !e.IsValidObject);

               if (elems.Any())
               {
                  // One stamp per call, so every item of this read gets the same LastWrite.
                  App.TimeStamp = DateTime.Now;
                  HashSet<string> hashSet = null;

                  foreach (FamilyInstance element in elems)
                  {
                     // CAx_KZ is looked up on the family type (Symbol), not on the instance, so
                     // all instances of one type are taken or skipped together.
                     Parameter para = element.Symbol.LookupParameter("CAx_KZ");

                     // Only an exact, case-sensitive "AUSSP" qualifies; a parameter without a
                     // value is rejected before AsString is called.
                     if (para != null && para.HasValue && para.AsString().Equals("AUSSP"))
                     {
                        // alle für die Öffnungen spezifischen Elemente in diesem Bereich zusätzlich noch filtern und dann anderes Programminterface instanzieren
                        retList.Add(element.UniqueId, new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>()));

                        retList.Last().Value.RowType = DataRowType.Default;
                        // ParaDict collects the model-side values by name; most of the following
                        // lines also set the matching typed property of the item in the same
                        // assignment expression.
                        retList.Last().Value.ParaDict["CAx_KZ"] = (Object)para.AsString();


                        // Parameternamens-set erstellen
                        if (hashSet != null) hashSet.UnionWith(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));
                        else                 hashSet = new HashSet<string>(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));

                        // ok hier kommen die spezifischen Parameter für die Öffnungsbären
                        retList.Last().Value.ParaDict["ExportedUniqueId"] = (Object)(retList.Last().Value.ExportedUniqueId = element.UniqueId);
                        // In this snapshot the element is taken as the export side:
                        // ExportedUniqueId is its own UniqueId and ImportedUniqueId is Guid.Empty.
                        retList.Last().Value.ParaDict["ImportedUniqueId"] = (Object)(retList.Last().Value.ImportedUniqueId = Guid.Empty.ToString());

                        // LastWrite takes the shared stamp of this call, while LastRead starts at
                        // DateTime.MinValue.
                        retList.Last().Value.ParaDict["LastWrite"] = (Object)(retList.Last().Value.LastWrite = App.TimeStamp);
                        retList.Last().Value.ParaDict["LastRead"] = (Object)(retList.Last().Value.LastRead = DateTime.MinValue);

                        retList.Last().Value.ParaDict["Deleted"] = (Object)false;

                        // Category, family and type names are stored as text, taken from the
                        // instance's type and its family.
                        retList.Last().Value.ParaDict["CategoryName"] = (Object)element.Symbol.Family.FamilyCategory.Name;
                        retList.Last().Value.ParaDict["FamilyName"] = (Object)(retList.Last().Value.FamilyName = element.Symbol.Family.Name);
                        retList.Last().Value.ParaDict["FamilySymbolName"] = (Object)element.Symbol.Name;

                        // Only a point-based instance has a location point; for a line-based
                        // family these values stay absent.
                        if (element.Location is LocationPoint locationPoint)
                        {
                            retList.Last().Value.ParaDict["LocationPoint"] = (Object)Util.PointString(locationPoint.Point);
                            retList.Last().Value.LocationPoint = Util.PointString(locationPoint.Point);
                            retList.Last().Value.ParaDict["Rotation"] = (Object)locationPoint.Rotation;
                        }

                        // GetElement returns null for an invalid LevelId, and the as-cast also
                        // gives null for a non-level element; in both cases Par_Ebene_B and
                        // Par_Ebene_H stay absent. The elevation is in Revit internal units
                        // (feet).
                        Level lev = doc.GetElement(element.LevelId) as Level;
                        if (lev != null)
                        {
                           retList.Last().Value.ParaDict["Par_Ebene_B"] = (Object)(retList.Last().Value.LevelName_B = lev.Name);
                           retList.Last().Value.ParaDict["Par_Ebene_H"] = (Object)(retList.Last().Value.Level = lev.Elevation);
                        }
                        // The instance's reference level parameter fills Par_Ebene_O; it can name
                        // a different level than LevelId, and the variable lev is reused for it.
                        Parameter pro = element.get_Parameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM);

                        if (pro != null && pro.HasValue)
                        {
                           lev = doc.GetElement(pro.AsElementId()) as Level;
                           if (lev != null)
                              retList.Last().Value.ParaDict["Par_Ebene_O"] = (Object)(retList.Last().Value.LevelName_O = lev.Name);
                        }

                        // Both orientation vectors are stored as text through Util.PointString.
                        retList.Last().Value.ParaDict["FacingOrientation"] = (Object)Util.PointString(element.FacingOrientation);
                        retList.Last().Value.ParaDict["HandOrientation"] = (Object)Util.PointString(element.HandOrientation);

                        // cache is filled here with the found values (see above Dictionary)
                        RequestHandler.InsertParamsInList(element, retList.Last().Value);
                     }
                  }

               }
            } // @ end using (FilteredElementCollector collector= new FilteredElementCollector(doc))...
         }
         catch (Exception ex)
         {
            // The failure is written with time and message, followed by the indented stack trace,
            // and then flushed; nothing is rethrown here.
            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
            Trace.Indent();
            Trace.WriteLine(ex.StackTrace);
            Trace.Unindent();
            Trace.Flush();
         }  
         return retList;
      }

      /// <summary>
      /// Der gesamte Bereich unter- und oberhalb der Arbeitsebene wird ausgelesen und in einer neuen Liste zur Verfügung gestellt.
      /// liest die Elementdatendank für modifizierte parameter
      /// </summary>
      /// <param name="doc">Aktuelles Dokument.</param>
      /// <returns>Liste der aktuellen Öffnungen.</returns>
      public static Dictionary<string, DataItem> ReadElementDBParameters(Autodesk.Revit.DB.Document doc)
      {
         // Stays empty when there are no candidates, when the file or password dialog is
         // cancelled, or when no opening differs from its row.
         Dictionary<string, DataItem> retList = new Dictionary<string, DataItem>();
         try
         {
            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            {
               // Same candidate filter as ReadElementParameters; the CAx_KZ test is applied in
               // each of the two passes below.
               IEnumerable<Element> elems = collector.WhereElementIsNotElementType().OfCategory(BuiltInCategory.OST_GenericModel).OfClass(typeof(FamilyInstance))
                  .Where(e => !e.IsExternalFileReference() || !e.IsHidden(doc.ActiveView) || !e.IsValidObject);

               if (elems.Any())
               {
                  // One stamp per call, written to ParaDict["LastWrite"] of every returned item.
                  App.TimeStamp = DateTime.Now;
                  HashSet<string> hashSet = null;

                  // dialog fragen welche Datenbank geöffnet werden soll um die letzte Abgabe anderere Beteiligten einzulesen
                  string folder = Path.GetDirectoryName(App.ThisApp.FileName);
                  // Falls back to the add-in directory when the last used file gives no existing
                  // folder.
                  if (null == folder || !Directory.Exists(folder))
                     folder = App.AddinDirectory;
                  // The Microsoft.Win32 dialog returns a nullable bool from ShowDialog, and only
                  // true means a file was chosen.
                  Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog
                  {
                     DefaultExt = ".db3",
                     Filter = "sqlite database (.db3)|*.db3",
                     InitialDirectory = folder
                  };
                  bool? table = dlg.ShowDialog();
                  if (table == true)
                  {                     
                     // The chosen file is remembered, so the next call opens the dialog in its
                     // folder.
                     App.ThisApp.FileName = dlg.FileName;
                     // Reading goes on only when the password dialog returns true; otherwise the
                     // empty list is returned.
                     if (true == new PasswordDialog { WriteOpenings = false, SetPassword = false }.ShowDialog())
                     {
                        // methode zum einlsen der Datenbank in die umzusetzende Liste
                        string connectionString = string.Format("Data Source={0};Version=3;UTF8Encoding=True;Pooling=True;Max Pool Size=100;", App.ThisApp.FileName);

                        // The connection string asks for SQLite version 3, UTF-8 text and a pooled
                        // connection for the chosen file.
                        using (SQLiteConnection sqlite_db = new SQLiteConnection(connectionString))
                        {
                           using (SQLiteCommand sqlite_cmd = new SQLiteCommand())
                           {
                              sqlite_cmd.Connection = sqlite_db;
                              // Only SELECT statements run on this connection below, so no
                              // transaction is begun.
                              sqlite_db.Open(); // trancsaction not open yet in this case!
                              // The helper wraps the same command object, so SelectByUniqueId and
                              // db.Select share its CommandText and Parameters.
                              var db = new SQLiteHelper(sqlite_cmd);

                              // Base query reused by both lookups below, which append a WHERE on
                              // one of the two id columns.
                              string  query_Openings = "SELECT * FROM CAx_Openings";
                              Dictionary<string, object>  row_Update_Data = null;
                              // Öffnungsbär-Export mit halbgeeigneter Klassifizierung und Namensgebung
                              foreach (FamilyInstance element in elems)
                              {
                                 Parameter para = element.Symbol.LookupParameter("CAx_KZ");

                                 if (null != para && para.HasValue && para.AsString().Equals("AUSSP"))
                                 {
                                    #region Parametermapping
                                    // First pass, which sets the direction: if an opening's
                                    // UniqueId is found in ExportedUniqueId, FieldIdx becomes
                                    // ExportIdx; if it is found only in ImportedUniqueId, FieldIdx
                                    // becomes ImportIdx. Each match overwrites the choice, so the
                                    // last opening found in the table decides. If none is found,
                                    // FieldIdx keeps whatever value it had before this call.
                                    if (SelectByUniqueId(sqlite_cmd, query_Openings + " WHERE ExportedUniqueId LIKE @uniqueId", element.UniqueId).Rows.Count == 0)
                                    {
                                       // try import
                                       if (SelectByUniqueId(sqlite_cmd, query_Openings + " WHERE ImportedUniqueId LIKE @uniqueId", element.UniqueId).Rows.Count > 0)
                                       {
                                          // da Import, muss zurückgeschrieben werden
                                          App.FieldIdx = TransferIndex.ImportIdx;
                                       }
                                    }
                                    else
                                    {
                                       // export
                                       App.FieldIdx = TransferIndex.ExportIdx;
                                    }
                                    #endregion
                                 }
                              } // @ end idx nach Export oder Import

                              // leibliche Arbeit, die Daten in das Performanceabträgliche Datenformat bringen (->Cache für angepasste Parameter!)
                              row_Update_Data = db.Select(query_Openings).AsEnumerable().ToDictionary(row => row.Field<string>((int)App.FieldIdx), row => (Object)row);

                              // row_Update_Data keys every CAx_Openings row by the text in the
                              // column whose ordinal is (int)App.FieldIdx, so the TransferIndex
                              // values must match the column positions of the two id columns.
                              // ToDictionary throws on a null or duplicate key, and that exception
                              // reaches the catch and is rethrown. This second pass builds one
                              // DataItem per opening and compares it with its row.
                              foreach (FamilyInstance element in elems)
                              {
                                 FamilySymbol famSymb = element.Symbol;
                                 
                                 // bis hierhin alle Familieninstanzen, die der Logik folgend "Öffnungen" sein könnten
                                 // ...und dann die Registerformatdatenbank-Öffnungsereiten rausfiltern
                                 DataItem myOpeningObject = new DataItem(new Dictionary<string, object>(), new Dictionary<string, object>());

                                 // Set when any mapped value differs from its stored value; only
                                 // then is the item returned.
                                 bool isDataNew = false;

                                 // alle für die Öffnungen spezifischen Elemente in diesem Bereich zusätzlich noch filtern und dann anderes Programminterface instanzieren
                                 Parameter para = famSymb.LookupParameter("CAx_KZ");

                                 // Same CAx_KZ test as in the first pass, now read from the type
                                 // for the second time.
                                 if (para != null && para.HasValue && para.AsString().Equals("AUSSP"))
                                 {
                                    myOpeningObject.RowType = DataRowType.Default;
                                    myOpeningObject.ParaDict["CAx_KZ"] = (Object)(para.AsString());

                                    // Parameternamens-set erstellen
                                    if (hashSet != null) hashSet.UnionWith(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));
                                    else                 hashSet = new HashSet<string>(element.Parameters.Cast<Parameter>().Select(p => p.Definition.Name));

                                    // The lookup key is the column chosen by App.FieldIdx; an
                                    // element whose UniqueId is not in that column has nothing to
                                    // compare and is passed over.
                                    if (!row_Update_Data.ContainsKey(element.UniqueId)) continue;
                                    // Openings passing the ContainsKey check always have a row
                                    // here; the stored row is boxed as object and cast back.
                                    DataRow app = (row_Update_Data[element.UniqueId] as DataRow);
                                    // ID_Number is copied only when the cell is not NULL, and the
                                    // (long) unboxing needs the cell to hold an Int64.
                                    if (app["ID_Number"] != DBNull.Value)
                                    {
                                       myOpeningObject.ParaDict["ID_Number"] = (Object)(myOpeningObject.ID_Number = (long)app["ID_Number"]);
                                       myOpeningObject.DataDict["ID_Number"] = (Object)(long)app["ID_Number"];
                                    }

                                    // Export side: the element's UniqueId becomes
                                    // ExportedUniqueId, ParaDict gets Guid.Empty as
                                    // ImportedUniqueId, and DataDict keeps the row's stored
                                    // ImportedUniqueId.
                                    if (App.FieldIdx == TransferIndex.ExportIdx)
                                    {
                                       myOpeningObject.ParaDict["ExportedUniqueId"] = (Object)(myOpeningObject.ExportedUniqueId = (string)element.UniqueId);
                                       myOpeningObject.ParaDict["ImportedUniqueId"] = (Object)(myOpeningObject.ImportedUniqueId = Guid.Empty.ToString());
                                       myOpeningObject.DataDict["ExportedUniqueId"] = (Object)element.UniqueId;
                                       myOpeningObject.DataDict["ImportedUniqueId"] = (Object)app["ImportedUniqueId"].ToString();
                                    }
                                    else if (App.FieldIdx == TransferIndex.ImportIdx)
                                    {
                                       // Import side: the element's UniqueId becomes
                                       // ImportedUniqueId, and ExportedUniqueId is taken from the
                                       // row on both the model side and the stored side.
                                       myOpeningObject.ParaDict["ImportedUniqueId"] = (Object)(myOpeningObject.ImportedUniqueId = (string)element.UniqueId);
                                       myOpeningObject.ParaDict["ExportedUniqueId"] = (Object)(myOpeningObject.ExportedUniqueId = app["ExportedUniqueId"].ToString());  // Export ist der SmartBear, daher wird dieser gewinnen!
                                       myOpeningObject.DataDict["ImportedUniqueId"] = (Object)element.UniqueId;
                                       myOpeningObject.DataDict["ExportedUniqueId"] = (Object)app["ExportedUniqueId"].ToString();
                                    }
                                    else
                                    {
                                       // A FieldIdx that is neither value ends the whole read with
                                       // null and drops the items gathered so far;
                                       // AdjustOpeningsParameters then stores that null in
                                       // App.OpeningsList.
                                       return null;
                                    }

                                    // ParaDict gets this call's stamp and DateTime.MinValue, while
                                    // DataDict keeps the row's LastWrite and LastRead as stored,
                                    // NULL included. None of these four take part in the isDataNew
                                    // test.
                                    myOpeningObject.ParaDict["LastWrite"] = (Object)(myOpeningObject.LastWrite = App.TimeStamp);
                                    myOpeningObject.ParaDict["LastRead"] = (Object)(myOpeningObject.LastRead = DateTime.MinValue);
                                    myOpeningObject.DataDict["LastWrite"] = app["LastWrite"];
                                    myOpeningObject.DataDict["LastRead"] = app["LastRead"];

                                    // this is because knowing is three quaters of co-operation, you know?
                                    myOpeningObject.ParaDict["CategoryName"] = (Object)element.Symbol.Family.FamilyCategory.Name;
                                    // Family data is written identically to both sides and is
                                    // never compared, so it cannot make an item new.
                                    myOpeningObject.ParaDict["FamilyName"] = (Object)(myOpeningObject.FamilyName = (string)element.Symbol.Family.Name);
                                    myOpeningObject.ParaDict["FamilySymbolName"] = (Object)(string)element.Symbol.Name;
                                    myOpeningObject.DataDict["CategoryName"] = (Object)element.Symbol.Family.FamilyCategory.Name;
                                    myOpeningObject.DataDict["FamilyName"] = (Object)(myOpeningObject.FamilyName = (string)element.Symbol.Family.Name);
                                    myOpeningObject.DataDict["FamilySymbolName"] = (Object)(string)element.Symbol.Name;

                                    // ok, das ist vielleicht nicht SuperCool, aber vielleicht auch cooler, um Verwechslungen zu vermeiden, Konventionen zu sichern
                                    foreach (KeyValuePair<string, string> entry in App.DbParamNamesNonGeoDict)
                                    {
                                       // Für alle Werte wird hier alles befüllt
                                       Parameter p;
                                       // App.DbParamNamesNonGeoDict maps a Revit parameter name
                                       // (key) to a column and dictionary name (value); an
                                       // instance parameter missing on the element is skipped and
                                       // cannot set isDataNew.
                                       if (null != (p = element.LookupParameter(entry.Key)))
                                       {
                                          StorageType st = p.StorageType;
                                          // The type of the cell decides how the stored value is
                                          // normalised before the comparison; a NULL cell reports
                                          // DBNull.
                                          Type t = app[entry.Value].GetType(); // Typinformation des Datenbankwerts
                                          // Integer parameters: a stored int is kept, a bool
                                          // becomes 1 or 0, and NULL becomes 0. For example, a
                                          // model value of 1 against a stored true gives 1 and 1,
                                          // so isDataNew stays false.
                                          if (st == StorageType.Integer)
                                          {
                                             myOpeningObject.ParaDict[entry.Value] = (Object)(p.AsInteger());
                                             if (t == typeof(int))
                                             {
                                                int file = (int)app[entry.Value];
                                                // nun noch alles schön in einen der Puffer Schreiben, damit dann der nächste die gleichen Parameter verwenden kann
                                                myOpeningObject.DataDict[entry.Value] = (Object)file;
                                             }
                                             else if (t == typeof(bool))
                                             {
                                                bool file = (bool)app[entry.Value];
                                                // nun noch alles schön in einen der Puffer Schreiben, damit dann der nächste die gleichen Parameter verwenden kann
                                                myOpeningObject.DataDict[entry.Value] = (Object)(file ? 1 : 0);
                                             }
                                             else if (t == typeof(DBNull))
                                             {
                                                myOpeningObject.DataDict[entry.Value] = (Object)(0);
                                             }
                                             // Object.Equals on two boxed ints compares their
                                             // values, not their references.
                                             if (!Object.Equals(myOpeningObject.DataDict[entry.Value], myOpeningObject.ParaDict[entry.Value]))
                                                isDataNew = true;
                                          }
                                          else if (st == StorageType.Double)
                                          {
                                             // Double parameters: a stored double is kept and NULL
                                             // becomes 0.0; both sides are unboxed to double for
                                             // the comparison.
                                             double value = (double)(p.AsDouble());
                                             myOpeningObject.ParaDict[entry.Value] = (Object)value;
                                             if (t == typeof(double))
                                             {
                                                Object file = app[entry.Value];
                                                // nun noch alles schön in einen der Puffer Schreiben, damit dann der nächste die gleichen Parameter verwenden kann
                                                myOpeningObject.DataDict[entry.Value] = (Object)file;
                                             }
                                             else if (t == typeof(DBNull))
                                             {
                                                myOpeningObject.DataDict[entry.Value] = (Object)(0.0);
                                             }

                                             // Equality of doubles is decided by Util.IsEqual
                                             // rather than by ==.
                                             if (!Util.IsEqual((double)myOpeningObject.DataDict[entry.Value], (double)myOpeningObject.ParaDict[entry.Value]))
                                                isDataNew = true;
                                          }
                                          else if (st == StorageType.ElementId)
                                             myOpeningObject.ParaDict[entry.Value] = (Object)(p.AsElementId());
                                          else if (st == StorageType.String)
                                          {
                                             // ElementId parameters above go into ParaDict only
                                             // and are never compared. For strings, NULL becomes
                                             // string.Empty, and Object.Equals compares ordinally
                                             // and case-sensitively, so "a" against a stored "A"
                                             // marks the item new.
                                             myOpeningObject.ParaDict[entry.Value] = (Object)(p.AsString());
                                             if (t == typeof(string))
                                             {
                                                // nun noch alles schön in einen der Puffer Schreiben, damit dann der nächste die gleichen Parameter verwenden kann
                                                myOpeningObject.DataDict[entry.Value] = (Object)((string)app[entry.Value].ToString());
                                             }
                                             else if (t == typeof(DBNull))
                                             {
                                                myOpeningObject.DataDict[entry.Value] = (Object)(string.Empty);
                                             }

                                             if (!Object.Equals(myOpeningObject.DataDict[entry.Value], myOpeningObject.ParaDict[entry.Value]))
                                                isDataNew = true;
                                          }
                                       }
                                    }

                                    // Only openings with at least one differing mapped value are
                                    // returned, keyed by UniqueId.
                                    if (isDataNew)
                                       retList.Add(element.UniqueId, myOpeningObject);
                                 }
                              }
                           } // end using (SQLiteCommand sqlite_cmd = new SQLiteCommand()) datenbank      
                        }
                     }
                  }

               }
            } // @ end using (FilteredElementCollector collector= new FilteredElementCollector(doc))...
         }
         catch (Exception ex)
         {
            // Errors are traced and passed on, so no part of the list stands for the whole.
            Trace.WriteLine(string.Format("[{0}]:{1}", DateTime.Now, ex.Message));
            Trace.Indent();
            Trace.WriteLine(ex.StackTrace);
            Trace.Unindent();
            Trace.Flush();
            // A bare throw passes on the original exception with its stack trace intact.
            throw;
         }
         return retList;
      }

      private static DataTable SelectByUniqueId(SQLiteCommand cmd, string query, string uniqueId)
      {
         DataTable dt = new DataTable();
         cmd.CommandText = query;
         cmd.Parameters.Clear();
         cmd.Parameters.AddWithValue("@uniqueId", uniqueId);
         using (SQLiteDataAdapter da = new SQLiteDataAdapter(cmd))
            da.Fill(dt);
         cmd.Parameters.Clear();
         return dt;
      }
      #endregion
      #endregion

   }

   /// <summary>
   /// DataSource is rebuilt on every read, so it follows any later assignment to DatabaseFile.
   /// </summary>
   internal class Config
   {
      public static string DatabaseFile = "";

      public static string DataSource
      {
         get { return String.Format("data source={0}", DatabaseFile); }
      }
   }

   // Utility class for setting / getting ini files.
   public class IniFile
   {
      /// <summary>
      /// Full path of the INI file, fixed by the constructor and used by both calls.
      /// </summary>
      public string path;

      /// <summary>
      /// The Win32 call returns zero on failure, and SetLastError lets GetLastWin32Error report the
      /// cause afterwards.
      /// </summary>
      [System.Runtime.InteropServices.DllImport("kernel32", SetLastError = true)]
      private static extern long WritePrivateProfileString(string section, string key,
         string val, string filePath);

      [System.Runtime.InteropServices.DllImport("kernel32")]
      private static extern int GetPrivateProfileString(string section, string key,
         string def, System.Text.StringBuilder retVal, int size, string filePath);

      // INIPath is relative to the dll.
      public IniFile(string INIPath)
      {
         // The path is resolved against the folder of the running assembly; a rooted INIPath
         // replaces that folder, as Path.Combine does with a rooted second argument.
         path = System.IO.Path.Combine(
            System.IO.Path.GetDirectoryName(
               System.Reflection.Assembly.GetExecutingAssembly().Location),
            INIPath);
      }

      public void IniWriteValue(string Section, string Key, string Value)
      {
         // A zero result is turned into a Win32Exception carrying the last Win32 error code.
         if (WritePrivateProfileString(Section, Key, Value, this.path) == 0)
            throw new System.ComponentModel.Win32Exception(System.Runtime.InteropServices.Marshal.GetLastWin32Error());
      }

      public string IniReadValue(string Section, string Key)
      {
         // Values longer than the 255-character buffer are cut short, and a missing file, section
         // or key yields the default passed in.
         System.Text.StringBuilder temp = new System.Text.StringBuilder(255);
         GetPrivateProfileString(Section, Key, "", temp,
                                 255, this.path);
         return temp.ToString();

      }
   }
}
