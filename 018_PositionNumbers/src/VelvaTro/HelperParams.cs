/*
 * Helpers for Revit parameters: finding a parameter on an element by name, opening or creating a
 * shared parameter file, group and definition, and binding a shared parameter to a category.
 * GetOrCreateElemSharedParam returns a parameter already on the element, otherwise calls the
 * path-based BindSharedParam. That overload opens the file through GetOrCreateSharedParamsFile,
 * gets the group, and passes both to the main BindSharedParam, which extends an existing binding
 * or creates the definition and inserts a new binding. getprojectParametersList uses
 * GetProjectParameterData, AddProjectParameterBinding and PopulateProjectParameterData to bind
 * project parameters to extra categories and record whether each is shared. Binding changes must
 * run inside an open transaction; the file, group, definition and binding methods trace exceptions
 * and answer null or eFailed, while the project parameter methods throw on bad arguments.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Media;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using static VelvaTro.RawSharedParameterInfo;

namespace VelvaTro
{
    public static class HelperParams
    {
        /// <summary>
        /// Walks up the WPF visual tree from the object's parent and returns the nearest ancestor
        /// of type T, or null at the root; the starting object itself is never returned, even if it
        /// is a T.
        /// </summary>
        public static T FindAncestor<T>(System.Windows.DependencyObject dependencyObject)
    where T : System.Windows.DependencyObject
        {
            var parent = VisualTreeHelper.GetParent(dependencyObject);

            // Reaching the root without a match ends the recursion with null.
            if (parent == null) return null;

            var parentT = parent as T;
            return parentT ?? FindAncestor<T>(parent);
        }

        /// <summary>
        /// The name match ignores case here; see the overload below.
        /// </summary>
        public static Parameter GetElemParam(Element elem, string name)
        {
            return GetElemParam(elem, name, false);
        }

        /// <summary>
        /// Returns the first parameter in elem.Parameters whose definition name matches, or null;
        /// with duplicate names, which one comes first depends on the set's iteration order.
        /// Comparison uses the current culture.
        /// </summary>
        public static Parameter GetElemParam(Element elem, string name, bool matchCase)
        {
            StringComparison comparison = StringComparison.CurrentCultureIgnoreCase;

            if (matchCase)
            {
                comparison = StringComparison.CurrentCulture;
            }

            foreach (Parameter p in elem.Parameters)
            {
                if (p.Definition.Name.Equals(name, comparison))
                {
                    return p;
                }
            }
            return null;
        }

        /// <summary>
        /// Points the application at sharedParameterPath only for this call, creates an empty file
        /// there if none exists, opens it, and then restores the previous setting. Returns null if
        /// any step throws.
        /// </summary>
        public static DefinitionFile GetOrCreateSharedParamsFile(
          Autodesk.Revit.ApplicationServices.Application app,
          string sharedParameterPath
        )
        {
            string oldSharedParamsFileName = app.SharedParametersFilename;
            DefinitionFile sharedParamsFile = null;
            try
            {
                string saFileName = string.Empty;
                // string.Equals is ordinal and case-sensitive, so the same path in other letter
                // case counts as different and causes a switch and a restore.
                if (oldSharedParamsFileName.Equals(sharedParameterPath))
                {
                    saFileName = oldSharedParamsFileName;
                }
                else
                {
                    saFileName = sharedParameterPath;
                    app.SharedParametersFilename = saFileName;
                }

                if (!File.Exists(saFileName))
                {
                    // FileMode.Append creates a zero-length file and the using block closes it at
                    // once, so OpenSharedParameterFile finds a file at the path.
                    using (File.Open(saFileName, FileMode.Append))
                    {
                    }
                }
                sharedParamsFile = app.OpenSharedParameterFile();
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
            }
            finally
            {
                // Also runs after an exception, so the application's shared parameter setting is
                // put back whenever it was changed.
                if (!oldSharedParamsFileName.Equals(sharedParameterPath))
                {
                    app.SharedParametersFilename = oldSharedParamsFileName;
                }
            }
            return sharedParamsFile;
        }
        /// <summary>
        /// Returns the named group, creating it when the file has none; a null defFile, as after a
        /// failed open, raises an exception that is traced and turns into null.
        /// </summary>
        public static DefinitionGroup GetOrCreateSharedParamsGroup(DefinitionFile defFile, string grpName)
        {
            try
            {
                DefinitionGroup defGrp = defFile.Groups[grpName];
                if (defGrp == null)
                {
                    defGrp = defFile.Groups.Create(grpName);
                }
                return defGrp;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return null;
            }
        }

        /// <summary>
        /// Finds a definition by name in the group or creates it; an existing definition is
        /// returned as it is, even when its type, visibility or GUID differ from the arguments.
        /// </summary>
        public static Definition GetOrCreateSharedParamDefinition(
            DefinitionGroup defGrp,
            ParameterType parType,
            string parName,
            bool visible,
            Guid guid,
            bool UserModifiable = false
        )
        {
            try
            {
                Definition foundDef = defGrp.Definitions[parName];
                if (foundDef == null)
                {
                    ExternalDefinitionCreationOptions edco = new ExternalDefinitionCreationOptions(
                        parName,
                        parType
                    );
                    edco.Visible = visible;
                    edco.UserModifiable = UserModifiable;
                    // Guid.Empty asks for a fresh random GUID; any other value is used as given,
                    // so the parameter keeps the same identity wherever it is loaded.
                    if (guid== System.Guid.Empty)
                    {
                        edco.GUID = Guid.NewGuid();
                    }
                    else
                    {
                        edco.GUID = guid;
                    }
                    foundDef = defGrp.Definitions.Create(edco);
                }
                return foundDef;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return null;
            }
        }

        /// <summary>
        /// Returns the element's parameter when one with this name already exists (case ignored),
        /// without touching bindings. Otherwise binds a shared parameter to the element's category
        /// and reads it again; a wrong type or binding kind, or a failure, gives null.
        /// </summary>
        public static Parameter GetOrCreateElemSharedParam(
          Element elem,
          string paramName,
          string grpName,
          BuiltInParameterGroup group,
          ParameterType paramType,
          string sharedParameterPath,
          bool visible,
          bool instanceBinding
        )
        {
            try
            {
                Parameter param = GetElemParam(elem, paramName);
                if (param != null)
                {
                    return param;
                }
                BindSharedParamResult bindresult = BindSharedParam(
                    elem.Document,
                    elem.Category,
                    paramName,
                    grpName,
                    group,
                    paramType,
                    sharedParameterPath,
                    visible,
                    instanceBinding
                );
                if (
                  bindresult == BindSharedParamResult.eSuccessfullyBound
                  || bindresult == BindSharedParamResult.eAlreadyBound
                )
                {
                    // Read again because only the new binding makes the parameter appear on the
                    // element.
                    return GetElemParam(elem, paramName);
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return null;
            }
        }

        /// <summary>
        /// Always binds to the project information element's category as an instance parameter.
        /// </summary>
        public static Parameter GetOrCreateProjInfoSharedParam(
          Document doc,
          string paramName,
          string grpName,
          BuiltInParameterGroup group,
          ParameterType paramType,
          string sharedParameterPath,
          bool visible
        )
        {
            return GetOrCreateElemSharedParam(
                doc.ProjectInformation,
                paramName,
                grpName,
                group,
                paramType,
                sharedParameterPath,
                visible,
                true
            );
        }
        /// <summary>
        /// Resolves file and group from a path, then calls the overload below. Its userModifiable
        /// default is false, while the overload below defaults to true. If the file cannot be
        /// opened the group is null, and for a name not yet bound the definition cannot be created,
        /// which ends in eFailed.
        /// </summary>
        public static BindSharedParamResult BindSharedParam(
          Document doc,
          Category cat,
          string paramName,
          string grpName,
          BuiltInParameterGroup group,
          ParameterType paramType,
          string sharedParameterPath,
          bool visible,
          bool instanceBinding,
          bool userModifiable = false
        )
        {
            DefinitionFile sharedParamsFile = GetOrCreateSharedParamsFile(
                doc.Application,
                sharedParameterPath
            );
            DefinitionGroup defGrp = GetOrCreateSharedParamsGroup(sharedParamsFile, grpName);
            return BindSharedParam(doc, cat, paramName, sharedParamsFile, defGrp, grpName, group, paramType, visible, instanceBinding, userModifiable);
        }

        /// <summary>
        /// Bind or rebind provided Shared Parameter to provided category
        /// </summary>
        /// <param name="doc">current document</param>
        /// <param name="cat">category of elements which will have teh parameter</param>
        /// <param name="paramName">name of the parameter to bind or rebind</param>
        /// <param name="defFile">Shared parameter file</param>
        /// <param name="defGrp">group in the Shared parameter file</param>
        /// <param name="grpName">name of the existent or ne w group in the Shared parameter file</param>
        /// <param name="group">group of parameter nameto appear under </param>
        /// <param name="paramType">Ttype of the parameter, whoich will be allocated  </param>
        /// <param name="visible">should be parameter visible for user </param>
        /// <param name="instanceBinding">instance ro type binding</param>
        /// <param name="userModifiable">can user edit this parameter or not</param>
        public static BindSharedParamResult BindSharedParam(
          Document doc,
          Category cat,
          string paramName,
          DefinitionFile defFile,
          DefinitionGroup defGrp,
          string grpName,
          BuiltInParameterGroup group,
          ParameterType paramType,
          bool visible,
          bool instanceBinding,
          bool userModifiable = true
        )
        {
            try
            {
                Autodesk.Revit.ApplicationServices.Application app = doc.Application;
                // Collects the categories an existing binding of this name already covers, so the
                // rebinding below keeps them and only adds cat.
                CategorySet oldCats = app.Create.NewCategorySet();

                Definition def = null;
                DefinitionBindingMapIterator iterator = doc.ParameterBindings.ForwardIterator();
                bool bDefFound = false;
                // The assignment inside the condition leaves bDefFound true only when the loop
                // ends through break on a name match; running out of bindings sets it to false.
                while (bDefFound = iterator.MoveNext())
                {
                    def = iterator.Key;
                    ElementBinding oldBind = (ElementBinding)iterator.Current;
                    // Names match ignoring case, and the first matching binding is used.
                    if (paramName.Equals(def.Name, StringComparison.CurrentCultureIgnoreCase))
                    {
                        // Already bound to cat: nothing changes and only type and binding kind are
                        // checked; for example an existing instance binding requested as a type
                        // binding gives eWrongBindingType.
                        if (oldBind.Categories.Contains(cat))
                        {
                            if (!paramType.Equals(def.ParameterType))
                            {
                                return BindSharedParamResult.eWrongParamType;
                            }
                            else if (
                              instanceBinding == true
                              && oldBind.GetType() != typeof(InstanceBinding)
                            )
                            {
                                return BindSharedParamResult.eWrongBindingType;
                            }
                            else if (
                              instanceBinding == false
                              && oldBind.GetType() != typeof(TypeBinding)
                            )
                            {
                                return BindSharedParamResult.eWrongBindingType;
                            }
                            else
                            {
                                return BindSharedParamResult.eAlreadyBound;
                            }
                        }
                        // Not yet bound to cat: keep the found definition and copy its categories
                        // for the rebinding.
                        foreach (Category c in oldBind.Categories)
                        {
                            oldCats.Insert(c);
                        }
                        break;
                    }
                }
                if (bDefFound == false)
                {
                    // No binding with this name: take or create the definition in the shared
                    // parameter file, with a new GUID if it is created.
                    def = GetOrCreateSharedParamDefinition(
                        defGrp,
                        paramType,
                        paramName,
                        visible,
                        Guid.Empty,
                        userModifiable
                    );
                    ExternalDefinition extDef = def as ExternalDefinition;
                    if (extDef != null)
                    {
                        def = extDef;
                    }
                }
                // cat joins the copied categories; for example a parameter bound to Pipes and
                // requested for Ducts ends up bound to Pipes and Ducts.
                oldCats.Insert(cat);
                Binding newBind = null;
                if (instanceBinding)
                {
                    newBind = app.Create.NewInstanceBinding(oldCats);
                }
                else
                {
                    newBind = app.Create.NewTypeBinding(oldCats);
                }
                // Insert returns false when the definition is already bound, as in the extend case
                // above; ReInsert then replaces the old binding with the extended one.
                if (doc.ParameterBindings.Insert(def, newBind, group))
                {
                    return BindSharedParamResult.eSuccessfullyBound;
                }
                else
                {
                    if (doc.ParameterBindings.ReInsert(def, newBind, group))
                    {
                        return BindSharedParamResult.eSuccessfullyBound;
                    }
                    else
                    {
                        return BindSharedParamResult.eFailed;
                    }
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine(ex.Message);
                System.Diagnostics.Trace.WriteLine(ex.StackTrace);
                System.Diagnostics.Trace.Flush();
                return BindSharedParamResult.eFailed;
            }
        }

        /// <summary>
        /// Outcome of BindSharedParam: eAlreadyBound means the category already has the parameter
        /// with matching type and kind, the two eWrong values report a mismatch found there, and
        /// eFailed covers a rejected insert or any exception.
        /// </summary>
        public enum BindSharedParamResult
        {
            eAlreadyBound,
            eSuccessfullyBound,
            eWrongParamType,
            eWrongBindingType,
            eFailed,
        }
        /// <summary>
        /// One project parameter as read from the document's bindings; IsShared and GUID mean
        /// something only when IsSharedStatusKnown is true, and GUID is set only for shared
        /// parameters.
        /// </summary>
        public class ProjectParameterData
        {
            public Definition Definition;
            public ElementBinding Binding;
            public string Name;
            public bool IsSharedStatusKnown;
            public bool IsShared;
            public string GUID;
        }
        /// <summary>
        /// Binds every project parameter to the category of the first generic model and, where
        /// needed, to the type's category. It then records whether each parameter is shared. This
        /// changes bindings, so it must run inside a transaction. If the element has no type or
        /// the document no generic model, the list is returned without shared status filled in.
        /// </summary>
        public static List<ProjectParameterData> getprojectParametersList(Document doc, ElementId elId)
        {
            using (FilteredElementCollector labelingCollector = new FilteredElementCollector(doc))
            {
                // ed is null when the document has no generic models; the list is then returned
                // as it is.
                Element ed = labelingCollector.OfCategory(BuiltInCategory.OST_GenericModel).FirstElement();
                List<ProjectParameterData> setData = GetProjectParameterData(doc);
                CategorySet categories = null;

                Parameter param = null;
                Element instance = doc.GetElement(elId);
                // elId must name an element in doc; otherwise reading its type id throws.
                Element type = doc.GetElement(instance.GetTypeId());
                if (type == null || ed == null)
                {
                    return setData;
                }
                // Exceptions from AddProjectParameterBinding, for example for a null type
                // category, are not caught here and reach the caller.
                foreach (ProjectParameterData pdata in setData)
                {
                    if (pdata.Definition != null)
                    {
                        categories = pdata.Binding.Categories;
                        if (!categories.Contains(ed.Category)) //Если категории нет
                        {
                            //Устанавливаем привязку
                            bool isSuccess = AddProjectParameterBinding(doc, pdata, ed.Category);

                            if (isSuccess)
                            {
                                // After binding the generic model category, the parameter is first
                                // looked up on that generic model.
                                param = ed.get_Parameter(pdata.Definition);
                                if (param == null) //Если параметра нет
                                {
                                    // AddProjectParameterBinding throws for a category that is
                                    // already bound, so the type's category is bound only when
                                    // missing and otherwise read directly.
                                    if (!categories.Contains(type.Category))
                                    {
                                        if (AddProjectParameterBinding(doc, pdata, type.Category))
                                        {
                                            param = type.get_Parameter(pdata.Definition);
                                        }
                                    }
                                    else
                                    {
                                        param = type.get_Parameter(pdata.Definition);
                                    }

                                    if (param != null)
                                    {
                                        PopulateProjectParameterData(param, pdata); //Заполняем его данные               
                                    }
                                    else
                                    {
                                        // Neither the generic model nor the type carries the
                                        // parameter, so its shared status stays unknown.
                                        pdata.IsSharedStatusKnown = false;
                                    }
                                }
                                else
                                {
                                    PopulateProjectParameterData(param, pdata); //Заполняем его данные 
                                }
                            }
                            else
                            {
                                // Binding failed, so the shared status of the parameter stays
                                // unknown.
                                pdata.IsShared = false;
                                pdata.IsSharedStatusKnown = false;
                            }
                        }
                        else //Если категория привязана к параметру
                        {
                            // Already bound to the generic model category: no binding change, and
                            // the status is read from the generic model.
                            param = ed.get_Parameter(pdata.Definition);
                            if (param != null)
                            {
                                PopulateProjectParameterData(param, pdata); //Заполняем его данные               
                            }
                            else
                            {
                                pdata.IsSharedStatusKnown = false;
                            }
                        }
                    }
                }

                // Every entry is returned, including those whose shared status could not be found.
                return setData;
            }
        }

        /// <summary>
        /// Returns list of data for all project parameters.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <returns>A list of ProjectParameterData.</returns>
        public static List<ProjectParameterData> GetProjectParameterData(Document doc)
        {
            // Null and family documents are refused with an exception rather than an empty list.
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }

            if (doc.IsFamilyDocument)
            {
                throw new Exception("doc can not be a family document.");
            }

            List<ProjectParameterData> data = new List<ProjectParameterData>();

            // Visits every binding in the document's map once.
            DefinitionBindingMapIterator iterator = doc.ParameterBindings.ForwardIterator();
            // Reset places the iterator before the first entry, so MoveNext starts at the first
            // binding.
            iterator.Reset();
            while (iterator.MoveNext())
            {
                ProjectParameterData pbinding = new ProjectParameterData();
                //Эти данные помогут узнать, является ли параметр читаемым из кода.
                InternalDefinition definition = (InternalDefinition)iterator.Key;
                // The explicit cast above throws for a key that is not an InternalDefinition; this
                // check only skips null keys.
                if (definition != null)
                {
                    pbinding.Definition = definition;
                    pbinding.Name = iterator.Key.Name;
                    // as yields null for a binding that is not an ElementBinding, and the entry is
                    // still added.
                    pbinding.Binding = iterator.Current as ElementBinding;

                    data.Add(pbinding);
                }
            }

            return data;
        }

        /// <summary>
        /// Adds a category to a project parameter binding.
        /// If the parameter is currently an instance parameter, new category will belong to instance parameters too.
        /// Otherwise, the category will belong to the type parameters.
        /// </summary>
        /// <param name="doc">The Document.</param>
        /// <param name="projectParameterData">The ProjetParameterData object corresponding to the parameter being modified.</param>
        /// <param name="category">The category to add to the set of categories bound to the parameter.</param>
        public static bool AddProjectParameterBinding(Document doc, ProjectParameterData projectParameterData, Category category)
        {
            // Same document checks as above, plus null parameter data or category.
            if (doc == null)
            {
                throw new ArgumentNullException("doc");
            }

            if (doc.IsFamilyDocument)
            {
                throw new Exception("doc can not be a family document.");
            }

            if (projectParameterData == null)
            {
                throw new ArgumentNullException("projectParameterData");
            }

            if (category == null)
            {
                throw new ArgumentNullException("category");
            }

            bool isSuccess = false;

            // Starts from the categories the parameter is bound to now.
            CategorySet catSet = projectParameterData.Binding.Categories;

            // A category that is already bound counts as an error, so callers check Contains
            // first.
            if (catSet.Contains(category))
            {
                throw new Exception(string.Format("The project parameter '{0}' is already bound to the '{1}' category.", projectParameterData.Definition.Name, category.Name));
            }

            catSet.Insert(category);

            // The new binding keeps the old kind: an instance binding stays instance, anything
            // else becomes a type binding.
            if (projectParameterData.Binding is InstanceBinding)
            {
                Binding binding = doc.Application.Create.NewInstanceBinding(catSet);

                // ReInsert swaps the binding for the definition; a false result leaves isSuccess
                // false and raises no exception.
                if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, binding))
                {
                    isSuccess = true;
                }
            }
            else
            {
                Binding binding = doc.Application.Create.NewTypeBinding(catSet);

                if (doc.ParameterBindings.ReInsert(projectParameterData.Definition, binding))
                {
                    isSuccess = true;
                }
            }

            return isSuccess;
        }

        public static void PopulateProjectParameterData(Parameter parameter, ProjectParameterData projectParameterDataToFill)
        {
            if (parameter == null)
            {
                throw new ArgumentNullException("parameter");
            }

            if (projectParameterDataToFill == null)
            {
                throw new ArgumentNullException("projectParameterDataToFill");
            }

            // Marks the status as known and copies IsShared; GUID is written only for shared
            // parameters, so for others it keeps its earlier value.
            projectParameterDataToFill.IsSharedStatusKnown = true;
            projectParameterDataToFill.IsShared = parameter.IsShared;

            if (parameter.IsShared)
            {
                Guid guid = parameter.GUID;
                projectParameterDataToFill.GUID = parameter.GUID.ToString();
            }
        }

    }

}
