/*
 * Finds family types in a project whose shared parameter carries the same name as a definition in
 * the current shared parameter file but a different GUID, and copies the findings to the clipboard
 * as a table. GetProjectParameterData compares every family type against every definition in every
 * group of that file, collecting one record per mismatch. Execute turns each record into a
 * tab-separated row under a header and replaces the clipboard text with the table. It then shows a
 * dialog telling the user to paste it into a spreadsheet. Family documents are refused before any
 * search runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace DalroMex
{
    ///<summary>
    ///  Lists family type parameters whose shared parameter GUID differs from the
    ///  one in the shared parameter file and copies the result to the clipboard.
    ///</summary>
    [Transaction(TransactionMode.Manual)]
    public class CmdProjectParameterGuids : IExternalCommand
    {
        /// <summary>
        /// One mismatch row: GetProjectParameterData fills the definition, family type, parameter
        /// and both GUID strings, and Execute fills the shared-status flags later.
        /// </summary>
        private class ProjectParameterData
        {
            public Definition Definition;
            public ElementBinding Binding;
            public FamilySymbol FamilySymbol;
            public Parameter Parameter;
            public string Name;
            /// <summary>
            /// Stays false until PopulateProjectParameterData runs; while false, Execute writes
            /// "&lt;Unknown&gt;" in the shared column.
            /// </summary>
            public bool IsSharedStatusKnown;
            public bool IsShared;
            public bool IsTypeParameter;
            /// <summary>
            /// Both GUIDs are captured as strings during collection so Execute can write them into
            /// the row unchanged.
            /// </summary>
            public string parameterGUID;
            public string definitionGUID;
        }

        /// <summary>
        /// Returns one record per family type and definition pair that mismatches; for example,
        /// three types that each carry one mismatched name yield three records.
        /// </summary>
        private static List<ProjectParameterData> GetProjectParameterData(Document doc)
        {
            if (doc == null)
                throw new ArgumentNullException("doc");
            if (doc.IsFamilyDocument)
                throw new Exception("doc can not be a family document.");

            List<ProjectParameterData> result = new List<ProjectParameterData>();
            DefinitionFile definitionFile = doc.Application.OpenSharedParameterFile();
            // With no shared parameter file available there is nothing to compare, so an empty
            // list comes back and Execute copies only the header row.
            if (definitionFile == null)
                return result;

            using (FilteredElementCollector collector = new FilteredElementCollector(doc))
            using (ElementClassFilter symbolFilter = new ElementClassFilter(typeof(FamilySymbol)))
            {
                // Types from different families that share a name land in one list, but no type is
                // dropped or merged, so each is still visited exactly once.
                Dictionary<string, List<FamilySymbol>> symbolsByName = collector.WherePasses(symbolFilter)
                    .Cast<FamilySymbol>()
                    .GroupBy(e => e.Name)
                    .ToDictionary(g => g.Key, g => g.ToList());

                foreach (KeyValuePair<string, List<FamilySymbol>> entry in symbolsByName)
                {
                    foreach (FamilySymbol symbol in entry.Value)
                    {
                        // Every definition of every group is tested against the type, so the work
                        // grows with the number of types times the number of definitions.
                        foreach (DefinitionGroup group in definitionFile.Groups)
                        {
                            foreach (ExternalDefinition definition in group.Definitions)
                            {
                                // Matching is by name only, so the parameter found may be a
                                // different shared parameter that merely shares the definition's
                                // name; the GUID test below is what singles those out.
                                Parameter parameter = symbol.LookupParameter(definition.Name);
                                // IsShared is tested before GUID is read, so the GUID comparison
                                // only ever runs on shared parameters.
                                if (parameter != null && parameter.IsShared && parameter.GUID != definition.GUID)
                                {
                                    // The lookup is made on the family type itself, so every
                                    // record is marked as a type parameter.
                                    result.Add(new ProjectParameterData
                                    {
                                        Definition = definition,
                                        FamilySymbol = symbol,
                                        Parameter = parameter,
                                        IsTypeParameter = true,
                                        parameterGUID = parameter.GUID.ToString(),
                                        definitionGUID = definition.GUID.ToString()
                                    });
                                }
                            }
                        }
                    }
                }
            }
            return result;
        }

        private static bool AddProjectParameterBinding(Document doc, ProjectParameterData projectParameterData, Category category)
        {
            if (doc == null)
                throw new ArgumentNullException("doc");
            if (doc.IsFamilyDocument)
                throw new Exception("doc can not be a family document.");
            if (projectParameterData == null)
                throw new ArgumentNullException("projectParameterData");
            if (category == null)
                throw new ArgumentNullException("category");

            bool result = false;
            CategorySet categories = projectParameterData.Binding.Categories;
            if (categories.Contains(category))
                throw new Exception(string.Format("The project parameter '{0}' is already bound to the '{1}' category.",
                    projectParameterData.Definition.Name, category.Name));

            categories.Insert(category);
            if (projectParameterData.Binding is InstanceBinding)
            {
                InstanceBinding instanceBinding = doc.Application.Create.NewInstanceBinding(categories);
                if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, instanceBinding))
                    result = true;
            }
            else
            {
                TypeBinding typeBinding = doc.Application.Create.NewTypeBinding(categories);
                if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, typeBinding))
                    result = true;
            }
            return result;
        }

        private static void PopulateProjectParameterData(Parameter parameter, ProjectParameterData projectParameterDataToFill)
        {
            if (parameter == null)
                throw new ArgumentNullException("parameter");
            if (projectParameterDataToFill == null)
                throw new ArgumentNullException("projectParameterDataToFill");

            projectParameterDataToFill.IsSharedStatusKnown = true;
            projectParameterDataToFill.IsShared = parameter.IsShared;
        }

        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            Document doc = commandData.Application.ActiveUIDocument.Document;
            if (doc.IsFamilyDocument)
            {
                message = "The document must be a project document.";
                return Result.Failed;
            }

            List<ProjectParameterData> dataList = GetProjectParameterData(doc);
            StringBuilder sb = new StringBuilder();
            // Seven tab-separated columns; a row only reaches all seven when the parameter is
            // known to be shared.
            sb.AppendLine("FAMILY NAME\tTYPE NAME\tPARAMETER NAME\tIS TYPE PARAM?\tIS SHARED?\tParameter GUID\tDefinition GUID");
            foreach (ProjectParameterData data in dataList)
            {
                sb.Append(data.FamilySymbol.Family.Name);
                sb.Append("\t");
                sb.Append(data.FamilySymbol.Name);
                sb.Append("\t");
                sb.Append(data.Parameter.Definition.Name);
                sb.Append("\t");
                sb.Append(data.IsTypeParameter.ToString());
                sb.Append("\t");
                // Records from GetProjectParameterData always have Definition set, so the status
                // is always filled here. It comes out as shared, since every collected parameter
                // passed the IsShared test.
                if (data.Definition != null)
                    PopulateProjectParameterData(data.Parameter, data);

                if (data.IsSharedStatusKnown)
                    sb.Append(data.IsShared.ToString());
                else
                    sb.Append("<Unknown>");

                // The GUID columns are appended only for shared parameters; otherwise the row ends
                // after the shared column.
                if (data.IsSharedStatusKnown && data.IsShared)
                {
                    sb.Append("\t");
                    sb.Append(data.parameterGUID);
                    sb.Append("\t");
                    sb.Append(data.definitionGUID);
                }
                sb.AppendLine();
            }

            // The clipboard is cleared first so that only the new table is left on it.
            System.Windows.Forms.Clipboard.Clear();
            System.Windows.Forms.Clipboard.SetText(sb.ToString());

            // The dialog tells the user the results are on the clipboard and should be pasted into
            // a spreadsheet; the command reports success once it closes.
            using (TaskDialog dialog = new TaskDialog("Ergebnisse sind im Clipboard"))
            {
                dialog.MainInstruction = "Ergebnisse sind im Clipboard";
                dialog.MainContent = "Kopiere das Clipboard in eine Tabellenkalkulation um die Ergebnisse zu sehen.";
                dialog.Show();
                return Result.Succeeded;
            }
        }
    }
}
