/*
 * Runs in Revit's API context to carry out the pick that the element-planer form asks for. It
 * branches on the form's PickedObjectType, and then on the reference, dependent or target object
 * type, to choose a RevitOperations pick call. Results go back into the form as the reference
 * element, added dependents or targets, or replaced DependentElements and TargetElements lists.
 * When a pick yields nothing, is cancelled, fails or meets an invalid setting, the form is shown
 * again. Automatic target mode does not prompt; it gathers family instances from the active or
 * selected linked documents and narrows them with the private filters, which read the form's
 * selections.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Referenced_Element_Planer.Forms;
using System;
using System.Collections.Generic;
using System.Linq;
using Element = Autodesk.Revit.DB.Element;
using MessageBox = System.Windows.Forms.MessageBox;
using MessageBoxButtons = System.Windows.Forms.MessageBoxButtons;
using MessageBoxIcon = System.Windows.Forms.MessageBoxIcon;

namespace Referenced_Element_Planer.ExternalEventHandlers
{
    internal class SelectElementsHandler : IExternalEventHandler
    {
        /// <summary>
        /// Can be set from outside but only read here. The constructor rejects null, but the setter
        /// can still clear the form, which is why Execute checks it again.
        /// </summary>
        public ElementPlanerForm Form { private get; set; }

        public SelectElementsHandler(ElementPlanerForm form)
        {
            Form = form ?? throw new ArgumentNullException("form");
        }

        /// <summary>
        /// Each branch either stores a result in the form or ends by reopening it. The returns in
        /// the inner default cases skip the result handling after each inner switch.
        /// </summary>
        public void Execute(UIApplication app)
        {
            if (Form != null)
            {
                // One RevitOperations instance per run, bound to this UIApplication. Every
                // interactive pick below goes through it.
                RevitOperations aux = new RevitOperations(app);

                try
                {
                    switch (Form.PickedObjectType)
                    {
                        // Picking the reference uses the overloads that take only a prompt, since
                        // there is no existing reference to pass.
                        case PickObjectType.Reference:
                            FamilyInstance reference;
                            switch (Form.ReferenceObjectType)
                            {
                                case ObjectType.Element:
                                    reference = aux.PickFamilyInstance(Resources.VelvaTro.PleaseSelectReferenceElement);
                                    break;
                                case ObjectType.LinkedElement:
                                    reference = aux.PickFamilyInstanceFromRevitLink(Resources.VelvaTro.PleaseSelectReferenceElement);
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidReferenceObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // A null pick counts as nothing selected: a warning is shown and the
                            // form reopens. A successful pick replaces the form's reference
                            // element.
                            if (reference != null)
                                Form.ReferenceElement = reference;
                            else ShowWarningMessage();
                            break;
                        case PickObjectType.OneDependent:
                            FamilyInstance dependent;
                            switch (Form.DependentObjectType)
                            {
                                case ObjectType.Element:
                                    // When a reference element exists, it is passed to the pick
                                    // overload; otherwise the prompt-only overload is used. The
                                    // same choice repeats in the linked, many-dependents and
                                    // target cases.
                                    if (Form.ReferenceElement != null)
                                        dependent = aux.PickFamilyInstance(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectDependentElement);
                                    else
                                        dependent = aux.PickFamilyInstance(Resources.VelvaTro.PleaseSelectDependentElement);
                                    break;
                                case ObjectType.LinkedElement:
                                    if (Form.ReferenceElement != null)
                                        dependent = aux.PickFamilyInstanceFromRevitLink(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectDependentElement);
                                    else
                                        dependent = aux.PickFamilyInstanceFromRevitLink(Resources.VelvaTro.PleaseSelectDependentElement);
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidDependentObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // A single pick is appended through AddDependentElement. The
                            // many-dependents case below assigns its whole list to
                            // DependentElements instead.
                            if (dependent != null)
                                Form.AddDependentElement(dependent, true);
                            else ShowWarningMessage();
                            break;
                        case PickObjectType.ManyDependents:
                            List<FamilyInstance> dependents;
                            switch (Form.DependentObjectType)
                            {
                                case ObjectType.Element:
                                    if (Form.ReferenceElement != null)
                                        dependents = aux.PickFamilyInstances(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectDependentElements);
                                    else dependents = aux.PickFamilyInstances(Resources.VelvaTro.PleaseSelectDependentElements);
                                    break;
                                case ObjectType.LinkedElement:
                                    if (Form.ReferenceElement != null)
                                        dependents = aux.PickFamilyInstancesFromRevitLinks(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectDependentElements);
                                    else dependents = aux.PickFamilyInstancesFromRevitLinks(Resources.VelvaTro.PleaseSelectDependentElements);
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidDependentObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // A null or empty list counts as no selection. The active view is
                            // refreshed on both paths, before any warning.
                            if (dependents != null && dependents.Count > 0)
                            {
                                Form.DependentElements = dependents;
                                app.ActiveUIDocument.RefreshActiveView();
                            }
                            else
                            {
                                app.ActiveUIDocument.RefreshActiveView();
                                ShowWarningMessage();
                            }
                            break;
                        case PickObjectType.OneTarget:
                            FamilyInstance target;
                            switch (Form.TargetObjectType)
                            {
                                case ObjectType.Element:
                                    // When CanPickDifferentTypes is false, targets must share the
                                    // reference's family. The Having overloads receive
                                    // Form.ReferenceElement.Symbol.Family, so a reference element
                                    // is then required. Without one, the run ends with an error
                                    // and the form reopens.
                                    if (Form.CanPickDifferentTypes)
                                    {
                                        if (Form.ReferenceElement != null)
                                            target = aux.PickFamilyInstance(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else target = aux.PickFamilyInstance(Resources.VelvaTro.PleaseSelectTargetElements);
                                    }
                                    else
                                    {
                                        if (Form.ReferenceElement != null)
                                            target = aux.PickFamilyInstanceHaving(Form.ReferenceElement.Symbol.Family, Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else
                                        {
                                            MessageBox.Show(Resources.VelvaTro.ErrorSelectingReferencesOfCopies, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            Form.Show();
                                            return;
                                        }
                                    }
                                    break;
                                case ObjectType.LinkedElement:
                                    if (Form.CanPickDifferentTypes)
                                    {
                                        if (Form.ReferenceElement != null)
                                            target = aux.PickFamilyInstanceFromRevitLink(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else target = aux.PickFamilyInstanceFromRevitLink(Resources.VelvaTro.PleaseSelectTargetElements);
                                    }
                                    else
                                    {
                                        if (Form.ReferenceElement != null)
                                            target = aux.PickFamilyInstanceFromRevitLinkHaving(Form.ReferenceElement.Symbol.Family, Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else
                                        {
                                            MessageBox.Show(Resources.VelvaTro.ErrorSelectingReferenceOfCopies, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            Form.Show();
                                            return;
                                        }
                                    }
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidTargetObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // A single target is appended through AddTargetElement. A null pick
                            // takes the shared warning path.
                            if (target != null)
                                Form.AddTargetElement(target, true);
                            else ShowWarningMessage();
                            break;
                        // Mirrors the single-target case, but the result is a list that replaces
                        // TargetElements as a whole.
                        case PickObjectType.ManyTargets:
                            List<FamilyInstance> targets;
                            switch (Form.TargetObjectType)
                            {
                                case ObjectType.Element:
                                    if (Form.CanPickDifferentTypes)
                                    {
                                        if (Form.ReferenceElement != null)
                                            targets = aux.PickFamilyInstances(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else targets = aux.PickFamilyInstances(Resources.VelvaTro.PleaseSelectTargetElements);
                                    }
                                    else
                                    {
                                        if (Form.ReferenceElement != null)
                                            targets = aux.PickFamilyInstancesHaving(Form.ReferenceElement.Symbol.Family, Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else
                                        {
                                            MessageBox.Show(Resources.VelvaTro.ErrorSelectingReferencesOfCopies, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            Form.Show();
                                            return;
                                        }
                                    }
                                    break;
                                case ObjectType.LinkedElement:
                                    if (Form.CanPickDifferentTypes)
                                    {
                                        if (Form.ReferenceElement != null)
                                            targets = aux.PickFamilyInstancesFromRevitLinks(Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else targets = aux.PickFamilyInstancesFromRevitLinks(Resources.VelvaTro.PleaseSelectTargetElements);
                                    }
                                    else
                                    {
                                        if (Form.ReferenceElement != null)
                                            targets = aux.PickFamilyInstancesFromRevitLinksHaving(Form.ReferenceElement.Symbol.Family, Form.ReferenceElement, Resources.VelvaTro.PleaseSelectTargetElements);
                                        else
                                        {
                                            MessageBox.Show(Resources.VelvaTro.ErrorSelectingReferencesOfCopies, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            Form.Show();
                                            return;
                                        }
                                    }
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidTargetObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // As with dependents, a non-empty list replaces TargetElements. A null
                            // or empty one is refreshed and then reported as no selection.
                            if (targets != null && targets.Count > 0)
                            {
                                Form.TargetElements = targets;
                                app.ActiveUIDocument.RefreshActiveView();
                            }
                            else
                            {
                                app.ActiveUIDocument.RefreshActiveView();
                                ShowWarningMessage();
                            }
                            break;
                        // Automatic mode asks the user for nothing. It collects candidate
                        // instances from the model and filters them with the form's selections.
                        case PickObjectType.TargetsAutomatically:
                            List<FamilyInstance> instances;
                            switch (Form.TargetObjectType)
                            {
                                case ObjectType.Element:
                                    instances = new List<FamilyInstance>();
                                    // OfClass(typeof(FamilyInstance)) already narrows the
                                    // collector, so the null and type test only guards the cast.
                                    foreach (Element anElement in new FilteredElementCollector(app.ActiveUIDocument.Document).OfClass(typeof(FamilyInstance)).ToElements())
                                        if (anElement != null && anElement is FamilyInstance)
                                            instances.Add(anElement as FamilyInstance);
                                    if (Form.ReferenceElement != null)
                                    {
                                        // The reference is excluded from its own targets only when
                                        // its document has the same title as the active document;
                                        // it is then matched by id. Removing inside the foreach is
                                        // followed at once by break, so the enumerator never
                                        // advances over the changed list.
                                        if (Form.ReferenceElement.Document.Title.Equals(app.ActiveUIDocument.Document.Title))
                                            foreach (FamilyInstance instance in instances)
                                                if (instance.Id.Equals(Form.ReferenceElement.Id))
                                                {
                                                    instances.Remove(instance);
                                                    break;
                                                }
                                    }
                                    break;
                                case ObjectType.LinkedElement:
                                    // Instances are gathered from every selected linked document.
                                    // If that list is null, the run throws, and the outer catch
                                    // reports it as an automatic-pick error.
                                    if (Form.SelectedLinkedDocuments != null)
                                    {
                                        instances = new List<FamilyInstance>();
                                        foreach (Document doc in Form.SelectedLinkedDocuments)
                                            foreach (Element anElement in new FilteredElementCollector(doc).OfClass(typeof(FamilyInstance)).ToElements())
                                                if (anElement != null && anElement is FamilyInstance)
                                                    instances.Add(anElement as FamilyInstance);
                                        try
                                        {
                                            // The reference is removed only if it comes from a
                                            // linked document that is among the selected ones. It
                                            // is matched by document title first and then by id,
                                            // because ids are unique only within one document. Any
                                            // exception here only warns that the reference could
                                            // not be left out, and the gathered list is kept as it
                                            // is.
                                            if (Form.ReferenceElement != null && Form.ReferenceElement.Document.IsLinked && Form.SelectedLinkedDocuments.Any(d => d.Title.Equals(Form.ReferenceElement.Document.Title)))
                                                foreach (FamilyInstance instance in instances)
                                                    if (instance.Document.Title.Equals(Form.ReferenceElement.Document.Title) && instance.Id.Equals(Form.ReferenceElement.Id))
                                                    {
                                                        instances.Remove(instance);
                                                        break;
                                                    }
                                        }
                                        catch (Exception)
                                        {
                                            MessageBox.Show(Resources.VelvaTro.ReferenceElementCanNotBeOmited, Resources.VelvaTro.Warning, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                        }
                                    }
                                    else throw new Exception(Resources.VelvaTro.LinkedDocsCanNotBeRetrieved);
                                    break;
                                default:
                                    MessageBox.Show(Resources.VelvaTro.ErrorInvalidTargetObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    Form.Show();
                                    return;
                            }
                            // Level filtering runs first and can combine with exactly one of the
                            // type, family or category filters.
                            List<FamilyInstance> aList = instances;
                            if (Form.SelectedLevels != null)
                                aList = FilterElementsByLevel(aList);
                            // When different types are not allowed, FilterElementsByType always
                            // runs and keeps only the reference's family. Otherwise the first
                            // non-null selection among SelectedTypes, SelectedFamilies and
                            // SelectedCategories decides. For example, with types null and both
                            // families and categories set, only the family filter applies.
                            if (!Form.CanPickDifferentTypes || Form.SelectedTypes != null)
                                aList = FilterElementsByType(aList);
                            else if (Form.SelectedFamilies != null)
                                aList = FilterElementsByFamily(aList);
                            else if (Form.SelectedCategories != null)
                                aList = FilterElementsByCategory(aList);

                            // A null or empty result takes the warning branch. Otherwise the list
                            // becomes the form's TargetElements.
                            if (aList != null && aList.Count > 0)
                            {
                                Form.TargetElements = aList;
                                app.ActiveUIDocument.RefreshActiveView();
                                try
                                {
                                    // The matches are also selected in Revit. If that call throws,
                                    // the exception is ignored, and TargetElements stays set.
                                    app.ActiveUIDocument.Selection.SetElementIds(aList.Select(fs => fs.Id).ToList());
                                }
                                catch (Exception)
                                {
                                }
                            }
                            else
                            {
                                // With no matches, the Revit selection is cleared before the
                                // refresh and the warning.
                                app.ActiveUIDocument.Selection.SetElementIds(new List<ElementId>());
                                app.ActiveUIDocument.RefreshActiveView();
                                ShowWarningMessage();
                            }
                            break;
                        // This default breaks instead of returning. Nothing follows the outer
                        // switch, so the form is still reopened and the run ends.
                        default:
                            MessageBox.Show(Resources.VelvaTro.ErrorInvalidPickObjectType, Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            Form.Show();
                            break;
                    }
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    Form.Show();
                }
                catch (Exception e)
                {
                    // The error text depends on the pick mode: a plural message for the two "many"
                    // modes, an automatic-pick message for TargetsAutomatically, and the
                    // single-element message otherwise.
                    switch (Form.PickedObjectType)
                    {
                        case PickObjectType.ManyDependents:
                        case PickObjectType.ManyTargets:
                            MessageBox.Show(string.Format(Resources.VelvaTro.ErrorPickingElements, e.Message), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                        case PickObjectType.TargetsAutomatically:
                            MessageBox.Show(string.Format(Resources.VelvaTro.ErrorPickingElementsAutomatically, e.Message), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                        default:
                            MessageBox.Show(string.Format(Resources.VelvaTro.ErrorPickingElement, e.Message), Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            break;
                    }
                    // The view is refreshed before the form is shown again after any other
                    // failure, including the throws from the filters and from the linked-document
                    // check.
                    app.ActiveUIDocument.RefreshActiveView();
                    Form.Show();
                }
            }
            else
            {
                // Reached only when Form was set to null after construction. No pick is attempted,
                // and there is no form to reopen.
                MessageBox.Show(Resources.VelvaTro.ErrorInputDataPickElementFromGUI,
                    Resources.VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Shared no-result path used by every pick mode: it warns that nothing was selected and
        /// shows the form again.
        /// </summary>
        private void ShowWarningMessage()
        {
            MessageBox.Show(Resources.VelvaTro.ThereIsNoElementSelected, Resources.VelvaTro.Warning, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            Form.Show();
        }

        /// <summary>
        /// Works in two modes. When different types are allowed, it keeps instances whose symbol
        /// name equals any selected type's name, and returns null if no types are selected.
        /// Otherwise it keeps instances whose family name equals the reference element's family
        /// name, and throws if there is no reference; the outer catch reports that throw. Matching
        /// is by name only. For example, two selected types both named 600x600 from different
        /// families each match any instance whose type is named 600x600.
        /// </summary>
        private List<Autodesk.Revit.DB.FamilyInstance> FilterElementsByType(List<Autodesk.Revit.DB.FamilyInstance> familyInstances)
        {
            List<Autodesk.Revit.DB.FamilyInstance> list = new List<Autodesk.Revit.DB.FamilyInstance>();

            if (Form.CanPickDifferentTypes)
            {
                if (Form.SelectedTypes != null)
                {
                    foreach (Autodesk.Revit.DB.FamilyInstance instance in familyInstances)
                        if (instance.Symbol != null)
                            foreach (Autodesk.Revit.DB.FamilySymbol type in Form.SelectedTypes)
                                if (instance.Symbol.Name.Equals(type.Name))
                                {
                                    list.Add(instance);
                                    break;
                                }
                }
                else return null;
            }
            else
            {
                // Instances without a symbol or family are skipped. For example, with a reference
                // in family "Door", only instances whose family name is exactly "Door" remain.
                if (Form.ReferenceElement != null)
                {
                    foreach (Autodesk.Revit.DB.FamilyInstance instance in familyInstances)
                        if (instance.Symbol != null && instance.Symbol.Family != null)
                            if (instance.Symbol.Family.Name.Equals(Form.ReferenceElement.Symbol.Family.Name))
                                list.Add(instance);
                }
                else throw new Exception(Resources.VelvaTro.ErrorRetrievingReferenceOfTemplates);
            }

            return list;
        }

        /// <summary>
        /// Keeps instances whose family name equals any selected family's name, each at most once.
        /// Instances lacking a symbol or family are skipped. Returns null when no families are
        /// selected.
        /// </summary>
        private List<Autodesk.Revit.DB.FamilyInstance> FilterElementsByFamily(List<Autodesk.Revit.DB.FamilyInstance> familyInstances)
        {
            List<Autodesk.Revit.DB.FamilyInstance> list = new List<Autodesk.Revit.DB.FamilyInstance>();

            if (Form.SelectedFamilies != null)
            {
                foreach (Autodesk.Revit.DB.FamilyInstance instance in familyInstances)
                    if (instance.Symbol != null && instance.Symbol.Family != null)
                        foreach (Autodesk.Revit.DB.Family fam in Form.SelectedFamilies)
                            if (instance.Symbol.Family.Name.Equals(fam.Name))
                            {
                                list.Add(instance);
                                break;
                            }
            }
            else return null;

            return list;
        }

        /// <summary>
        /// Keeps instances whose category name equals any selected category's name, each at most
        /// once. Instances with a null Category are skipped. Returns null when no categories are
        /// selected.
        /// </summary>
        private List<Autodesk.Revit.DB.FamilyInstance> FilterElementsByCategory(List<Autodesk.Revit.DB.FamilyInstance> familyInstances)
        {
            List<Autodesk.Revit.DB.FamilyInstance> list = new List<Autodesk.Revit.DB.FamilyInstance>();

            if (Form.SelectedCategories != null)
            {
                foreach (Autodesk.Revit.DB.FamilyInstance instance in familyInstances)
                    if (instance.Category != null)
                        foreach (Autodesk.Revit.DB.Category cat in Form.SelectedCategories)
                            if (instance.Category.Name.Equals(cat.Name))
                            {
                                list.Add(instance);
                                break;
                            }
            }
            else return null;

            return list;
        }

        /// <summary>
        /// Keeps instances placed on any selected level, each at most once. Instances whose
        /// GetLevel() returns null are dropped. Returns null when no levels are selected.
        /// </summary>
        private List<Autodesk.Revit.DB.FamilyInstance> FilterElementsByLevel(List<Autodesk.Revit.DB.FamilyInstance> familyInstances)
        {
            List<Autodesk.Revit.DB.FamilyInstance> list = new List<Autodesk.Revit.DB.FamilyInstance>();

            if (Form.SelectedLevels != null)
            {
                foreach (Autodesk.Revit.DB.FamilyInstance instance in familyInstances)
                    if (instance.GetLevel() != null)
                        foreach (Autodesk.Revit.DB.Level lev in Form.SelectedLevels)
                            if (Form.TargetObjectType.Equals(ObjectType.Element) && instance.LevelId.Equals(lev.Id))
                            {
                                list.Add(instance);
                                break;
                            }
                            else if (Form.TargetObjectType.Equals(ObjectType.LinkedElement) && instance.GetLevel().Name.Equals(lev.Name))
                            {
                                list.Add(instance);
                                break;
                            }
            }
            else return null;

            return list;
        }

        public string GetName()
        {
            return "SelectObjectsHandler";
        }
    }
}
