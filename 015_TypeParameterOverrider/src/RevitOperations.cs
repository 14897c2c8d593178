/*
 * Wraps one Revit project session so a user can pick a family instance, pick further instances of
 * the same family, and copy parameter values from one element onto the instance parameters of the
 * others. The flow starts with GetSelectedElement, which returns the picked element together with
 * its family, symbol and type. GetSelectedElementsOfFamilyOf then collects the elements to edit,
 * and OverrideParameters writes the values. For each parameter, OverrideParameters first opens the
 * family document to reject parameters the family defines as type parameters. It then writes to a
 * matching instance parameter, or first adds that parameter to the family and reloads the family
 * into the project. Every method works on the document, UI document and application captured by
 * the constructor, and each model change runs in its own short transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Architecture;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace Type_Parameter_Overrider
{
    /// <summary>
    /// Class for managing all interactions with Autodesk Revit
    /// </summary>
    public class RevitOperations
    {
        #region Class variables
        /// <summary>
        /// Revit UIApplication, which contains the views of the uiDocument
        /// </summary>
        private UIApplication uiApp;
        /// <summary>
        /// Revit UIDocument
        /// </summary>
        private UIDocument uiDoc;
        /// <summary>
        /// Revit Application
        /// </summary>
        private Autodesk.Revit.ApplicationServices.Application app;
        /// <summary>
        /// Revit Document
        /// </summary>
        private Document doc;
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public RevitOperations(ExternalCommandData commandData)
        {
            // All four fields come from the active UI document at construction time, so this
            // instance stays bound to that project even if the user later switches to another
            // document.
            this.uiApp = commandData.Application;
            this.uiDoc = this.uiApp.ActiveUIDocument;
            this.app = this.uiApp.Application;
            this.doc = this.uiDoc.Document;
        }

        /// <summary>
        /// Same field setup as the command-data constructor; ActiveUIDocument must be non-null
        /// here, otherwise reading its Document throws a NullReferenceException before the object
        /// is usable.
        /// </summary>
        public RevitOperations(UIApplication uiApp)
        {
            this.uiApp = uiApp;
            this.uiDoc = this.uiApp.ActiveUIDocument;
            this.app = this.uiApp.Application;
            this.doc = this.uiDoc.Document;
        }

        /// <summary>
        /// Return the element, whose id is passed
        /// </summary>
        /// <param name="elementId"></param>
        /// <returns></returns>
        public Element GetElementbyElementId(ElementId elementId)
        {
            // Document.GetElement yields null when the id matches no element, so callers that cast
            // the result with 'as' also receive null for ids of the wrong kind.
            return this.doc.GetElement(elementId);
        }
        /// <summary>
        /// Return the element, whose reference is passed
        /// </summary>
        /// <param name="reference"></param>
        /// <returns></returns>
        public Element GetElementbyReference(Reference reference)
        {
            // Turns a Reference produced by PickObject or PickObjects back into the element it
            // points at in this document.
            return this.doc.GetElement(reference);
        }

        /// <summary>
        /// Return the elementType of the element or null
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        public ElementType GetElementTypeOf(Element element)
        {
            // For an element without a type, GetTypeId gives InvalidElementId, GetElement then
            // finds nothing and the result is null; the 'as' cast also yields null when the found
            // element is not an ElementType.
            return (element.GetTypeId() != null) ? this.doc.GetElement(element.GetTypeId()) as ElementType : null;
        }

        /// <summary>
        /// Return the family of an element or null
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        public Family GetFamilyOf(Element element)
        {
            try
            {
                // Only family instances reach a family here: for any other element
                // GetFamilyInstanceOf returns null, the Symbol access throws
                // NullReferenceException, and the catch turns that into a null result. So
                // system-family elements such as walls or floors give null.
                return this.GetFamilyInstanceOf(element).Symbol.Family;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns all families of the document concerning the BuiltInCategory passed
        /// </summary>
        /// <param name="builtInCategory"></param>
        /// <returns></returns>
        public List<Family> GetAllFamiliesOf(BuiltInCategory builtInCategory)
        {
            // The collector keeps only Family elements of the requested category; an empty
            // category yields an empty list rather than null.
            FilteredElementCollector familiesCollector = new FilteredElementCollector(this.doc).OfClass(typeof(Family)).OfCategory(builtInCategory);
            try
            {
                // Any exception during enumeration or conversion returns null instead of a list,
                // so callers have to test for null as well as for an empty list.
                return familiesCollector.ToElements().Select(element => element as Family).ToList();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Return the family symbol of an element or null
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        public FamilySymbol GetFamilySymbolOf(Element element)
        {
            // Scans every FamilySymbol in the project and keeps the one whose id equals the
            // element's type id. The result is the element's own type when that type is a
            // FamilySymbol, and null otherwise.
            FilteredElementCollector symbolCollector = new FilteredElementCollector(this.doc).OfClass(typeof(FamilySymbol));
            try
            {
                return symbolCollector.ToElements().Where(x => x.Id.Equals(element.GetTypeId())).FirstOrDefault() as FamilySymbol;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Return a list of FamilySymbols or an empty list
        /// </summary>
        /// <param name="family"></param>
        /// <returns></returns>
        public List<FamilySymbol> GetFamilySymbolsOf(Family family)
        {
            // Unlike the other lookups, a null family is rejected with an exception instead of a
            // null result.
            if (family == null)
            {
                throw new ArgumentNullException(nameof(family));
            }

            try
            {
                // Each symbol id is resolved through GetElementbyElementId, so an id that does not
                // resolve to a FamilySymbol becomes a null entry in the list. Any exception makes
                // the whole result null.
                return family.GetFamilySymbolIds()
                    .Select(id => this.GetElementbyElementId(id) as FamilySymbol)
                    .ToList();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Return the family instance of an element or null
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        public FamilyInstance GetFamilyInstanceOf(Element element)
        {
            // Collects every FamilyInstance in the project and filters by id in memory. The result
            // is the passed element itself when it is a FamilyInstance and null otherwise, and the
            // cost grows with the number of instances in the model.
            FilteredElementCollector familyCollector = new FilteredElementCollector(this.doc).OfClass(typeof(FamilyInstance));
            try
            {
                return familyCollector.ToElements().Where(x => x.Id.Equals(element.Id)).FirstOrDefault() as FamilyInstance;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Change the familySymbol of the target element
        /// </summary>
        /// <param name="target"></param>
        /// <param name="reference"></param>
        public void ChangeFamilySymbol(Element target, Element reference)
        {
            // Both elements must be family instances; only the reference instance's absence is
            // reported before the combined check below.
            FamilyInstance targetInstance = this.GetFamilyInstanceOf(target);
            FamilyInstance refInstance = this.GetFamilyInstanceOf(reference);

            //Check refInstance Symbol whether it is activated or not. Only active symbols can be assigned
            if (refInstance != null)
            {
                refInstance.Symbol.Activate();
            }
            else
            {
                // A missing reference instance aborts before any transaction is opened, so the
                // model stays unchanged.
                throw new Exception(Resources.VelvaTro.FamilyInstanceRefCanNotBeRetrieved);
            }

            // The target's category id is compared with the reference element's category id;
            // refInstance is that same element, so both categories refer to the same object. Any
            // null instance or category falls through to the exception below.
            if (targetInstance != null && refInstance != null && targetInstance.Category != null && refInstance.Category != null && targetInstance.Category.Id.IntegerValue == reference.Category.Id.IntegerValue)
            {
                // The symbol swap runs in its own transaction and commits immediately, so each
                // call becomes a separate undo step in Revit.
                using (Transaction transaction = new Transaction(this.doc, "Changing FamilySymbol"))
                {
                    transaction.Start();
                    targetInstance.Symbol = refInstance.Symbol;
                    transaction.Commit();
                }
            }
            else
            {
                throw new Exception(Resources.VelvaTro.FamilySymbolCanNotBeEdited);
            }
        }

        /// <summary>
        /// Delete all currently selected elements
        /// </summary>
        public void ClearSelection()
        {
            // Clears the current UI selection without touching the model; an empty id list leaves
            // nothing selected.
            this.uiDoc.Selection.SetElementIds(new List<ElementId>());
        }

        /// <summary>
        /// Select the element passed
        /// </summary>
        /// <param name="element"></param>
        public void SelectElement(Element element)
        {
            // Replaces the entire current selection with this single element rather than adding
            // it.
            ElementId[] ids = new ElementId[1] { element.Id };
            this.uiDoc.Selection.SetElementIds(ids);
        }

        /// <summary>
        /// Let the user select a family instance by mouse and returns its parameters
        /// </summary>
        /// <param name="statusPrompt"></param>
        /// <returns></returns>
        public Element[] GetSelectedElement(string statusPrompt)
        {
            Element target = null;
            // Clearing first keeps an earlier selection from appearing as part of the pick.
            ClearSelection();

            // The FamilyInstance type is handed to SelectionFilter, and that filter is passed to
            // PickObject to restrict what the user can pick. PickObject throws
            // OperationCanceledException when the user cancels, and nothing here catches it.
            SelectionFilter filter = new SelectionFilter(typeof(FamilyInstance));
            Reference pick = this.uiDoc.Selection.PickObject(ObjectType.Element, filter, statusPrompt);
            target = this.GetElementbyReference(pick);

            // Elements whose family cannot be reached, either through the instance or through a
            // FamilySymbol type, are rejected. The message contains the element name and the
            // runtime class name of its type.
            if (!this.HasValidFamily(target))
            {
                ElementType elementType = this.GetElementTypeOf(target);
                throw new Exception(String.Format(Resources.VelvaTro.ErrorElementHasNoRetrievableFamily, target.Name, elementType.GetType().Name));
            }

            // Fixed layout of the result: index 0 is the picked element, 1 its Family, 2 its
            // FamilySymbol, 3 its ElementType. A slot whose lookup returns null stays null. For a
            // picked door instance all four are filled, and slots 2 and 3 hold the same type
            // element.
            Element[] parameters = new Element[4];

            if (target != null)
            {
                parameters[0] = target;
                // Each getter runs twice, once for the null test and once for the stored value,
                // and each run rescans its collector.
                if (this.GetFamilyOf(target) != null)
                {
                    parameters[1] = this.GetFamilyOf(target);
                }

                if (this.GetFamilySymbolOf(target) != null)
                {
                    parameters[2] = this.GetFamilySymbolOf(target);
                }

                if (this.GetElementTypeOf(target) != null)
                {
                    parameters[3] = this.GetElementTypeOf(target);
                }
            }

            return parameters;
        }

        /// <summary>
        /// Return true, if the element has a family or the elementType of the element has a family.
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        private bool HasValidFamily(Element element)
        {
            // The family is looked up through the FamilyInstance path first. If that fails, the
            // element's type is tried, but only when it is a FamilySymbol. A wall instance has a
            // WallType, which is not a FamilySymbol, so the result is false.
            if (this.GetFamilyOf(element) == null)
            {
                //Es wird zurückgegriffen auf den ElementType der verwendeteten Elementinstanz, um z.B. den Decken/Wandtyp und den dazugehörigen Familienname und Typ mit dem Typparameter zu überschreiben                   
                ElementType elementType = this.GetElementTypeOf(element);
                // The 'is' test already excludes null, so this branch is reached only for
                // FamilySymbol types.
                if (elementType != null && elementType is FamilySymbol)
                {
                    if ((elementType as FamilySymbol).Family != null)
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Let user select Revit Elements of the same category and family as the target element. Returns a list of selected elements
        /// </summary>
        /// <param name="target"></param>
        /// <param name="statusPrompt"></param>
        /// <returns></returns>
        public List<Element> GetSelectedElementsOfFamilyOf(Element target, string statusPrompt)
        {
            List<Element> references = new List<Element>();

            // Only elements whose family is reachable through the FamilyInstance path go on to the
            // multi-pick; for any other element the exception below is thrown.
            Family family = this.GetFamilyOf(target);

            if (family != null)
            {
                //Deselect all selected elements
                this.ClearSelection();

                //Let user decide which elements should be changed
                SelectionFilter filter = new SelectionFilter(family);

                // The filter is built from the target's family. PickObjects returns once the user
                // finishes the pick, and cancelling throws OperationCanceledException out of this
                // method.
                IList<Reference> picks = this.uiDoc.Selection.PickObjects(ObjectType.Element, filter, statusPrompt);
                foreach (Reference pick in picks)
                {
                    Element element = this.GetElementbyReference(pick);
                    // Unresolved picks and the target itself are dropped by comparing integer ids.
                    // With target 101, the picks 101, 205 and 317 give the list [205, 317].
                    if (element != null && element.Id.IntegerValue != target.Id.IntegerValue)
                    {
                        references.Add(element);
                    }
                }
            }
            else
            {
                ElementType elementType = this.GetElementTypeOf(target);
                // Uses the same message format as GetSelectedElement, built from the target name
                // and the runtime class name of its type.
                throw new Exception(String.Format(Resources.VelvaTro.ErrorElementHasNoRetrievableFamily, target.Name, elementType.GetType().Name));
            }
            //Ensure, that the elements to be edited still are selected in Revits interface
            this.uiDoc.Selection.SetElementIds(references.Select(e => e.Id).ToList());
            // The list can be empty, for example when the user picks only the target; the
            // selection set just above is then empty too.
            return references;
        }

        /// <summary>
        /// Override the related instance parameter of element with the parameters passed
        /// </summary>
        /// <param name="target"></param>
        /// <param name="parameters"></param>
        /// <param name="number"></param>
        public void OverrideParameters(Element target, List<Parameter> parameters, ref int number)
        {
            // The counter is reset on every call and only counts parameters whose value was
            // actually written, so after return the caller sees the number of successes only.
            number = 0;

            // A null target or a null list leaves the counter at 0 and changes nothing.
            if (target != null && parameters != null)
            {
                //Foreach parameter of parameters do
                foreach (Parameter parameter in parameters)
                {
                    // Null entries are skipped without a message and are not counted.
                    if (parameter != null)
                    {
                        // Checks run in a fixed order. A parameter that the family defines as a
                        // type parameter is refused first. Next, an existing matching instance
                        // parameter is written. Otherwise a new instance parameter is created in
                        // the family before writing. The first check opens and closes the family
                        // document for every parameter.
                        try
                        {
                            //Precheck if target has a typeparameter with the same name. If parameter is TypeParameter => pass
                            if (this.IsParameterATypeParameterOf(target, parameter))
                            {
                                MessageBox.Show(String.Format(Resources.VelvaTro.ErrorAddingParamBecauseOfTypeParameterWithSameName, parameter.Definition.Name, target.Id.IntegerValue), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            }
                            else if (this.IsInstanceParameterAvailableInElement(target, parameter))
                            {
                                // The target already has a parameter matching by id or by
                                // definition, so only the value is copied and no family change is
                                // needed.
                                if (this.OverrideParameter(target, parameter))
                                {
                                    number += 1;
                                }
                            }
                            else if (this.CreateNewInstanceParameter(target, parameter) != null)
                            {
                                // After creation the family has been reloaded into the project, so
                                // OverrideParameter looks up the new parameter on the target by id
                                // first and then by definition.
                                if (this.OverrideParameter(target, parameter))
                                {
                                    number += 1;
                                }
                            }
                            else
                            {
                                // Reached when CreateNewInstanceParameter returned null; a warning
                                // names the parameter and the target id.
                                MessageBox.Show(String.Format(Resources.VelvaTro.ErrorParameterCanNotBeAdded, parameter.Definition.Name, target.Id.IntegerValue), Resources.VelvaTro.Caution, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }
                        }
                        catch (Exception exception)
                        {
                            string errorMessage;
                            // TargetSite is the method that threw. A NullReferenceException raised
                            // inside OverrideParameter gets a fixed resource text, while any other
                            // exception shows its own message.
                            if (exception is NullReferenceException && exception.TargetSite.Name.Equals("OverrideParameter"))
                            {
                                errorMessage = string.Format(Resources.VelvaTro.ErrorOverridingParameterInTargetElement, parameter.Definition.Name, target.Id.IntegerValue, Resources.VelvaTro.ErrorOverridingParameterInTargetElementMessage);
                            }
                            else
                            {
                                errorMessage = string.Format(Resources.VelvaTro.ErrorOverridingParameterInTargetElement, parameter.Definition.Name, target.Id.IntegerValue, exception.Message);
                            }

                            // A failure stops only the current parameter; the loop continues with
                            // the rest, and the counter includes only successful writes.
                            MessageBox.Show(errorMessage, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Override the instance parameter of element with the parameter passed
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private bool OverrideParameter(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            // Read-only source parameters are skipped silently with false, and no message is
            // shown.
            if (parameter != null && !parameter.IsReadOnly)
            {
                string parameterName = parameter.Definition.Name;
                
                //Get corresponding parameter of target
                Parameter overriddenParam = this.RetrieveInstanceParameterByIDFrom(element, parameter);

                //Retry by name
                if (overriddenParam == null)
                {
                    // The definition comparison runs only when the id lookup finds nothing, so a
                    // parameter that matches by id always takes precedence.
                    overriddenParam = this.RetrieveInstanceParameterByDefinitionFrom(element, parameter);
                }
            
                if (overriddenParam != null)
                {
                    //Modify Parameter
                    using (Transaction transaction = new Transaction(this.doc, "Overriding Parameter"))
                    {
                        transaction.Start();
                        // The value is copied according to the target's StorageType, using the
                        // matching accessor on the source, so doubles are passed in Revit internal
                        // units without conversion. StorageType.None falls to the default branch,
                        // which uses the formatted display string.
                        switch (overriddenParam.StorageType)
                        {
                            case StorageType.ElementId:
                                // If Set throws, the exception leaves the using block before
                                // Commit. Disposing a started transaction rolls it back, and the
                                // exception reaches the catch in OverrideParameters.
                                overriddenParam.Set(parameter.AsElementId());
                                break;
                            case StorageType.Double:
                                overriddenParam.Set(parameter.AsDouble());
                                break;
                            case StorageType.Integer:
                                overriddenParam.Set(parameter.AsInteger());
                                break;
                            case StorageType.String:
                                overriddenParam.Set(parameter.AsString());
                                break;
                            default:
                                overriddenParam.SetValueString(parameter.AsValueString());
                                break;
                        }
                        transaction.Commit();
                    }
                    // True means the transaction committed after a Set call.
                    return true;
                }
                else
                {
                    // No matching parameter on the target: an error naming the parameter and the
                    // element is shown, and false is returned, so nothing is counted.
                    MessageBox.Show(String.Format(Resources.VelvaTro.ErrorRetrievingParameterFromElement, parameter.Definition.Name, element.Name), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                }
            }
            return false;
        }

        /// <summary>
        /// Return true, if the parameter is an instance parameter of the element.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private bool IsInstanceParameterAvailableInElement(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            // Uses the same id-then-definition lookup as OverrideParameter on the same element, so
            // a true result here means OverrideParameter will find its target parameter.
            if (this.RetrieveInstanceParameterByIDFrom(element, parameter) != null)
            {
                return true;
            }

            if (this.RetrieveInstanceParameterByDefinitionFrom(element, parameter) != null)
            {
                return true;
            }
            
            return false;
        }

        /// <summary>
        /// Returns a Parameter of the element which has the same ID as the parameter. Or null if no parameter with the ID exists.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private Parameter RetrieveInstanceParameterByIDFrom(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            try
            {
                // Compares integer parameter ids, where built-in parameters carry negative
                // built-in values. Any exception is turned into null, the same result as no match.
                return element.Parameters.Cast<Parameter>().Where(p => p.Id.IntegerValue == parameter.Id.IntegerValue).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Returns a Parameter of the element which has the same Definition as the parameter. Or null if no parameter with the Definition exists.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private Parameter RetrieveInstanceParameterByDefinitionFrom(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            try
            {
                // The first parameter that AreParametersEqualByDefinition accepts is returned. An
                // exception, for example from a parameter without a Definition, yields null.
                return element.Parameters.Cast<Parameter>().Where(p => this.AreParametersEqualByDefinition(p, parameter)).FirstOrDefault();
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Return true, if the target element has a parameter with the same definition, which is a TypParameter.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private bool IsParameterATypeParameterOf(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            Document famDoc;
            // RetrieveFamilyParameterOf opens the family through EditFamily and hands the document
            // back through famDoc. This method must close that document, which it does without
            // saving. The result is true only when a matching FamilyParameter exists and is not an
            // instance parameter.
            FamilyParameter familyParameter = this.RetrieveFamilyParameterOf(element, parameter, out famDoc);
            bool isTypeParameter = familyParameter != null && !familyParameter.IsInstance;

            // famDoc stays null when the element has no family reachable through the
            // FamilyInstance path; in that case the result is also false.
            if (famDoc != null)
            {
                famDoc.Close(false);
            }

            return isTypeParameter;
        }

        /// <summary>
        /// Create a new instance parameter in the target element
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private FamilyParameter CreateNewInstanceParameter(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            // The family comes from the FamilyInstance path, so elements without an instance
            // family go directly to the error branch at the end.
            Family fam = this.GetFamilyOf(element);
            FamilyParameter newParam = null;
            Document famDoc = null;

            // The condition opens the family through EditFamily and checks that the result is a
            // family document; the try block then obtains the family document again for editing.
            if (fam != null && this.doc.EditFamily(fam).IsFamilyDocument)
            {
                try
                {
                    //Editable Family
                    famDoc = this.doc.EditFamily(fam);
                    FamilyManager familyManager = famDoc.FamilyManager;

                    // A shared parameter cannot be added by name alone. It needs the
                    // ExternalDefinition from the shared parameter file currently set in the
                    // application, found by matching GUIDs.
                    if (parameter.IsShared)
                    {
                        ExternalDefinition definition = null;
                        DefinitionFile sharedParamFile = this.app.OpenSharedParameterFile();

                        if (sharedParamFile != null)
                        {
                            // Every group and every definition is scanned without breaking early,
                            // so if several definitions share the GUID, the last one found is
                            // used.
                            foreach (DefinitionGroup defGroup in sharedParamFile.Groups)
                            {
                                foreach (Definition definitionInFile in defGroup.Definitions)
                                {

                                    if (definitionInFile is ExternalDefinition)
                                    {
                                        Guid id = (definitionInFile as ExternalDefinition).GUID;
                                        if (id.Equals(parameter.GUID))
                                        {
                                            definition = definitionInFile as ExternalDefinition;
                                        }
                                    }
                                }
                            }

                            if (definition != null)
                            {
                                using (Transaction transaction = new Transaction(famDoc, "Creating a new instance shared-parameter"))
                                {
                                    transaction.Start();
                                    // The final true makes it an instance parameter, and the group
                                    // is copied from the source definition. The transaction
                                    // belongs to the family document, not the project.
                                    newParam = familyManager.AddParameter(definition, parameter.Definition.ParameterGroup, true);
                                    transaction.Commit();
                                }
                            }
                            else
                            {
                                MessageBox.Show(String.Format(Resources.VelvaTro.ErrorRetrievingExternalDefinition, parameter.Definition.Name, fam.Name), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                // This return exits the try block, so the finally block below
                                // closes the still-open family document.
                                return null;
                            }

                        }
                        else
                        {
                            MessageBox.Show(String.Format(Resources.VelvaTro.ErrorRetrievingSharedParameterFile, parameter.Definition.Name, fam.Name), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return null;
                        }
                    }
                    else
                    {
                        using (Transaction transaction = new Transaction(famDoc, "Creating a new instance parameter"))
                        {
                            transaction.Start();
                            // Non-shared parameters are added by name, group and ParameterType of
                            // the source definition. An exception from AddParameter, for example
                            // for a name the family already uses, is caught by the outer catch and
                            // reported.
                            newParam = familyManager.AddParameter(parameter.Definition.Name, parameter.Definition.ParameterGroup, parameter.Definition.ParameterType, true);
                            transaction.Commit();
                        }
                    }


                    //wieder in das Modell laden => überschreiben. um neuen Parameter aus der Familie holen zu können
                    try
                    {
                        // Loading the edited family back into the project makes the new parameter
                        // appear on the target instance. Setting famDoc to null afterwards keeps
                        // the finally block from closing the document a second time.
                        famDoc.LoadFamily(this.doc, new FamilyLoadOptions());
                        famDoc.Close(false);
                        famDoc.Dispose();
                        famDoc = null;
                    }
                    catch (Exception exception)
                    {
                        MessageBox.Show(string.Format(Resources.VelvaTro.ErrorTargetFamilyCanNotBeLoaded, parameter.Definition.Name, fam.Name, exception.Message), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return null;
                    }
                }
                catch (Exception exception)
                {
                    // Any other failure, including those from EditFamily or the transactions, is
                    // shown with its exception message and returns null.
                    MessageBox.Show(string.Format(Resources.VelvaTro.ErrorControlParameterStateInFamily, parameter.Definition.Name, fam.Name, exception.Message), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return null;
                }
                finally
                {
                    // Closes the family document without saving on every exit path that left it
                    // open, including the early returns in the shared-parameter branch.
                    if (famDoc != null)
                    {
                        famDoc.Close(false);
                        famDoc.Dispose();
                    }
                }
                // The returned FamilyParameter belongs to the family document, which is closed by
                // this point; OverrideParameters only tests it for null.
                return newParam;
            }
            else
            {
                // No family was found, or the edited document is not a family document; the error
                // is shown and null is returned.
                MessageBox.Show(Resources.VelvaTro.ErrorRetrievingFamilyOfTargetElement, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return null;
            }
        }

        /// <summary>
        /// Returns the first parameter of the element's family that matches the source by integer
        /// id or by definition. The family document opened for this is handed to the caller through
        /// famDoc and must be closed by the caller. Without a family, both the result and famDoc
        /// are null.
        /// </summary>
        private FamilyParameter RetrieveFamilyParameterOf(Element element, Parameter parameter, out Document famDoc)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            Family fam = this.GetFamilyOf(element);
            FamilyParameter targetParameter = null;
            famDoc = null;

            if (parameter != null && fam != null)
            {
                //get FamilyParameter of target
                famDoc = this.doc.EditFamily(fam);
                foreach (FamilyParameter famParam in famDoc.FamilyManager.Parameters)
                {
                    // Id equality is tested first; the definition comparison runs only when the
                    // ids differ.
                    if (famParam.Id.IntegerValue == parameter.Id.IntegerValue || this.AreParametersEqualByDefinition(famParam, parameter))
                    {
                        targetParameter = famParam;
                        break;
                    }
                }
            }

            return targetParameter;
        }

        /// <summary>
        /// Returns a Parameter of the ElementType of the element which has the same Definition as the parameter. Or null if no parameter with the Definition exists.
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private Parameter RetrieveTypeParameterByDefinitionFrom(Element element, Parameter parameter)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            if (parameter == null)
            {
                throw new ArgumentNullException(nameof(parameter));
            }

            // Type parameters live on the type element, so the search runs over the parameters of
            // the element's type rather than the instance. The first definition match wins, and
            // null means the element has no type or no match.
            Element targetType = this.GetElementbyElementId(element.GetTypeId());

            Parameter targetParameter = null;

            if (targetType != null && parameter != null)
            {
                foreach (Parameter elementTypeParameter in targetType.Parameters)
                {
                    if (this.AreParametersEqualByDefinition(elementTypeParameter, parameter))
                    {
                        targetParameter = elementTypeParameter;
                        break;
                    }
                }
            }
            return targetParameter;
        }

        /// <summary>
        /// Return true, if the definitions of the parameters are the same.
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        private bool AreParametersEqualByDefinition(Parameter p1, Parameter p2)
        {
            // Two parameters are equal when name, group, parameter type and unit type (compared as
            // strings) and the read-only flag all match. Then, if both are shared, their GUID
            // strings must match; if neither is shared, they are equal; if exactly one is shared,
            // they are not. Name comparison is ordinal and case-sensitive.
            if (p1.Definition.Name.Equals(p2.Definition.Name))
            {
                if (p1.Definition.ParameterGroup.ToString().Equals(p2.Definition.ParameterGroup.ToString()))
                {
                    if (p1.Definition.ParameterType.ToString().Equals(p2.Definition.ParameterType.ToString()))
                    {
                        if (p1.Definition.UnitType.ToString().Equals(p2.Definition.UnitType.ToString()))
                        {
                            if (p1.IsReadOnly.Equals(p2.IsReadOnly))
                            {
                                if (!(p1.IsShared && p2.IsShared))
                                {
                                    // This line is reached when at most one is shared. Example: p1
                                    // shared and p2 not gives !(true && false) = true, then
                                    // true.Equals(false) = false, so they are not equal.
                                    return p1.IsShared.Equals(p2.IsShared);
                                }
                                else
                                {
                                    return p1.GUID.ToString().Equals(p2.GUID.ToString());
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Return true, if the definitions of the family parameter and the parameter are the same.
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        private bool AreParametersEqualByDefinition(FamilyParameter p1, Parameter p2)
        {
            // Same rules as the Parameter overload, applied to a family parameter against a
            // project parameter. RetrieveFamilyParameterOf uses it to match the source against the
            // family's definitions.
            if (p1.Definition.Name.Equals(p2.Definition.Name))
            {
                if (p1.Definition.ParameterGroup.ToString().Equals(p2.Definition.ParameterGroup.ToString()))
                {
                    if (p1.Definition.ParameterType.ToString().Equals(p2.Definition.ParameterType.ToString()))
                    {
                        if (p1.Definition.UnitType.ToString().Equals(p2.Definition.UnitType.ToString()))
                        {
                            if (p1.IsReadOnly.Equals(p2.IsReadOnly))
                            {
                                if (!(p1.IsShared && p2.IsShared))
                                {
                                    return p1.IsShared.Equals(p2.IsShared);
                                }
                                else
                                {
                                    return p1.GUID.ToString().Equals(p2.GUID.ToString());
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Create a new Type Parameter in the target element
        /// </summary>
        /// <param name="element"></param>
        /// <param name="parameter"></param>
        /// <returns></returns>
        private FamilyParameter CreateNewTypeParameter(Element element, Parameter parameter)
        {
            // Mirrors CreateNewInstanceParameter, but adds the parameter as a type parameter and
            // shows literal message texts instead of resource strings. The family document is
            // closed only on the path through LoadFamily.
            Family fam = this.GetFamilyOf(element);
            FamilyParameter newParam = null;

            if (fam != null && this.doc.EditFamily(fam).IsFamilyDocument)
            {
                try
                {
                    //Editable Family
                    Document famDoc = this.doc.EditFamily(fam);
                    FamilyManager familyManager = famDoc.FamilyManager;

                    // Shared parameters need their ExternalDefinition from the current shared
                    // parameter file, matched by GUID; here too, the last match found is used.
                    if (parameter.IsShared)
                    {
                        ExternalDefinition definition = null;
                        DefinitionFile sharedParamFile = this.app.OpenSharedParameterFile();

                        if (sharedParamFile != null)
                        {
                            foreach (DefinitionGroup defGroup in sharedParamFile.Groups)
                            {
                                foreach (Definition definitionInFile in defGroup.Definitions)
                                {

                                    if (definitionInFile is ExternalDefinition)
                                    {
                                        Guid id = (definitionInFile as ExternalDefinition).GUID;
                                        if (id.Equals(parameter.GUID))
                                        {
                                            definition = definitionInFile as ExternalDefinition;
                                        }
                                    }
                                }
                            }

                            if (definition != null)
                            {
                                using (Transaction transaction = new Transaction(famDoc, "Creating a new type shared-parameter"))
                                {
                                    transaction.Start();
                                    // The final false creates a type parameter instead of an
                                    // instance parameter.
                                    newParam = familyManager.AddParameter(definition, parameter.Definition.ParameterGroup, false);
                                    transaction.Commit();
                                }
                            }
                            else
                            {
                                MessageBox.Show("Der gemeinsam genutzte Parameter \"" + parameter.Definition.Name + "\" kann nicht als Typparameter zur Familie \"" + fam.Name + "\" hinzugefügt werden. Weil die aktuell verwendete gemeinsam genutzte Parameterdatei keine Definition für diesen Parameter enthält und seine externe Definition nicht zurückgeholt werden kann.", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                return null;
                            }

                        }
                        else
                        {
                            MessageBox.Show("Der gemeinsam genutzte Parameter \"" + parameter.Definition.Name + "\" kann nicht als Typparameter zur Familie \"" + fam.Name + "\" hinzugefügt werden. Weil die aktuell verwendete gemeinsam genutzte Parameterdatei nicht zurückgeholt werden kann.\nBitte kontrollieren Sie die gemeinsam genutzte Parameterdatei.", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            return null;
                        }
                    }
                    else
                    {
                        using (Transaction transaction = new Transaction(famDoc, "Creating a new type parameter"))
                        {
                            transaction.Start();
                            // The non-shared type parameter is added by the source's name, group
                            // and ParameterType inside a transaction on the family document.
                            newParam = familyManager.AddParameter(parameter.Definition.Name, parameter.Definition.ParameterGroup, parameter.Definition.ParameterType, false);
                            transaction.Commit();
                        }
                    }


                    //wieder in das Modell laden => überschreiben. um neuen Parameter aus der Familie holen zu können                    
                    try
                    {
                        // The family is reloaded into the project so the new type parameter
                        // becomes available on the target's type, and the family document is then
                        // closed without saving.
                        famDoc.LoadFamily(this.doc, new FamilyLoadOptions());
                        famDoc.Close(false);
                        famDoc.Dispose();
                    }
                    catch (Exception exception)
                    {
                        MessageBox.Show("Der Parameter \"" + parameter.Definition.Name + "\" kann nicht als Typparameter zur Familie \"" + fam.Name + "\" hinzugefügt werden.\nWeil die Familie des Zielelements nicht wieder in das Projekt geladen werden kann.\n\n" + exception.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return null;
                    }
                }
                catch (Exception exception)
                {
                    MessageBox.Show("Der Parameter \"" + parameter.Definition.Name + "\" kann nicht als Typparameter zur Familie \"" + fam.Name + "\" hinzugefügt werden.\n(Bitte überprüfen Sie den Parameterzustand in der Zielfamilie.)\n\n" + exception.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return null;
                }
                return newParam;
            }
            else
            {
                MessageBox.Show("Die Familie des Zielelements konnte nicht zurückgeholt werden.", "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return null;
            }
        }

        /// <summary>
        /// Returns true, if the definitions of the parameters are the same.
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <returns></returns>
        private bool AreParametersEqualByDefinition(FamilyParameter p1, FamilyParameter p2)
        {
            // A stricter comparison of two family parameters. Beyond the common checks it also
            // requires matching storage type, formula capability, display unit type,
            // formula-driven state, instance flag, reporting flag and user modifiability. The same
            // sharing and GUID rule then decides the result.
            if (p1.Definition.Name.Equals(p2.Definition.Name))
            {
                if (p1.Definition.ParameterGroup.ToString().Equals(p2.Definition.ParameterGroup.ToString()))
                {
                    if (p1.Definition.ParameterType.ToString().Equals(p2.Definition.ParameterType.ToString()))
                    {
                        if (p1.Definition.UnitType.ToString().Equals(p2.Definition.UnitType.ToString()))
                        {
                            if (p1.StorageType.ToString().Equals(p2.StorageType.ToString()))
                            {
                                if (p1.CanAssignFormula.Equals(p2.CanAssignFormula))
                                {
                                    if (p1.DisplayUnitType.ToString().Equals(p2.DisplayUnitType.ToString()))
                                    {
                                        if (p1.IsDeterminedByFormula.Equals(p2.IsDeterminedByFormula))
                                        {
                                            if (p1.IsInstance.Equals(p2.IsInstance))
                                            {
                                                if (p1.IsReporting.Equals(p2.IsReporting))
                                                {
                                                    if (p1.UserModifiable.Equals(p2.UserModifiable))
                                                    {
                                                        if (p1.IsReadOnly.Equals(p2.IsReadOnly))
                                                        {
                                                            // Both shared: the GUID strings decide. Exactly one
                                                            // shared: false. Neither shared: true.
                                                            if (!(p1.IsShared && p2.IsShared))
                                                            {
                                                                return p1.IsShared.Equals(p2.IsShared);
                                                            }
                                                            else
                                                            {
                                                                return p1.GUID.ToString().Equals(p2.GUID.ToString());
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the name of the element Family or empty string
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        private string GetFamilyName(Element element)
        {
            // An element without a type gives an empty string. Otherwise the name comes from the
            // type's FamilyName, which also covers system types such as wall types.
            if (this.GetElementTypeOf(element) == null)
            {
                return string.Empty;
            }

            return this.GetElementTypeOf(element).FamilyName;
        }

        /// <summary>
        /// Return the location point of the element or null
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        private XYZ GetLocationPointOf(Element element)
        {
            // Point-based elements return their insertion point; any other located element is
            // treated as curve-based, and its start point is returned. A wall drawn from (0,0,0)
            // to (10,0,0) yields (0,0,0). An element with no location returns null.
            XYZ point = null;
            Location location = element.Location;
            if (location != null)
            {
                if (location is LocationPoint)
                {
                    point = (location as LocationPoint).Point;
                }
                else
                {
                    point = (location as LocationCurve).Curve.GetEndPoint(0);
                }
            }
            return point;
        }

    }
}
