/*
 * Holds two Revit external commands, a selection filter and a small record type. The first command
 * returns Cancelled unless Manager.Instance.IsValidLicense(false) passes, then loads a saved
 * folder path from the current user's registry into a static field and opens a modal status
 * dialog. The second runs only in a family document: it reads an XML list of parameter entries,
 * maps each entry's group label and type name onto Revit enums, and adds each missing parameter in
 * its own transaction, then sets a formula or a value. While doing so it switches the
 * application's shared parameter file as entries require, and puts back the previous path at the
 * end.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.Attributes;
using log4net;
using log4net.Config;
using System.IO;
using VelvaTro_Utils;
using DalroMex;
using System.Reflection;
using static VelvaTro_Utils.Util;

using RvtMsg = System.String;
using RvtRes = Autodesk.Revit.UI.Result;
using RvtApp = Autodesk.Revit.ApplicationServices.Application;
using RvtSchema = Autodesk.Revit.DB.ExtensibleStorage.Schema;
using System.Xml.Linq;

namespace VelleBex
{

  /// <summary>
  /// Manual transaction mode means Revit opens no transaction around Execute, so any model change
  /// must start its own Transaction.
  /// </summary>
  [Transaction(TransactionMode.Manual)]
  [Regeneration(RegenerationOption.Manual)]
  [Journaling(JournalingMode.UsingCommandData)]
  public class UpdateFamilyParameter : IExternalCommand
  {
    static readonly ILog log = LogManager.GetLogger(typeof(UpdateFamilyParameter));

    /// <summary>
    /// Reads the saved path into m_family_folder before showing the dialog, so the dialog can pick
    /// up that value; the command returns Succeeded whatever the dialog does.
    /// </summary>
    public RvtRes Execute(ExternalCommandData commandData, ref RvtMsg message, ElementSet elements)
    {
      UIApplication uiApp = commandData.Application;
      UIDocument uiDoc = uiApp.ActiveUIDocument;
      RvtApp adoc = uiApp.Application;
      Document doc = uiDoc.Document;

      // Returns before the registry read or the dialog, so a failed check changes nothing.
      if (!Manager.Instance.IsValidLicense(false))
      {
        return Result.Cancelled;
      }

      try
      {

        Microsoft.Win32.RegistryKey key;
        // If the key or the "fromPath" value is missing, m_family_folder keeps its current value:
        // either the static default or a path read during an earlier run in the same session.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(@"SOFTWARE\RALDERIO\REVIT\2018\UpdateFamilyParameter\Parameter", true);

        if (key != null)
        {
          object value = (object)key.GetValue("fromPath");
          if (value != null)
          {
            m_family_folder = value.ToString();
          }
          key.Close();
        }
      }
      catch (Exception ex)
      {
        // Registry errors are only logged, so the dialog still opens with the folder unchanged.
        log.Error("Error: ", ex);
      }

      // The using block disposes the dialog once the modal ShowDialog call returns.
      using (DialogShowStatus dlg = new DialogShowStatus(adoc, doc))
      {
        dlg.StartPosition = FormStartPosition.CenterScreen;
        dlg.ShowDialog();
      }

      return Result.Succeeded;
    }
    static string AddInPath = typeof(DalroMex.App).Assembly.Location;
    static string AddinDirectory = Path.GetDirectoryName(AddInPath);
    const double PRECISION = 0.000001;
    /// <summary>
    /// OnDocumentChanged appends to this list on each change event, and the shown code never clears
    /// it, so ids build up.
    /// </summary>
    List<ElementId> _added_element_ids = new List<ElementId>();
    private const string _family_ext = "prb";
    /// <summary>
    /// Static, so the value is shared by all instances and lasts for the whole session. It starts
    /// as the directory of this assembly.
    /// </summary>
    private static string m_family_folder = Path.GetDirectoryName(typeof(UpdateFamilyParameter).Assembly.Location);

    private void OnDocumentChanged(object sender, Autodesk.Revit.DB.Events.DocumentChangedEventArgs e)
    {
      var addedElementsIds = e.GetAddedElementIds();
      _added_element_ids.AddRange(addedElementsIds);
    }
  }

  /// <summary>
  /// The this() call assigns the auto-property backing fields before the setters run, which a
  /// struct constructor needs.
  /// </summary>
  public struct ListItem
  {
    public string Name { get; set; }
    public string MatchKey { get; set; }

    public string NodeName { get; set; }

    public ListItem(string name, string matchKey, string nodeName)
      : this()
    {
      Name = name;
      MatchKey = matchKey;
      NodeName = nodeName;
    }
  }

  /// <summary>
  /// Imports family parameters from XML. Each entry becomes one parameter in the open family
  /// document.
  /// </summary>
  [Transaction(TransactionMode.Manual)]
  [Regeneration(RegenerationOption.Manual)]
  public class CmdImportFamilyParameters : IExternalCommand
  {
    static readonly ILog log = LogManager.GetLogger(typeof(IExternalCommand));

    public RvtRes Execute(ExternalCommandData commandData, ref RvtMsg message, ElementSet elements)
    {
      UIApplication uiApp = commandData.Application;
      UIDocument uiDoc = uiApp.ActiveUIDocument;
      RvtApp adoc = uiApp.Application;
      Document doc = uiDoc.Document;

      // Validate Family
      if (!doc.IsFamilyDocument)
      {
        // Project documents have no FamilyManager, so the command stops here with Failed.
        return Result.Failed;
      }

      // Errors from the file dialog are only logged, and the command still returns Succeeded.
      try
      {
        string folder = Path.GetDirectoryName(typeof(DalroMex.App).Assembly.Location);
        OpenFileDialog open = new OpenFileDialog();
        open.Title = "XML Family-Parameter Datei öffnen";
        open.Filter = "XML files|*.xml";
        open.InitialDirectory = folder;
        using (OpenFileDialog pD = open)
        {
          if (pD.ShowDialog() == System.Windows.Forms.DialogResult.OK)
          {
            string sharedParamsPathSafe = adoc.SharedParametersFilename; // to be safe... will reset at the end...

            try
            {
              // Keys are display labels, so an XML groupName must match the label text in Revit's
              // current UI language. When two groups share a label, the first enum value is kept.
              Dictionary<string, BuiltInParameterGroup> biparams = new Dictionary<string, BuiltInParameterGroup>();
              foreach (var value in Enum.GetValues(typeof(BuiltInParameterGroup)))
              {
                var key = LabelUtils.GetLabelFor((BuiltInParameterGroup)value);
                if (!biparams.ContainsKey(key))
                {
                  biparams.Add(key, (BuiltInParameterGroup)value);
                }
              }

              // Keys are enum member names such as "Length"; a repeated name keeps its first
              // value.
              Dictionary<string, ParameterType> parameterTypes = new Dictionary<string, ParameterType>();
              foreach (var value in Enum.GetValues(typeof(ParameterType)))
              {
                var key = value.ToString();
                if (!parameterTypes.ContainsKey(key))
                {
                  parameterTypes.Add(value.ToString(), (ParameterType)value);
                }
              }

              FamilyManager mgr = doc.FamilyManager;
              // Walks the child nodes of every FamilyParameterList element. Text and comment nodes
              // fail the XElement test and are skipped. Entries whose type or group is not
              // recognised are dropped without a message.
              foreach (XNode node in XDocument.Load(pD.FileName).Descendants("FamilyParameterList").Nodes().Select(item => item))
              {
                if (node is XElement)
                {
                  var elem = node as XElement;
                  // If an attribute is absent, Attribute returns null and .Value throws. The catch
                  // below then ends the whole import, but entries committed before that point are
                  // kept.
                  string paramType = elem.Attribute("type").Value.ToString();
                  if (parameterTypes.ContainsKey(paramType))
                  {
                    var pType = parameterTypes[paramType];

                    string groupName = elem.Attribute("groupName").Value.ToString();
                    if (biparams.ContainsKey(groupName))
                    {
                      var group = biparams[groupName];

                      string value = elem.Attribute("value").Value.ToString();

                      // One transaction per entry, so every parameter committed earlier survives a
                      // later failure.
                      using (Transaction tr = new Transaction(doc))
                      {
                        tr.Start("Transaction Name");
                        string name = elem.Attribute("name").Value.ToString();
                        FamilyParameter fp = mgr.get_Parameter(name);
                        if (fp != null)
                        {
                          // An existing name skips the entry. The started transaction is disposed
                          // without Commit, so it rolls back.
                          continue;
                        }

                        // Only the exact text "false" gives an instance parameter; any other
                        // value, including "False", makes a type parameter. The "true" checks
                        // below are just as strict about case.
                        bool isInstance = elem.Attribute("isTypeParameter").Value.ToString() == "false";
                        if (elem.Attribute("isSharedParameter").Value.ToString() == "true")
                        {
                          string sharedParameterFile = elem.Attribute("sharedParameterFile").Value.ToString();
                          if (File.Exists(sharedParameterFile))
                          {
                            adoc.SharedParametersFilename = sharedParameterFile;
                          }
                          else
                          {
                            // After this message the code still opens the current shared parameter
                            // file, which may be the one an earlier entry set or the user's own
                            // file.
                            Util.ErrorMsg(string.Format("Datei existiert nicht: {0}", sharedParameterFile));
                          }
                          DefinitionFile dF = adoc.OpenSharedParameterFile();
                          if (null == dF)
                          {
                            throw new Exception("No SharedParameter File!");
                          }

                          //get/create the group in the file
                          DefinitionGroup group2 = null;
                          // Uses the last group that already holds a definition with this name. If
                          // no group does, a group named after the groupName label is created.
                          foreach (DefinitionGroup grp in dF.Groups)
                            foreach (Definition def in grp.Definitions)
                              if (def.Name == name)
                                group2 = grp;

                          if (group2 == null)
                            group2 = dF.Groups.Create(groupName);

                          ExternalDefinition def2 = VelvaTro.HelperParams.GetOrCreateSharedParamDefinition(group2, pType, name, true, Guid.Empty, true) as ExternalDefinition;

                          fp = doc.FamilyManager.AddParameter(def2, group, isInstance);
                        }
                        else
                        {
                          fp = doc.FamilyManager.AddParameter(name, group, pType, isInstance);
                        }

                        if (elem.Attribute("isFormula").Value.ToString() == "true")
                        {
                          // Formula entries pass the value text to SetFormula unchanged.
                          mgr.SetFormula(fp, value);
                        }
                        else
                        {
                          switch (fp.StorageType)
                          {
                            case StorageType.Double:
                              // Decimals are read with the invariant culture ("0.5"), whatever
                              // the user's Windows settings.
                              mgr.Set(fp, double.Parse(value, System.Globalization.CultureInfo.InvariantCulture));
                              break;
                            case StorageType.Integer:
                              mgr.Set(fp, int.Parse(value));
                              break;
                            case StorageType.String:
                              mgr.Set(fp, value);
                              break;
                            // Other storage types, for example ElementId, leave the parameter
                            // added but without a value.
                            default:
                              break;
                          }
                        }

                        tr.Commit();
                      }
                    }
                  }
                }
              }
            }
            catch (Exception ex)
            {
              log.Error("Error: ", ex);
              // Parse errors, missing attributes and Revit API errors all end up here and stop the
              // rest of the file.
              MessageBox.Show("Error: Could not read file from disk. Original error: " + ex.Message);
            }
            finally
            {
              // Runs even after an exception, so the user's shared parameter file setting is
              // always put back.
              adoc.SharedParametersFilename = sharedParamsPathSafe;
            }
          }
        }
      }
      catch (Exception ex)
      {
        log.Error("Error: ", ex);
      }
      return RvtRes.Succeeded;

    }

    /// <summary>
    /// Cast throws InvalidCastException for any element that is not a T, and the error shows up
    /// while ToList runs. The Select(p =&gt; p) step returns each item unchanged, and the result is
    /// a new list.
    /// </summary>
    public static List<T> RawConvertSetToList<T>(System.Collections.IEnumerable set)
    {
      return set.Cast<T>().Select(p => p).ToList();
    }
  }

  /// <summary>
  /// Lets only FamilyInstance elements pass during interactive picking.
  /// </summary>
  public class FamilyInstSelectionFilter : ISelectionFilter
  {
    private Document doc;

    public FamilyInstSelectionFilter(Document document)
    {
      this.doc = document;
    }

    public bool AllowElement(Element elem)
    {
      if (elem is FamilyInstance)
      {
        return true;
      }

      return false;
    }

    /// <summary>
    /// Turns down every reference whatever its position, so only whole elements accepted by
    /// AllowElement can be picked.
    /// </summary>
    public bool AllowReference(Reference refer, XYZ pos)
    {
      return false;
    }
  }
}
