using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace EvroTix
{
  /// <summary>
  /// Steps through all family types in the project 
  /// and looks for any shared parameters in 
  /// each type whose GUID differs from the 
  /// definition with the same name in the shared parameter file.
  /// </summary>
  [Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
  class CmdProjectParameterGuids : IExternalCommand
  {
    /// <summary>
    /// Returns a list of shared parameters with a GUID conflict.
    /// </summary>
    static List<ProjectParameterData> GetProjectParameterData(Document doc)
    {
      // Validate parameter before proceeding.
      if (null == doc)
      {
        throw new System.ArgumentNullException("doc");
      }
      if (doc.IsFamilyDocument)
      {
        throw new Exception("doc can not be a family document.");
      }

      //-- Build a list of the names of all the project parameters for lookup below
      Dictionary<string, ElementBinding> projectParameters = new Dictionary<string, ElementBinding>();

      // Parameter names act as dictionary keys, so of two bindings with the same definition name
      // the last one is kept.
      DefinitionBindingMapIterator biterator = doc.ParameterBindings.ForwardIterator();
      biterator.Reset();
      while (biterator.MoveNext())
      {
        Definition definition = biterator.Key;
        ElementBinding binding = (ElementBinding)biterator.Current;
        projectParameters[definition.Name] = binding;
      }

      List<string> projectParameterNames = new List<string>(projectParameters.Keys);
      projectParameterNames.Sort();

      //-- Build a list of all the shared parameters
      List<SharedParameterElement> sharedParameters = new List<SharedParameterElement>();

      using (FilteredElementCollector spCollector = new FilteredElementCollector(doc))
      {
        FilteredElementCollector sharedParameterCollector = spCollector.OfClass(typeof(SharedParameterElement));

        foreach (SharedParameterElement sharedParameterElement in sharedParameterCollector)
        {
          sharedParameters.Add(sharedParameterElement);
        }
      };

      List<ProjectParameterData> projectParameterData = new List<ProjectParameterData>();

      // Returns null when no shared parameter file is set, and then no conflicts are reported.
      DefinitionFile file = doc.Application.OpenSharedParameterFile();
      if (null == file)
      {
        return projectParameterData;
      }
      using (FilteredElementCollector collector = new FilteredElementCollector(doc))
      {
        using (ElementClassFilter symbolFilter = new ElementClassFilter(typeof(FamilySymbol)))
        {
          IEnumerable<FamilySymbol> nameQuery =
              collector.WherePasses(symbolFilter).Cast<FamilySymbol>();
          // Grouping by type name only changes the visit order; every family type is still
          // checked.
          Dictionary<string, List<FamilySymbol>> dict = nameQuery.GroupBy(e => e.Name).ToDictionary(e => e.Key, e => e.ToList());

          foreach (KeyValuePair<string, List<FamilySymbol>> kv in dict)
          {
            foreach (FamilySymbol fs in kv.Value)
            {
              foreach (DefinitionGroup dg in file.Groups)
              {
                foreach (ExternalDefinition definition in dg.Definitions)
                {
                  // The lookup is by name, so a family parameter with the same name but a
                  // different GUID is reported as a conflict.
                  Parameter parameter = fs.LookupParameter(definition.Name);
                  bool isTypeParameter = true;

                  if (parameter != null && parameter.IsShared)
                  {
                    //-- only process if the GUID is different to be checked for hit
                    if (parameter.GUID != definition.GUID)
                    {
                      Element elem = parameter.Element;

                      // The parameter comes from the family type, so IsTypeParameter is true; Binding
                      // is never set on these rows.
                      ProjectParameterData ppd = new ProjectParameterData() { Definition = definition, FamilySymbol = fs, Parameter = parameter, IsTypeParameter = isTypeParameter, parameterGUID = parameter.GUID.ToString(), definitionGUID = definition.GUID.ToString() };

                      projectParameterData.Add(ppd);
                    }
                  }
                }
              }
            }
          }
        }
      }

      return projectParameterData;
    }

    /// <summary>
    /// Updates a project parameter in a document.
    /// </summary>
    static bool AddProjectParameterBinding(Document doc, ProjectParameterData projectParameterData, Category category)
    {
      // Validate parameters before proceeding.
      if (null == doc)
      {
        throw new System.ArgumentNullException("doc");
      }
      if (doc.IsFamilyDocument)
      {
        throw new Exception("doc can not be a family document.");
      }

      if (null == projectParameterData)
      {
        throw new System.ArgumentNullException("projectParameterData");
      }
      if (null == category)
      {
        throw new System.ArgumentNullException("category");
      }

      bool dirty = false;

      // Update the project parameter binding. If the binding already exists, then add to it.

      CategorySet categories = projectParameterData.Binding.Categories;
      // Binding a category twice is treated as an error rather than a no-op.
      if (categories.Contains(category))
      {
        throw new Exception(string.Format("The project parameter '{0}' is already bound to the '{1}' category.", projectParameterData.Definition.Name, category.Name));
      }

      // The category set is changed in place, then re-inserted as a new binding of the same kind.
      categories.Insert(category);

      if (projectParameterData.Binding is InstanceBinding)
      {
        InstanceBinding instanceBinding = doc.Application.Create.NewInstanceBinding(categories);
        if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, instanceBinding))
        {
          dirty = true;
        }
      }
      else
      {
        TypeBinding typeBinding = doc.Application.Create.NewTypeBinding(categories);
        // Anything that is not an InstanceBinding is re-inserted as a type binding.
        if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, typeBinding))
        {
          dirty = true;
        }
      }

      // True only when ReInsert reported a change; callers need an open transaction for ReInsert.
      return dirty;
    }

    private class ProjectParameterData
    {
      public Definition Definition { get; set; }
      public ElementBinding Binding { get; set; }
      public FamilySymbol FamilySymbol { get; set; }
      public Parameter Parameter { get; set; }
      public string Name { get; set; }
      public bool IsSharedStatusKnown { get; set; }
      public bool IsShared { get; set; }
      public bool IsTypeParameter { get; set; }
      public string parameterGUID { get; set; }
      public string definitionGUID { get; set; }
    }

    /// <summary>
    /// Populates the shared status of a parameter.
    /// </summary>
    static void PopulateProjectParameterData(Parameter parameter, ProjectParameterData projectParameterDataToFill)
    {
      // Validate parameters before proceeding.
      if (null == parameter)
      {
        throw new System.ArgumentNullException("parameter");
      }

      if (null == projectParameterDataToFill)
      {
        throw new System.ArgumentNullException("projectParameterDataToFill");
      }

      // Get shared status from the parameter's definition
      projectParameterDataToFill.IsSharedStatusKnown = true;
      projectParameterDataToFill.IsShared = parameter.IsShared;
      bool issh = parameter.IsShared;
    }

    /// <summary>
    /// Copies a report of the shared parameter GUID conflicts to the clipboard.
    /// </summary>
    public Autodesk.Revit.UI.Result Execute(Autodesk.Revit.UI.ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
    {
      Autodesk.Revit.DB.Document doc = commandData.Application.ActiveUIDocument.Document;

      if (doc.IsFamilyDocument)
      {
        message = "The document must be a project document.";

        return Autodesk.Revit.UI.Result.Failed;
      }

      DefinitionBindingMapIterator dbmapi = doc.ParameterBindings.ForwardIterator();

      while (dbmapi.MoveNext())
      {
        Definition Dkey = dbmapi.Key;
        ElementBinding kv = (ElementBinding)dbmapi.Current;
        foreach (Autodesk.Revit.DB.Category cat in kv.Categories)
        {
        }
      }

      using (FilteredElementCollector collector = new FilteredElementCollector(doc))
      {
        Element testelem = collector.OfCategory(BuiltInCategory.OST_ProjectInformation).FirstElement();
      };

      using (FilteredElementCollector collector2 = new FilteredElementCollector(doc).OfCategory(BuiltInCategory.OST_Walls))
      {
        collector2.WhereElementIsElementType();
        Element ex = collector2.FirstElement();
      }

      // Throws for a missing document; family documents are already turned away above.
      List<ProjectParameterData> projectParameterData = GetProjectParameterData(doc);

      StringBuilder results = new StringBuilder();

      // The header is tab-separated, so the clipboard text pastes into spreadsheet columns.
      results.AppendLine(
        Resources.VelvaTro.FamilyName + '\t' +
        Resources.VelvaTro.TypeName + '\t' +
        Resources.VelvaTro.ParameterName + '\t' +
        Resources.VelvaTro.IsTypePrameter + '?' + '\t' +
        Resources.VelvaTro.IsShared + '?' + '\t' +
        Resources.VelvaTro.ParameterGuid + '\t' +
        Resources.VelvaTro.DefinitionGuid);

      foreach (ProjectParameterData ppd in projectParameterData)
      {
        results.Append(ppd.FamilySymbol.Family.Name);
        results.Append("\t");
        results.Append(ppd.FamilySymbol.Name);
        results.Append("\t");
        results.Append(ppd.Parameter.Definition.Name);
        results.Append("\t");
        results.Append(ppd.IsTypeParameter.ToString());
        results.Append("\t");

        // Definition is always set by GetProjectParameterData, so every row gets its shared
        // status.
        if (ppd.Definition != null)
          PopulateProjectParameterData(ppd.Parameter, ppd);

        if (ppd.IsSharedStatusKnown)
        {
          results.Append(ppd.IsShared.ToString());
        }
        else
        {
          results.Append("<Unknown>");
        }

        // GUID columns are written only for shared parameters; other rows have fewer columns.
        if (ppd.IsSharedStatusKnown && ppd.IsShared)
        {
          results.Append("\t");
          results.Append(ppd.parameterGUID);
          results.Append("\t");
          results.Append(ppd.definitionGUID);
        }

        results.AppendLine();
      }

      // The clipboard calls need an STA thread, which the host command thread provides.
      System.Windows.Clipboard.Clear();
      System.Windows.Clipboard.SetText(results.ToString());

      using (TaskDialog rd = new TaskDialog(Resources.VelvaTro.ResultsInClipboard))
      {
        rd.MainInstruction = Resources.VelvaTro.ResultsInClipboard;
        rd.MainContent = Resources.VelvaTro.CopyToClipboard;
        rd.Show();

        return Result.Succeeded;
      }
    }
  }
}
