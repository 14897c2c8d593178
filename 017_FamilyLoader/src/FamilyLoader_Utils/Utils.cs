/*
 * Applies a parameter list stored as XML to an open Revit family document, and keeps a chosen
 * family folder in the current user's registry. UpdateParameters first builds two lookup tables
 * that turn the XML's groupName and type attribute text into BuiltInParameterGroup and
 * ParameterType values. It then handles each element under FamilyParameterList in its own
 * transaction, adding a parameter or, when asked, overwriting one that exists. Shared parameters
 * are read from the file named in each element, so the application's SharedParametersFilename is
 * changed during the run and restored afterwards. Errors are written to Trace, not thrown to the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.DB.Structure;
//VelvaTro
using VelvaTro;
using VelvaTro_Utils;

using System.Xml.Linq;
using Microsoft.Win32;

using Autodesk.Revit.DB.ExtensibleStorage;

namespace FamilyLoader_Utils
{
    /// <summary>
    /// Holds only static members and keeps no state between calls.
    /// </summary>
    class Utils
    {
        /// <summary>
        /// The key that 013's start-up creates; LoadFamilies reads the family folder ("fromPath") from it.
        /// </summary>
        internal const string ParameterKey = @"SOFTWARE\RALDERIO\REVIT\2019\FamilyLoader\Parameter";

        /// <summary>
        /// Keeps the folder chosen in the update dialog as "fromPath" under ParameterKey; where the
        /// key does not exist nothing is kept.
        /// </summary>
        static public void KeepFamilyFolder(string family_folder)
        {
            // Opened with write access, which SetValue needs; the path is under HKEY_CURRENT_USER,
            // so each Windows user keeps their own folder.
            RegistryKey key = Registry.CurrentUser.OpenSubKey(ParameterKey, true);
            if (key != null)
            {
                key.SetValue("fromPath", family_folder, RegistryValueKind.String);
                key.Dispose();
            }
        }

        /// <summary>
        /// Returns false only when familyDoc is not a family document; otherwise it returns true,
        /// even when elements were skipped or an exception was logged.
        /// </summary>
        static public bool UpdateParameters(Autodesk.Revit.UI.UIApplication uiapp, Autodesk.Revit.DB.Document familyDoc,  string parameterXmlFile)
        {
            if (!familyDoc.IsFamilyDocument)
            {
                return false;
            }
            // Kept so the finally block can put it back, because shared-parameter elements switch
            // the application to their own file.
            string paramFiletmp = uiapp.Application.SharedParametersFilename;
            try
            {
                
                // Maps each group's user-visible label to its enum value, so the XML's groupName
                // must hold the label text rather than the enum name; when two groups share a
                // label, the first one enumerated is kept.
                Dictionary<string, BuiltInParameterGroup> OBipListtmp = new Dictionary<string, BuiltInParameterGroup>();
                foreach (BuiltInParameterGroup item in Enum.GetValues(typeof(BuiltInParameterGroup)))
                {
                    string label = LabelUtils.GetLabelFor(item);
                    if (!OBipListtmp.ContainsKey(label))
                        OBipListtmp.Add(label, item);
                }

                // Maps enum names such as "Text" or "Length" to ParameterType; the ContainsKey
                // check stops a name from being added twice.
                Dictionary<string, ParameterType> OBipTypeListtmp = new Dictionary<string, ParameterType>();
                foreach (ParameterType item in Enum.GetValues(typeof(ParameterType)))
                {
                    if (!OBipTypeListtmp.ContainsKey(item.ToString()))
                        OBipTypeListtmp.Add(item.ToString(), item);
                }

                FamilyManager familyManagertmp = familyDoc.FamilyManager;

                
                XDocument doc = XDocument.Load(parameterXmlFile);

                // Nodes() yields every child node of every FamilyParameterList element, including
                // text and comments, which is why non-elements are skipped below.
                var childList = from c in doc.Descendants("FamilyParameterList").Nodes()
                                select c;

                foreach (XNode node in childList)
                {
                    XElement e = node as XElement;
                    if (e == null)
                    {
                        continue;
                    }
                    // A missing type, groupName, name, value or isFormula attribute throws here or
                    // below, and the outer catch then ends the whole loop, so later elements are
                    // not processed.
                    string parTypeStr = e.Attribute("type").Value.ToString();
                    // Elements whose type or group text matches no table entry are skipped without
                    // a message.
                    if (OBipTypeListtmp.ContainsKey(parTypeStr))
                    {
                        ParameterType parType = OBipTypeListtmp[parTypeStr];

                        string parGroupStr = e.Attribute("groupName").Value.ToString();
                        if (OBipListtmp.ContainsKey(parGroupStr))
                        {
                            BuiltInParameterGroup parGroup = OBipListtmp[parGroupStr];
                            string parName = e.Attribute("name").Value.ToString();
                            string parValue = e.Attribute("value").Value.ToString();

                            FamilyParameter fp = familyManagertmp.get_Parameter(parName);
                            // Only the exact lowercase text "true" turns on formula mode; "True"
                            // or "1" sets a plain value.
                            bool doFormula = e.Attribute("isFormula").Value.ToString().Equals("true");
                            // The else branch is taken when no parameter named parName exists and
                            // also when one exists but has no overwriteValue attribute; an
                            // existing parameter whose overwriteValue is not "true" is left
                            // unchanged.
                            if (fp != null &&
                                e.Attribute("overwriteValue") != null)
                            {
                                if (e.Attribute("overwriteValue").Value.ToString() == "true")
                                {

                                    // The catch sits inside the transaction, so Commit still runs
                                    // after a failed Set or SetFormula and the loop goes on to the
                                    // next element.
                                    using (Transaction t1 = new Transaction(familyDoc))
                                    {
                                        t1.Start("Transaction Name");
                                        try
                                        {
                                            if (doFormula)
                                            {
                                                familyManagertmp.SetFormula(fp, parValue);
                                            }
                                            else
                                            {
                                                switch (fp.StorageType)
                                                {
                                                    case StorageType.Double:
                                                        // Parsed with the invariant culture ("0.5") and
                                                        // stored in Revit internal units, so length
                                                        // values are in feet, not millimetres.
                                                        familyManagertmp.Set(fp, double.Parse(parValue, CultureInfo.InvariantCulture));
                                                        break;
                                                    // ElementId and None parameters are left without a
                                                    // value.
                                                    case StorageType.ElementId:

                                                        break;
                                                    case StorageType.Integer:
                                                        // int.Parse uses the current culture, unlike the
                                                        // invariant-culture double parsing above.
                                                        familyManagertmp.Set(fp, int.Parse(parValue));
                                                        break;
                                                    case StorageType.None:

                                                        break;
                                                    case StorageType.String:
                                                        familyManagertmp.Set(fp, parValue);
                                                        break;
                                                    default:
                                                        break;
                                                }
                                            }


                                        }
                                        catch (Exception exx)
                                        {
                                            Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, exx.Message));
                                            Trace.WriteLine(exx.StackTrace);
                                            Trace.Flush();
                                        }
                                        t1.Commit();
                                    }


                                }
                            }
                            else
                            {
                               using (Transaction t1 = new Transaction(familyDoc))
                               {
                                   t1.Start("Transaction Name");
                                  try
                                   {                                     
                                        // The third argument of AddParameter is isInstance, so
                                        // isTypeParameter="false" gives true here and yields an
                                        // instance parameter, while any other text yields a type
                                        // parameter.
                                        bool isType = (e.Attribute("isTypeParameter").Value.ToString() == "false");
                                        if(e.Attribute("isSharedParameter").Value.ToString()=="true")
                                        {
                                            string parSharedFile = e.Attribute("sharedParameterFile").Value.ToString();
                                            // When the named file is missing, an error message is
                                            // shown and the shared parameter file that is
                                            // currently set is opened instead, which may be one
                                            // set by an earlier element.
                                            if(File.Exists(parSharedFile))
                                            {
                                                uiapp.Application.SharedParametersFilename = parSharedFile;
                                            }
                                            else
                                            {
                                                VelvaTro_Utils.Util.ErrorMsg("Datei existiert nicht: "+ parSharedFile);
                                            }
                                            // A null result throws to the inner catch, so the
                                            // transaction commits with nothing added for this
                                            // element.
                                            DefinitionFile df = uiapp.Application.OpenSharedParameterFile();

                                            if (df == null)
                                            {
                                                throw new Exception("No SharedParameter File!");
                                            }

                                            DefinitionGroup dg = null;
                                            // Searches every group for a definition named parName;
                                            // if several groups hold one, the last group found is
                                            // used.
                                            foreach (DefinitionGroup grp in df.Groups)
                                            {
                                                foreach (Definition _def in grp.Definitions)
                                                {
                                                    if (_def.Name == parName)
                                                    {
                                                        dg = grp;
                                                    }
                                                }
                                            }

                                            // With no existing definition, the group named like
                                            // the XML's groupName label is reused or created in
                                            // the shared parameter file.
                                            if (dg == null)
                                            {
                                                dg = df.Groups.get_Item(parGroupStr) ?? df.Groups.Create(parGroupStr);

                                            }
                                            ExternalDefinition extDef = VelvaTro.HelperParams.GetOrCreateSharedParamDefinition(dg, parType, parName, true, Guid.Empty, true) as ExternalDefinition;
                                            fp = familyDoc.FamilyManager.AddParameter(extDef, parGroup,isType);
                                        }
                                        else
                                        {
                                            fp = familyDoc.FamilyManager.AddParameter(parName, parGroup, parType, isType);
                                        }
                                        
                                        doFormula = e.Attribute("isFormula").Value.ToString().Equals("true");
                                        if (doFormula)
                                        {
                                            familyManagertmp.SetFormula(fp, parValue);
                                        }
                                        else
                                        {
                                            // Same value handling as the overwrite path: doubles
                                            // in invariant culture and Revit internal units,
                                            // integers and strings as given, ElementId and None
                                            // untouched.
                                            switch (fp.StorageType)
                                            {
                                                case StorageType.Double:
                                                    familyManagertmp.Set(fp, double.Parse(parValue, CultureInfo.InvariantCulture));
                                                    break;
                                                case StorageType.ElementId:

                                                    break;
                                                case StorageType.Integer:
                                                    familyManagertmp.Set(fp, int.Parse(parValue));
                                                    break;
                                                case StorageType.None:

                                                    break;
                                                case StorageType.String:
                                                    familyManagertmp.Set(fp, parValue);
                                                    break;
                                                default:
                                                    break;
                                            }
                                        }
                                    }
                                    catch (Exception exx)
                                   {
                                       Trace.WriteLine(string.Format("{0} - {1}", DateTime.Now, exx.Message));
                                       Trace.WriteLine(exx.StackTrace);
                                       Trace.Flush();
                                   }
                                   t1.Commit();
                               }
                            }
                        }
                    }
                }


            }
            catch (Exception ex)
            {
                // Reached on XML load failures, missing attributes and other errors outside the
                // per-element transactions; the stack trace is indented under the timestamped
                // message.
                Trace.WriteLine(string.Format("[{0}]:{1}",DateTime.Now, ex.Message));
                Trace.Indent();
                Trace.WriteLine(ex.StackTrace);
                Trace.Unindent();
                Trace.Flush();
            }
            finally
            {
                // Runs on success and on failure, so the application ends with the shared
                // parameter file it had before the call.
                uiapp.Application.SharedParametersFilename = paramFiletmp;
            }

            return true;
        }

    }
}
