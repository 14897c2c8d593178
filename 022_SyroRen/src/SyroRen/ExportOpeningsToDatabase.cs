/*
 * Walks the active model's generic-model family instances and, for each visible one whose type has
 * CAx_KZ set to "AUSSP", builds a LanvaRen DataItem in DataList. Each item's DataDict receives
 * identity, timestamps, family names, location, levels, orientations and any of a fixed set of
 * instance parameters. Several values are also copied into typed properties, with lengths there
 * turned into meter strings of three decimals. Level elevations are gathered first and
 * App.TimeStamp is set once per run. A finally block removes a <model>_Families folder whether the
 * scan succeeded or not.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

using log4net;

using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;

using VelvaTro_Utils;

using LanvaRen;

namespace SyroRen
{
    /// <summary>
    ///     Class attaches to the Revit button to perform 
    ///     the transfer of the Openings to the database.
    /// </summary>
    [Transaction(TransactionMode.ReadOnly)]
    public class ExportOpeningsToDatabase : IExternalCommand
    {
        /// <summary>
        /// Static logger shared by every run of this command; its output goes to the appenders set
        /// up by the XmlConfigurator call at the start of Execute.
        /// </summary>
        private static readonly ILog logger = LogManager.GetLogger(typeof(ExportOpeningsToDatabase));
        /// <summary>
        /// Entry point Revit calls for the button; under the ReadOnly transaction mode the model is
        /// only read, all work sits in one try block so any exception from the Revit API or the
        /// helpers ends the run with Result.Failed, and the finally cleanup runs in both outcomes.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            // Reads the log4net setup from VelvaTro.log4net.xml beside the add-in assembly, on
            // every run, so edits to that file apply without restarting Revit.
            log4net.Config.XmlConfigurator.Configure(new System.IO.FileInfo(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "VelvaTro.log4net.xml")));

            UIApplication uiApp = commandData.Application;
            UIDocument uiDoc = uiApp.ActiveUIDocument;
            Autodesk.Revit.ApplicationServices.Application rvtApp = uiApp.Application;
            Document doc = uiDoc.Document;
            String sName = doc.Title;
            String saPath = doc.PathName;

            // Maps each level name to its elevation in Revit's internal feet; Dictionary.Add
            // throws on a repeated key, which the catch below would turn into Failed.
            var levelDict = new Dictionary<String, double>();
            try
            {
                using (FilteredElementCollector collector = new FilteredElementCollector(doc))
                {
                    // With inverted set to false the filter keeps only Level elements; the query
                    // then sorts them by elevation, lowest first, before they are added.
                    using (ElementClassFilter elementLevelFilter = new ElementClassFilter(typeof(Level), false))
                    {
                        foreach (var lev in from e in collector.WherePasses(elementLevelFilter).Cast<Level>() orderby e.Elevation select e)
                        {
                            levelDict.Add(lev.Name, lev.Elevation);
                        }
                    }
                }

                // Narrows to placed instances, not types, in the Generic Models category that are
                // FamilyInstance objects.
                using (FilteredElementCollector fjl = new FilteredElementCollector(doc))
                {
                    FilteredElementCollector collector = fjl.WhereElementIsNotElementType()
                                .OfCategory(BuiltInCategory.OST_GenericModel)
                                .OfClass(typeof(FamilyInstance));

                    var templatepaths = new HashSet<string>();

                    // Set once before the loop, so every item of this run gets the same LastWrite
                    // value.
                    App.TimeStamp = DateTime.Now;
                    List<LanvaRen.DataItem> DataList = new List<LanvaRen.DataItem>();

                    foreach (var fecAnF in collector.Cast<FamilyInstance>())
                    {
                        // Instances that are external file references, hidden in the active view,
                        // or no longer valid are left out of the export.
                        if (fecAnF.IsExternalFileReference() || fecAnF.IsHidden(doc.ActiveView) || !fecAnF.IsValidObject)
                            continue;

                        FamilySymbol fs = fecAnF.Symbol;

                        // CAx_KZ is looked up on the family type, not the instance;
                        // LookupParameter yields null when the type lacks it, so such instances
                        // are skipped.
                        if (fs.LookupParameter("CAx_KZ") != null)
                        {
                            Parameter par = fs.LookupParameter("CAx_KZ");
                            // HasValue is checked before AsString; Equals is an exact,
                            // case-sensitive comparison, so "aussp" or "AUSSP " does not qualify.
                            if (par.HasValue && par.AsString().Equals("AUSSP"))
                            {
                                // KZ ist "Aussparung"
                                DataList.Add(new DataItem(new Dictionary<string, object>()));
                                // Every following line fills the item just appended, reached
                                // through DataList.Last(); the chained assignments write the same
                                // value into DataDict and the matching typed property.
                                DataList.Last().RowType = DataRowType.Default;
                                DataList.Last().DataDict["CAx_KZ"] = par.AsString();
                                DataList.Last().DataDict["ExportedUniqueId"] = DataList.Last().ExportedUniqueId = fecAnF.UniqueId;
                                DataList.Last().DataDict["ImportedUniqueId"] = DataList.Last().ImportedUniqueId = Guid.Empty.ToString();
                                DataList.Last().DataDict["LastWrite"] = DataList.Last().LastWrite = App.TimeStamp;
                                DataList.Last().DataDict["LastRead"] = DataList.Last().LastRead = DateTime.MinValue;
                                DataList.Last().DataDict["Deleted"] = false;

                                DataList.Last().DataDict["CategoryName"] = fecAnF.Symbol.Family.FamilyCategory.Name;
                                DataList.Last().DataDict["FamilyName"] = DataList.Last().FamilyName = fecAnF.Symbol.Family.Name;
                                DataList.Last().DataDict["FamilySymbolName"] = fecAnF.Symbol.Name;
                                // Only a point-based instance has a location point; for a
                                // line-based family these values stay absent.
                                LocationPoint lp = fecAnF.Location as LocationPoint;
                                if (lp != null)
                                {
                                    DataList.Last().DataDict["LocationPoint"] = lp.Point.PointString();
                                    // saved also in app, because of last_modified_run
                                    DataList.Last().LocationPoint = lp.Point.PointString();

                                    // LocationPoint.Rotation is the angle about the insertion
                                    // point, in radians.
                                    DataList.Last().DataDict["Rotation"] = lp.Rotation;
                                }

                                // The level name comes from the level's Name parameter and
                                // Par_Ebene_H holds its elevation in feet, unconverted; when
                                // LevelId does not resolve to a Level both keys stay absent.
                                Level newLevel = doc.GetElement(fecAnF.LevelId) as Level;  // funktioniert nicht bei Decken/boden-Ausspraz
                                if (newLevel != null) { 
                                    DataList.Last().DataDict["Par_Ebene_B"] = DataList.Last().LevelName_B = newLevel.LookupParameter("Name").AsString();
                                    DataList.Last().DataDict["Par_Ebene_H"] = DataList.Last().Level = newLevel.Elevation;
                                }

                                // The schedule-level parameter gives a second level, stored as
                                // Par_Ebene_O; newLevel is reused, and nothing is written when the
                                // parameter is missing, has no value or is not a Level.
                                Parameter levelParam = fecAnF.get_Parameter(BuiltInParameter.INSTANCE_SCHEDULE_ONLY_LEVEL_PARAM);
                                if (levelParam != null)
                                {
                                    if (levelParam.HasValue)
                                    {
                                        newLevel = doc.GetElement(levelParam.AsElementId()) as Level;
                                        if (newLevel != null)
                                        {
                                            DataList.Last().DataDict["Par_Ebene_O"] = DataList.Last().LevelName_O = newLevel.LookupParameter("Name").AsString();
                                        }
                                    }
                                }

                                DataList.Last().DataDict["FacingOrientation"] = fecAnF.FacingOrientation.PointString();
                                DataList.Last().DataDict["HandOrientation"] = fecAnF.HandOrientation.PointString();

                                // Number format
                                System.Globalization.NumberFormatInfo nfi = new System.Globalization.NumberFormatInfo();
                                // A fixed "." separator and three decimals keep the meter strings
                                // independent of the user's culture; "F" without a precision takes
                                // NumberDecimalDigits from this format, so a converted 0.3048 is
                                // written "0.305".
                                nfi.NumberDecimalSeparator = ".";
                                nfi.NumberDecimalDigits = 3;

                                // mandatory: length instance-parameters
                                if (fecAnF.LookupParameter("OKB_zu_Achse") != null)
                                {
                                    // Par_ values hold the raw AsDouble result in Revit's internal
                                    // feet; only the Depth, Width and Height strings are converted
                                    // to meters.
                                    DataList.Last().DataDict["Par_OKB_zu_Achse"] = fecAnF.LookupParameter("OKB_zu_Achse").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Tiefe") != null)
                                {
                                    // Tiefe sets Depth, but Deckenhöhe further down sets Depth
                                    // again, so when both exist the Deckenhöhe value is the one
                                    // kept.
                                    double d = fecAnF.LookupParameter("Tiefe").AsDouble();
                                    DataList.Last().DataDict["Par_Tiefe"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    DataList.Last().Depth = d.ToString("F", nfi);
                                }
                                if (fecAnF.LookupParameter("Trassenbreite") != null)
                                {
                                    // Width is set here and again from Breite_Obj below; the later
                                    // one wins when both parameters exist.
                                    double d = fecAnF.LookupParameter("Trassenbreite").AsDouble();
                                    DataList.Last().DataDict["Par_Trassenbreite"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    DataList.Last().Width = d.ToString("F", nfi);
                                }
                                if (fecAnF.LookupParameter("Trassenhöhe") != null)
                                {
                                    // Height is set here and again from Tiefe_Obj below; with both
                                    // present the Tiefe_Obj value remains.
                                    double d = fecAnF.LookupParameter("Trassenhöhe").AsDouble();
                                    DataList.Last().DataDict["Par_Trassenhöhe"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    DataList.Last().Height = d.ToString("F", nfi);
                                }
                                //optional: length instance-parameters
                                if (fecAnF.LookupParameter("X_Überstand") != null)
                                {
                                    // Optional lengths are stored only when the parameter exists,
                                    // raw in feet and without a typed copy.
                                    DataList.Last().DataDict["Par_X_Überstand"] = fecAnF.LookupParameter("X_Überstand").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Z_Überstand") != null)
                                {
                                    DataList.Last().DataDict["Par_Z_Überstand"] = fecAnF.LookupParameter("Z_Überstand").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Versatz") != null)
                                {
                                    DataList.Last().DataDict["Par_Versatz"] = fecAnF.LookupParameter("Versatz").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Offset") != null)
                                {
                                    DataList.Last().DataDict["Par_Offset"] = fecAnF.LookupParameter("Offset").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Z_Niveauversatz") != null)
                                {
                                    DataList.Last().DataDict["Par_Z_Niveauversatz"] = fecAnF.LookupParameter("Z_Niveauversatz").AsDouble();
                                }
                                if (fecAnF.LookupParameter("Deckenhöhe") != null)
                                {
                                    double d = fecAnF.LookupParameter("Deckenhöhe").AsDouble();
                                    DataList.Last().DataDict["Par_Deckenhöhe"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    // Overwrites any Depth taken from Tiefe above.
                                    DataList.Last().Depth = d.ToString("F", nfi);
                                }
                                if (fecAnF.LookupParameter("Tiefe_Obj") != null)
                                {
                                    double d = fecAnF.LookupParameter("Tiefe_Obj").AsDouble();
                                    DataList.Last().DataDict["Par_Tiefe_Obj"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    // Overwrites any Height taken from Trassenhöhe above.
                                    DataList.Last().Height = d.ToString("F", nfi);
                                }
                                if (fecAnF.LookupParameter("Breite_Obj") != null)
                                {
                                    double d = fecAnF.LookupParameter("Breite_Obj").AsDouble();
                                    DataList.Last().DataDict["Par_Breite_Obj"] = d;
                                    d = VelvaTro_Utils.Util.FootToMeter(d);
                                    // Overwrites any Width taken from Trassenbreite above.
                                    DataList.Last().Width = d.ToString("F", nfi);
                                }
                                if (fecAnF.LookupParameter("Y_Überstand") != null)
                                {
                                    DataList.Last().DataDict["Par_Y_Überstand"] = fecAnF.LookupParameter("Y_Überstand").AsDouble();
                                }

                                if (fecAnF.LookupParameter("CAx_Gewerk") != null)
                                {
                                    DataList.Last().DataDict["Par_Gewerk"] = DataList.Last().Gewerk = fecAnF.LookupParameter("CAx_Gewerk").AsString();
                                }
                                if (fecAnF.LookupParameter("CAx Nutzung") != null)
                                {
                                    DataList.Last().DataDict["Par_Nutzung"] = fecAnF.LookupParameter("CAx Nutzung").AsString();
                                }

                                if (fecAnF.LookupParameter("Kommentare") != null)
                                {
                                    DataList.Last().DataDict["Par_Kommentare"] = fecAnF.LookupParameter("Kommentare").AsString();
                                    // The comment text also goes to the debug log, so it appears
                                    // only when log4net is configured at Debug level or lower.
                                    logger.Debug(string.Format("[Par_Kommentare] - {0}", DataList.Last().DataDict["Par_Kommentare"]));
                                }
                                if (fecAnF.LookupParameter("CAx_Kommentar") != null)
                                {
                                    DataList.Last().DataDict["Par_Kommentar"] = fecAnF.LookupParameter("CAx_Kommentar").AsString();
                                }
                                if (fecAnF.LookupParameter("CAx_Architekt_Kommentar") != null)
                                {
                                    DataList.Last().DataDict["Par_Architekt_Kommentar"] = fecAnF.LookupParameter("CAx_Architekt_Kommentar").AsString();
                                }
                                if (fecAnF.LookupParameter("CAx_Tragwerk_Kommentar") != null)
                                {
                                    DataList.Last().DataDict["Par_Tragwerk_Kommentar"] = fecAnF.LookupParameter("CAx_Tragwerk_Kommentar").AsString();
                                }
                                if (fecAnF.LookupParameter("CAx_Gebäudetechnik_Kommentar") != null)
                                {
                                    DataList.Last().DataDict["Par_Gebäudetechnik_Kommentar"] = fecAnF.LookupParameter("CAx_Gebäudetechnik_Kommentar").AsString();
                                }
                                if (fecAnF.LookupParameter("CAx_Basis_Bauteil_Tragend") != null)
                                {
                                    // The integer flag counts as true only when it equals 1, so 0,
                                    // 2 or any other value gives false; a missing parameter also
                                    // stores false in DataDict, while the typed property is then
                                    // left as it was.
                                    DataList.Last().DataDict["Par_Basis_Bauteil_Tragend"] = DataList.Last().Basis_Bauteil_Tragend = (Int32)(fecAnF.LookupParameter("CAx_Basis_Bauteil_Tragend").AsInteger()) == 1;
								} else {
                                    DataList.Last().DataDict["Par_Basis_Bauteil_Tragend"] = false;
								}

                            } // KZ ist Aussparung
                        } // KZ

                    } // foreach
                 } // end of main-using-block
         }
            catch (Exception ex)
            {
                // Any failure is logged and reported as Failed with its message; the items
                // collected so far are dropped.
                logger.Error("Error: ", ex);
                message = ex.Message;
                return Result.Failed;
            }
            finally {
                // Runs even after an error: for a saved model, removes the <model name>_Families
                // folder beside App.ThisApp.FileName, with all its contents.
                if (App.ThisApp.FileName != null && !String.IsNullOrEmpty(doc.PathName))
                {
                    // Example: App.ThisApp.FileName D:\data\store.xml and model C:\proj\Haus.rvt
                    // give D:\data\Haus_Families; an unsaved model has an empty PathName, so
                    // nothing is removed.
                    String src = Path.GetDirectoryName(App.ThisApp.FileName);
                    src = Path.Combine(src, Path.GetFileNameWithoutExtension(doc.PathName));
                    src += "_Families";
                    if (Directory.Exists(src))
                    {
                        // Delete with true removes the folder recursively; it runs in finally,
                        // outside the try, so an exception it throws leaves Execute instead of
                        // becoming Result.Failed.
                        Directory.Delete(src, true);
                    }
                }
            }

            // Returned when the body completed; an exception returns Failed above.
            return Result.Succeeded;
        }
    } // class
} // namespace
