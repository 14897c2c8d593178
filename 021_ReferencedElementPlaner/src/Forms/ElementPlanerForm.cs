/*
 * Runs a modeless Revit window where the user picks a reference instance, a set of dependent
 * instances and a set of target instances, then asks Revit to place copies. Picking and placing go
 * through two ExternalEvents whose handlers receive this form. The form sets PickedObjectType,
 * raises an event and hides itself; picked elements come back through the ReferenceElement,
 * DependentElements and TargetElements setters or the Add methods, which show the form again. The
 * automatic target filters form a chain of linked models, category, family, type and level, and
 * each list is rebuilt from collected elements and the selections above it. Only one form instance
 * exists at a time.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Referenced_Element_Planer.ExternalEventHandlers;
using Referenced_Element_Planer.Properties;
using Autodesk.Revit.UI;
using Referenced_Element_Planer.ExtendedControls;
using Referenced_Element_Planer.Resources;

namespace Referenced_Element_Planer.Forms
{
    /// <summary>
    /// Each picked element is held twice: in the dependentElements or targetElements list, and as a
    /// SpecialCheckBox in flpDependent or flpTarget. The counters and remove methods read the
    /// panels, while placement reads the lists, so every add and remove must update both.
    /// </summary>
    public class ElementPlanerForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// Window caption, set in the constructor and again inside InitializeComponent.
        /// </summary>
        private const string title = "ReferencedElementPlaner";
        /// <summary>
        /// Backing field of ReferenceElement. RemoveReferenceElement sets it to null directly,
        /// which skips the setter's family check, label updates and Show.
        /// </summary>
        private FamilyInstance referenceElement;
        /// <summary>
        /// Dependent instances in the order they were added; AddDependentElement skips any instance
        /// whose ElementId is already in the list.
        /// </summary>
        private List<FamilyInstance> dependentElements;
        /// <summary>
        /// Target instances; RemoveInvalidTargetElements and the ReferenceElement setter drop
        /// entries whose family name differs from the reference's in same-family mode.
        /// </summary>
        private List<FamilyInstance> targetElements;
        /// <summary>
        /// The single open form. Instance creates it on demand, and the FormClosed handler resets
        /// it to null so the next call builds a new form.
        /// </summary>
        private static ElementPlanerForm instance;
        /// <summary>
        /// Size of the reference preview requested from GetPreviewImage; it matches the 64 by 64
        /// pBoxRef set in the designer and is also passed to every SpecialCheckBox.
        /// </summary>
        private Size imageSize = new Size(64, 64);
        /// <summary>
        /// Second size handed to every SpecialCheckBox together with imageSize.
        /// </summary>
        private Size smallImageSize = new Size(54, 54);

        /// <summary>
        /// Call order matters here. The ExternalEvents must exist before any button can raise them,
        /// InitializeComponent must create the controls before SetControlsTextes and
        /// InitializeAllListCheckBoxPanels touch them, and the four Checked assignments come last
        /// because each fires its CheckedChanged handler, which reads many controls and rebuilds
        /// the filter tabs.
        /// </summary>
        private ElementPlanerForm(Document document)
        {
            // A null document throws here, before any ExternalEvent is created.
            Document = document ?? throw new ArgumentNullException(nameof(document));
            // A modeless form may not call the Revit API directly, so work goes through
            // ExternalEvent: Raise queues the request and Revit runs the handler later in API
            // context. Both handlers are given this form.
            SelectElement = ExternalEvent.Create(new SelectElementsHandler(this));
            InsertElement = ExternalEvent.Create(new InsertElementHandler(this));

            dependentElements = new List<FamilyInstance>();
            targetElements = new List<FamilyInstance>();

            // Any exception while setting the caption, close handler, icon or warning image is
            // ignored, so construction always continues to InitializeComponent.
            try
            {
                Text = title;
                FormClosed += ElementPlanerForm_FormClosed;
                Icon = Properties.Resources.Element_Planer_Icon_32x32;
                pBoxWarning.Image = Properties.Resources.WarningSign;
            }
            catch (Exception)
            {
            }

            InitializeComponent();
            SetControlsTextes();
            // Attaches the SelectionChanged handlers of the five ListCheckBoxPanels, which exist
            // only once InitializeComponent has run.
            InitializeAllListCheckBoxPanels();

            // The designer ticks none of these radio buttons, so each assignment changes state and
            // fires its handler: rbRefLink sets ReferenceObjectType to LinkedElement, rbTarLink
            // sets TargetObjectType to LinkedElement and rebuilds the filter tabs, and rbManual
            // rebuilds them once more and disables the filter group.
            this.rbRefLink.Checked = true;
            this.rbTarLink.Checked = true;
            this.rbManual.Checked = true;
            // Turning on same-family mode hides the warning icon and moves this box to x = 6. With
            // no reference yet, ActivateGroupBoxesOfTargetElements then clears the targets and
            // disables the target group.
            this.cbSameType.Checked = true;
        }

        /// <summary>
        /// Clearing the static field lets Instance build a fresh form after this one closes, since
        /// a closed modeless form cannot be shown again.
        /// </summary>
        private void ElementPlanerForm_FormClosed(object sender, FormClosedEventArgs e) { instance = null; }

        /// <summary>
        /// Host document given to Instance; the host-model filter collectors read from it, and
        /// GetDistinctLevels takes VertexTolerance from its Application.
        /// </summary>
        private Document Document { get; set; }
        /// <summary>
        /// Counts the check boxes in flpDependent rather than the entries in dependentElements. The
        /// foreach casts each control, so the panel must hold only SpecialCheckBox controls.
        /// </summary>
        private int NumberOfDependentElements
        {
            get
            {
                int number = 0;
                foreach (SpecialCheckBox _ in this.flpDependent.Controls) { number++; }
                return number;
            }
        }
        /// <summary>
        /// Number of ticked dependent boxes; the show and remove buttons are enabled only while it
        /// is above zero.
        /// </summary>
        private int NumberOfSelectedDependentElements
        {
            get
            {
                int number = 0;
                foreach (SpecialCheckBox s in this.flpDependent.Controls)
                {
                    if (s.Checked) number++;
                }
                return number;
            }
        }
        /// <summary>
        /// Counts target boxes in flpTarget, with the same cast rule as NumberOfDependentElements.
        /// </summary>
        private int NumberOfTargetElements
        {
            get
            {
                int number = 0;
                foreach (SpecialCheckBox _ in this.flpTarget.Controls) { number++; }
                return number;
            }
        }
        private int NumberOfSelectedTargetElements
        {
            get
            {
                int number = 0;
                foreach (SpecialCheckBox s in this.flpTarget.Controls)
                {
                    if (s.Checked) number++;
                }
                return number;
            }
        }
        /// <summary>
        /// Both properties build a new list on every read, so code may remove controls from the
        /// panel while looping over the result.
        /// </summary>
        private List<SpecialCheckBox> SelectedDependentElements { get { return GetCheckedControls<SpecialCheckBox>(this.flpDependent); } }
        private List<SpecialCheckBox> SelectedTargetElements { get { return GetCheckedControls<SpecialCheckBox>(this.flpTarget); } }

        /// <summary>
        /// Returns the existing form while one is open. The document argument only matters for the
        /// call that creates the form, so a later call with another document still gets the form
        /// bound to the first.
        /// </summary>
        public static ElementPlanerForm Instance(Document document)
        {
            if (instance == null) { instance = new ElementPlanerForm(document); }
            return instance;
        }

        /// <summary>
        /// Set just before SelectElement.Raise, so the value is in place when Revit runs the
        /// handler that was given this form; each setter that receives picked elements resets it to
        /// None.
        /// </summary>
        public PickObjectType PickedObjectType { get; private set; } = PickObjectType.None;
        /// <summary>
        /// Set by the reference radio buttons: Element for the host model, LinkedElement for a
        /// link.
        /// </summary>
        public Autodesk.Revit.UI.Selection.ObjectType ReferenceObjectType { get; private set; }
        /// <summary>
        /// Only ever assigned Element, in bSelectDependents_Click.
        /// </summary>
        public Autodesk.Revit.UI.Selection.ObjectType DependentObjectType { get; private set; }
        /// <summary>
        /// Set by the target radio buttons: Element for the host model, LinkedElement for a link.
        /// </summary>
        public Autodesk.Revit.UI.Selection.ObjectType TargetObjectType { get; private set; }
        /// <summary>
        /// True when the same-family box is cleared, so targets need not share the reference's
        /// family.
        /// </summary>
        public bool CanPickDifferentTypes { get { return !this.cbSameType.Checked; } }

        /// <summary>
        /// Read live from the check box; the ReferenceElement setter presets it to true for doors
        /// and false for windows.
        /// </summary>
        public bool MirrorTheNewCopyPosition
        {
            get { return this.cbMirrorPosition.Checked; }
        }

        /// <summary>
        /// Read live from the check box; the ReferenceElement setter clears it for both doors and
        /// windows.
        /// </summary>
        public bool MatchTheNewCopyHandOrientation
        {
            get { return this.cbFlip.Checked; }
        }

        /// <summary>
        /// The setter only accepts instances whose Symbol and Family are both non-null; otherwise
        /// it shows an error and keeps the previous reference. On both paths it resets
        /// PickedObjectType, rebuilds the filters, updates the target group and place button, and
        /// calls Show to bring back the form that bSelectReference_Click hid.
        /// </summary>
        public FamilyInstance ReferenceElement
        {
            get { return this.referenceElement; }
            set
            {
                if (value.Symbol != null && value.Symbol.Family != null)
                {
                    // In same-type mode one target whose family name differs from the new reference
                    // clears the whole target list, not just that target.
                    if (!this.CanPickDifferentTypes && this.TargetElements.Count > 0)
                    {
                        // The break is needed because RemoveAllTargetElements empties the list
                        // being enumerated, and continuing the foreach after that would throw.
                        foreach (FamilyInstance ti in this.TargetElements)
                        {
                            if (!ti.Symbol.FamilyName.Equals(value.Symbol.FamilyName))
                            {
                                this.RemoveAllTargetElements();
                                break;
                            }
                        }
                    }

                    this.referenceElement = value;
                    // Category may be null; the label then shows the Unspecified text instead of a
                    // name.
                    this.lRefCategory.Text = string.Format(VelvaTro.CategoryText, (value.Category != null ? value.Category.Name : VelvaTro.Unspecified));
                    this.lRefFamily.Text = string.Format(VelvaTro.FamilyText, value.Symbol.FamilyName);
                    this.lRefType.Text = string.Format(VelvaTro.TypeText, value.Symbol.Name);

                    try
                    {
                        // The preview comes from the instance's ElementType at imageSize. Any
                        // failure, including a type id that does not resolve to an ElementType, is
                        // shown in a message box and leaves the previous picture in place.
                        Bitmap elementPreviewImage = (value.Document.GetElement(value.GetTypeId()) as ElementType).GetPreviewImage(this.imageSize);
                        this.pBoxRef.Image = elementPreviewImage;
                    }
                    catch (Exception e)
                    {
                        MessageBox.Show(string.Format(VelvaTro.ErrorRetrievingRefElementsImage, e.Message),
                                VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }

                    // Only doors and windows preset the placement options. A door gets mirror on
                    // and flip off, a window gets both off, and any other category keeps whatever
                    // the user last chose.
                    if (value.Category != null)
                    {
                        if (value.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Doors)
                        {
                            this.cbMirrorPosition.Checked = true;
                            this.cbFlip.Checked = false;
                        }
                        else if (value.Category.Id.IntegerValue == (int)BuiltInCategory.OST_Windows)
                        {
                            this.cbMirrorPosition.Checked = false;
                            this.cbFlip.Checked = false;
                        }
                    }

                }
                else
                {
                    MessageBox.Show(VelvaTro.ErrorPickingReferenceOfTemplate, VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }                
                // Reached on both branches, so a rejected pick still resets the pick mode and
                // shows the form again.
                this.PickedObjectType = PickObjectType.None;
                
                // Rebuilt because the type lists and the enabled state of the target group depend
                // on whether a reference exists and on its family name.
                SetUpAutomaticSelectionFilters();
                ActivateGroupBoxesOfTargetElements();
                ActivatePlaceCopiesButton();
                Show();
            }
        }

        /// <summary>
        /// The setter appends to the existing list rather than replacing it. Each item goes through
        /// AddDependentElement with showTheForm false, so duplicates by ElementId are skipped and
        /// the form is shown once at the end. Example: list {A}, assigning {A, B} leaves {A, B}.
        /// </summary>
        public List<FamilyInstance> DependentElements
        {
            get { return this.dependentElements; }
            set
            {
                foreach (FamilyInstance dependent in value) { AddDependentElement(dependent, false); }
                this.PickedObjectType = PickObjectType.None;
                Show();
            }
        }

        /// <summary>
        /// Same appending and de-duplication rule as DependentElements, applied to targets and
        /// their panel.
        /// </summary>
        public List<FamilyInstance> TargetElements
        {
            get { return this.targetElements; }
            set
            {
                foreach (FamilyInstance target in value) { AddTargetElement(target, false); }
                this.PickedObjectType = PickObjectType.None;
                Show();
            }
        }

        /// <summary>
        /// Resolves which linked documents the target search uses. With more than one link and at
        /// least one ticked, it returns the ticked ones. With exactly one link it returns that link
        /// whether ticked or not. With no links, or several links and none ticked, it returns null.
        /// Example: links X and Y with only Y ticked gives {Y}.
        /// </summary>
        public List<Document> SelectedLinkedDocuments
        {
            get
            {
                if (GetAllLinkedDocuments().Count > 1 && this.lcbpLinkedModels.SelectedItems.Count > 0)
                {
                    var linkedDocuments = new List<Document>();
                    foreach (Document doc in this.lcbpLinkedModels.SelectedItems)
                    {
                        linkedDocuments.Add(doc);
                    }
                    return linkedDocuments;
                }
                else if (GetAllLinkedDocuments().Count == 1) return new List<Document>(1) { GetAllLinkedDocuments()[0] };
                else return null;
            }
        }

        /// <summary>
        /// Null unless the category filter is on and has a ticked item, so callers see null both
        /// when the filter is off and when it is on but empty.
        /// </summary>
        public List<Category> SelectedCategories
        {
            get
            {
                if (this.cbActivateCategory.Checked && this.lcbpCategory.SelectedItems.Count > 0)
                {
                    var categories = new List<Category>();
                    foreach (Category cat in this.lcbpCategory.SelectedItems) { categories.Add(cat); }
                    return categories;
                }
                else return null;
            }
        }

        /// <summary>
        /// Same null rule as SelectedCategories, applied to the family filter.
        /// </summary>
        public List<Family> SelectedFamilies
        {
            get
            {
                if (this.cbActivateFamily.Checked && this.lcbpFamily.SelectedItems.Count > 0)
                {
                    var families = new List<Family>();
                    foreach (Family fam in this.lcbpFamily.SelectedItems) { families.Add(fam); }
                    return families;
                }
                else return null;
            }
        }

        /// <summary>
        /// Same null rule as SelectedCategories, applied to the type filter.
        /// </summary>
        public List<FamilySymbol> SelectedTypes
        {
            get
            {
                if (this.cbActivateType.Checked && this.lcbpType.SelectedItems.Count > 0)
                {
                    var types = new List<FamilySymbol>();
                    foreach (FamilySymbol type in this.lcbpType.SelectedItems) { types.Add(type); }
                    return types;
                }
                else return null;
            }
        }

        /// <summary>
        /// Same null rule as SelectedCategories, applied to the level filter.
        /// </summary>
        public List<Level> SelectedLevels
        {
            get
            {
                if (this.cbActivateLevel.Checked && this.lcbpLevel.SelectedItems.Count > 0)
                {
                    var levels = new List<Level>();
                    foreach (Level level in this.lcbpLevel.SelectedItems) { levels.Add(level); }
                    return levels;
                }
                else return null;
            }
        }

        /// <summary>
        /// Raised by the three select buttons; created once in the constructor with a
        /// SelectElementsHandler bound to this form.
        /// </summary>
        private ExternalEvent SelectElement { get; set; }
        /// <summary>
        /// Raised by bPlaceCopies_Click; its InsertElementHandler was given this form when it was
        /// created.
        /// </summary>
        private ExternalEvent InsertElement { get; set; }

        #region UI-Event-Methods

        /// <summary>
        /// PickedObjectType must be set before Raise. Hiding leaves the Revit window free while the
        /// handler runs, and the ReferenceElement setter calls Show afterwards.
        /// </summary>
        private void bSelectReference_Click(object sender, EventArgs e)
        {
            PickedObjectType = PickObjectType.Reference;
            SelectElement.Raise();
            Hide();
        }

        /// <summary>
        /// Sets DependentObjectType to Element before raising; this is the only place it is
        /// assigned.
        /// </summary>
        private void bSelectDependents_Click(object sender, EventArgs e)
        {
            PickedObjectType = PickObjectType.ManyDependents;
            DependentObjectType = Autodesk.Revit.UI.Selection.ObjectType.Element;
            SelectElement.Raise();
            Hide();
        }

        /// <summary>
        /// Calls SelectElementInRevit on every ticked dependent box; each box carries its own
        /// ManipulateSelectionHandler event.
        /// </summary>
        private void bShowDependent_Click(object sender, EventArgs e)
        {
            foreach (var selectedElem in this.SelectedDependentElements)
            {
                selectedElem.SelectElementInRevit();
            }
        }

        private void bRemoveDependent_Click(object sender, EventArgs e)
        {
            RemoveSelectedDependentElement();
        }

        private void bRemoveAllDependents_Click(object sender, EventArgs e)
        {
            RemoveAllDependentElements();
        }

        /// <summary>
        /// Automatic mode clears the current targets first and leaves the form visible. Manual mode
        /// hides it until TargetElements or AddTargetElement shows it again.
        /// </summary>
        private void bSelectTargets_Click(object sender, EventArgs e)
        {
            if (rbAutomatic.Checked)
            {
                PickedObjectType = PickObjectType.TargetsAutomatically;
                RemoveAllTargetElements();
            }
            else
            {
                PickedObjectType = PickObjectType.ManyTargets;
            }

            SelectElement.Raise();
            if (PickedObjectType != PickObjectType.TargetsAutomatically) Hide();
        }

        /// <summary>
        /// Skips boxes whose element belongs to a linked document, so only host-model targets are
        /// selected in Revit.
        /// </summary>
        private void bShowTarget_Click(object sender, EventArgs e)
        {
            foreach (var selectedTarElem in this.SelectedTargetElements)
            {
                if (!selectedTarElem.Element.Document.IsLinked) selectedTarElem.SelectElementInRevit();						
            }
        }

        private void bRemoveTarget_Click(object sender, EventArgs e)
        {
            RemoveSelectedTargetElement();
        }

        private void bRemoveAllTargets_Click(object sender, EventArgs e)
        {
            RemoveAllTargetElements();
        }

        /// <summary>
        /// ActivatePlaceCopiesButton enables this only when a reference, at least one dependent and
        /// at least one target exist.
        /// </summary>
        private void bPlaceCopies_Click(object sender, EventArgs e)
        {
            InsertElement.Raise();
        }

        /// <summary>
        /// Close fires FormClosed, which resets the shared instance.
        /// </summary>
        private void bClose_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// A radio pair fires CheckedChanged on both buttons when the choice changes; the Checked
        /// test lets only the newly chosen one act. Switching the reference source drops a
        /// reference taken from the other source.
        /// </summary>
        private void rbRefRevit_CheckedChanged(object sender, EventArgs e)
        {
            if (this.rbRefRevit.Checked)
            {
                if (this.ReferenceElement != null) RemoveReferenceElement();
                ReferenceObjectType = Autodesk.Revit.UI.Selection.ObjectType.Element;
            }
        }

        private void rbRefLink_CheckedChanged(object sender, EventArgs e)
        {
            if (this.rbRefLink.Checked)
            {
                if (this.ReferenceElement != null) RemoveReferenceElement();
                ReferenceObjectType = Autodesk.Revit.UI.Selection.ObjectType.LinkedElement;
            }
        }

        /// <summary>
        /// Switching the target source clears every target picked from the other source and
        /// rebuilds the filter tabs, which read documents from the chosen source.
        /// </summary>
        private void rbTarRevit_CheckedChanged(object sender, EventArgs e)
        {
            if (this.rbTarRevit.Checked)
            {
                if (this.NumberOfTargetElements > 0) RemoveAllTargetElements();
                TargetObjectType = Autodesk.Revit.UI.Selection.ObjectType.Element;
                SetUpAutomaticSelectionFilters();
            }
        }

        /// <summary>
        /// Link counterpart of rbTarRevit_CheckedChanged; the linked-models tab can appear only in
        /// this mode.
        /// </summary>
        private void rbTarLink_CheckedChanged(object sender, EventArgs e)
        {
            if (this.rbTarLink.Checked)
            {
                if (this.NumberOfTargetElements > 0) RemoveAllTargetElements();
                TargetObjectType = Autodesk.Revit.UI.Selection.ObjectType.LinkedElement;
                SetUpAutomaticSelectionFilters();
            }
        }

        /// <summary>
        /// In same-family mode the filter group stays disabled until a reference exists; with that
        /// box cleared the group is enabled at once.
        /// </summary>
        private void rbAutomatic_CheckedChanged(object sender, EventArgs e)
        {
            if (this.rbAutomatic.Checked)
            {
                SetUpAutomaticSelectionFilters();
                if (this.cbSameType.Checked)
                {
                    this.gbAutoSelectionFilter.Enabled = this.referenceElement != null;
                }
                else this.gbAutoSelectionFilter.Enabled = true;
            }
        }

        /// <summary>
        /// Rebuilds on both check and uncheck, so leaving manual mode also refreshes the tabs; the
        /// filter group is disabled only when manual becomes checked.
        /// </summary>
        private void rbManual_CheckedChanged(object sender, EventArgs e)
        {
            SetUpAutomaticSelectionFilters();
            if (this.rbManual.Checked)
            {
                this.gbAutoSelectionFilter.Enabled = false;
            }
        }

        /// <summary>
        /// Fires once per added box, keeping the count label and the remove-all button current.
        /// </summary>
        private void flpDependent_ControlAdded(object sender, ControlEventArgs e)
        {
            this.lNumSelectedDepElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, this.NumberOfDependentElements);
            this.bRemoveAllDependents.Enabled = this.NumberOfDependentElements > 0;
        }

        /// <summary>
        /// Fires once per removed box, including each box during Controls.Clear. It also refreshes
        /// the details panel and disables show and remove when nothing stays ticked.
        /// </summary>
        private void flpDependent_ControlRemoved(object sender, ControlEventArgs e)
        {
            this.lNumSelectedDepElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, this.NumberOfDependentElements);
            UpdateDependentElementsLabels();
            this.bShowDependent.Enabled = this.NumberOfSelectedDependentElements > 0;
            this.bRemoveDependent.Enabled = this.NumberOfSelectedDependentElements > 0;
            this.bRemoveAllDependents.Enabled = this.NumberOfDependentElements > 0;
        }

        private void flpTarget_ControlAdded(object sender, ControlEventArgs e)
        {
            this.lNumSelectedTarElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, this.NumberOfTargetElements);            
            this.bRemoveAllTargets.Enabled = this.NumberOfTargetElements > 0;
        }

        /// <summary>
        /// Show is allowed only for host-model targets, matching the skip in bShowTarget_Click.
        /// </summary>
        private void flpTarget_ControlRemoved(object sender, ControlEventArgs e)
        {
            this.lNumSelectedTarElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, this.NumberOfTargetElements);
            UpdateTargetElementsLabels();
            this.bShowTarget.Enabled = this.NumberOfSelectedTargetElements > 0 && this.rbTarRevit.Checked;
            this.bRemoveTarget.Enabled = this.NumberOfSelectedTargetElements > 0;
            this.bRemoveAllTargets.Enabled = this.NumberOfTargetElements > 0;
        }

        /// <summary>
        /// Fills the details panel only when exactly one dependent is ticked, so the loop runs
        /// once; zero or several ticked resets it to dashes. The level label shows a dash when
        /// GetLevel returns null.
        /// </summary>
        private void UpdateDependentElementsLabels()
        {
            if (NumberOfSelectedDependentElements == 1)
            {
                this.gbSelectedElement.Text = VelvaTro.SelectedDependentElement;
                foreach (var selectedDepElem in SelectedDependentElements)
                {
                    lCategory.Text = string.Format(VelvaTro.CategoryText, selectedDepElem.Element.Category != null ? selectedDepElem.Element.Category.Name : VelvaTro.Unspecified);
                    lFamily.Text = string.Format(VelvaTro.FamilyText, ((ElementType)selectedDepElem.Element.Symbol).FamilyName);
                    lType.Text = string.Format(VelvaTro.TypeText, ((Element)selectedDepElem.Element.Symbol).Name);
                    lLevel.Text = string.Format(VelvaTro.LevelText, selectedDepElem.Element.GetLevel() != null ? ((Element)selectedDepElem.Element.GetLevel()).Name : "-");
                }
            }
            else
            {
                ResetSelectedElementsLabels();
            }
        }

        /// <summary>
        /// Same one-ticked rule as UpdateDependentElementsLabels, applied to target boxes.
        /// </summary>
        private void UpdateTargetElementsLabels()
        {
            if (NumberOfSelectedTargetElements == 1)
            {
                this.gbSelectedElement.Text = VelvaTro.SelectedTargetElement;
                foreach (var selectedTarElem in SelectedTargetElements)
                {
                    lCategory.Text = string.Format(VelvaTro.CategoryText, selectedTarElem.Element.Category != null ? selectedTarElem.Element.Category.Name : VelvaTro.Unspecified);
                    lFamily.Text = string.Format(VelvaTro.FamilyText, ((ElementType)selectedTarElem.Element.Symbol).FamilyName);
                    lType.Text = string.Format(VelvaTro.TypeText, ((Element)selectedTarElem.Element.Symbol).Name);
                    lLevel.Text = string.Format(VelvaTro.LevelText, selectedTarElem.Element.GetLevel() != null ? ((Element)selectedTarElem.Element.GetLevel()).Name : "-");
                }
            }
            else
            {
                ResetSelectedElementsLabels();
            }
        }

        /// <summary>
        /// When checked, it hides the warning icon, moves the box back over the icon's spot and
        /// drops targets of other families. When cleared, it shows the icon, shifts the box right
        /// by the icon width plus a gap (6 + 15 + 6 = 27) and warns. Both cases refresh the target
        /// group and rebuild the tabs, whose set depends on this box.
        /// </summary>
        private void cbSameType_CheckedChanged(object sender, EventArgs e)
        {
            if (this.cbSameType.Checked)
            {
                this.pBoxWarning.Hide();
                this.cbSameType.Location = new System.Drawing.Point(6, 42);
                RemoveInvalidTargetElements();
            }
            else
            {
                this.pBoxWarning.Show();
                this.cbSameType.Location = new System.Drawing.Point(6 + this.pBoxWarning.Width + 6, 42);
                MessageBox.Show(VelvaTro.WarningSameFamily, VelvaTro.Warning, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            ActivateGroupBoxesOfTargetElements();
            SetUpAutomaticSelectionFilters();
        }

        /// <summary>
        /// Turning the filter off hides its controls, zeroes the selected count and clears the
        /// selection. The family and type lists are rebuilt afterwards because both narrow by the
        /// category selection, and the select button is rechecked.
        /// </summary>
        private void cbActivateCategory_CheckedChanged(object sender, EventArgs e)
        {
            if (this.cbActivateCategory.Checked)
            {
                this.lNumAvaiCategories.Show();
                this.lNumSelCategories.Show();
                this.lcbpCategory.Show();
            }
            else
            {
                this.lNumAvaiCategories.Hide();
                this.lNumSelCategories.Hide();
                this.lNumSelCategories.Text = string.Format(VelvaTro.NumberOfSelectedCategories, 0);
                this.lcbpCategory.Hide();
                this.lcbpCategory.ClearSelection();
            }
            SetUpFamilyFilter();
            SetUpTypeFilter();
            ActivateSelectTargetButton();
        }

        /// <summary>
        /// Only the type list narrows by the family selection, so only it is rebuilt here.
        /// </summary>
        private void cbActivateFamily_CheckedChanged(object sender, EventArgs e)
        {
            if (this.cbActivateFamily.Checked)
            {
                this.lNumAvaiFamilies.Show();
                this.lNumSelFamilies.Show();
                this.lcbpFamily.Show();
            }
            else
            {
                this.lNumAvaiFamilies.Hide();
                this.lNumSelFamilies.Hide();
                this.lNumSelFamilies.Text = string.Format(VelvaTro.NumberOfSelectedFamilies, 0);
                this.lcbpFamily.Hide();
                this.lcbpFamily.ClearSelection();
            }
            SetUpTypeFilter();
            ActivateSelectTargetButton();
        }

        /// <summary>
        /// No other list narrows by types, so only the select button needs rechecking.
        /// </summary>
        private void cbActivateType_CheckedChanged(object sender, EventArgs e)
        {
            if (this.cbActivateType.Checked)
            {
                this.lNumAvaiTypes.Show();
                this.lNumSelTypes.Show();
                this.lcbpType.Show();
            }
            else
            {
                this.lNumAvaiTypes.Hide();
                this.lNumSelTypes.Hide();
                this.lNumSelTypes.Text = string.Format(VelvaTro.NumberOfSelectedTypes, 0);
                this.lcbpType.Hide();
                this.lcbpType.ClearSelection();
            }
            ActivateSelectTargetButton();
        }

        /// <summary>
        /// Levels narrow no other list either; only the select button is rechecked.
        /// </summary>
        private void cbActivateLevel_CheckedChanged(object sender, EventArgs e)
        {
            if (this.cbActivateLevel.Checked)
            {
                this.lNumAvaiLevels.Show();
                this.lNumSelLevels.Show();
                this.lcbpLevel.Show();
            }
            else
            {
                this.lNumAvaiLevels.Hide();
                this.lNumSelLevels.Hide();
                this.lNumSelLevels.Text = string.Format(VelvaTro.NumberOfSelectedLevels, 0);
                this.lcbpLevel.Hide();
                this.lcbpLevel.ClearSelection();
            }
            ActivateSelectTargetButton();
        }

        /// <summary>
        /// Ticking a dependent unticks every target, so the details panel describes one element
        /// from one list at a time. Work-plane-based families show their host instead of a level.
        /// Unticking resets the panel even if other dependents stay ticked, while the buttons
        /// follow the remaining ticked count.
        /// </summary>
        private void DependentSpecialCheckBox_Click(object sender, EventArgs e)
        {
            var control = sender as SpecialCheckBox;
            if (control != null && control.Checked)
            {
                foreach (var selectedTarElem in this.SelectedTargetElements)
                {
                    selectedTarElem.Checked = false;
                }
                this.bRemoveTarget.Enabled = false;
                this.bShowTarget.Enabled = false;
                this.gbSelectedElement.Text = VelvaTro.SelectedDependentElement;
                this.lCategory.Text = string.Format(VelvaTro.CategoryText, control.Element.Category != null ? control.Element.Category.Name : VelvaTro.Unspecified);
                this.lFamily.Text = string.Format(VelvaTro.FamilyText, control.Element.Symbol.FamilyName);
                this.lType.Text = string.Format(VelvaTro.TypeText, control.Element.Symbol.Name);
                // Work-plane-based instances report their host, which may be null and then shows
                // as a dash, in place of a level.
                if (control.Element.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
                    this.lLevel.Text = string.Format(VelvaTro.WorkPlaneText, control.Element.Host != null ? control.Element.Host.Name : "-");
                else
                    this.lLevel.Text = string.Format(VelvaTro.LevelText, control.Element.GetLevel() != null ? control.Element.GetLevel().Name : "-");
            }
            else
            {
                ResetSelectedElementsLabels();
            }
            if (this.NumberOfSelectedDependentElements == 0)
            {
                this.bShowDependent.Enabled = false;
                this.bRemoveDependent.Enabled = false;
            } else
            {
                this.bShowDependent.Enabled = true;
                this.bRemoveDependent.Enabled = true;
            }            
        }

        /// <summary>
        /// Mirror of DependentSpecialCheckBox_Click for targets; show is enabled only when targets
        /// come from the host model.
        /// </summary>
        private void TargetSpecialCheckBox_Click(object sender, EventArgs e)
        {
            var control = sender as SpecialCheckBox;
            if (control != null && control.Checked)
            {
                foreach (var selectedDepElem in this.SelectedDependentElements)
                {
                    selectedDepElem.Checked = false;
                }
                this.bRemoveDependent.Enabled = false;
                this.bShowDependent.Enabled = false;
                this.gbSelectedElement.Text = VelvaTro.SelectedTargetElement;
                this.lCategory.Text = string.Format(VelvaTro.CategoryText, control.Element.Category != null ? control.Element.Category.Name : VelvaTro.Unspecified);
                this.lFamily.Text = string.Format(VelvaTro.FamilyText, control.Element.Symbol.FamilyName);
                this.lType.Text = string.Format(VelvaTro.TypeText, control.Element.Symbol.Name);
                if (control.Element.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
                    this.lLevel.Text = string.Format(VelvaTro.WorkPlaneText, control.Element.Host != null ? control.Element.Host.Name : "-");
                else
                    this.lLevel.Text = string.Format(VelvaTro.LevelText, control.Element.GetLevel() != null ? control.Element.GetLevel().Name : "-");
            }
            else
            {
                ResetSelectedElementsLabels();
            }
            if (this.NumberOfSelectedTargetElements == 0)
            {
                this.bShowTarget.Enabled = false;
                this.bRemoveTarget.Enabled = false;
            } else
            {
                this.bShowTarget.Enabled = this.rbTarRevit.Checked;
                this.bRemoveTarget.Enabled = true;
            }
        }

        /// <summary>
        /// A change of linked models affects every list, so all four are rebuilt in chain order:
        /// categories first, then families and types that narrow by them, then levels.
        /// </summary>
        private void LcbpLinkedModels_SelectionChanged(object sender, EventArgs e)
        {
            SetUpCategoryTabPage();
            SetUpFamilyFilter();
            SetUpTypeFilter();
            SetUpLevelFilter();
            ActivateSelectTargetButton();
        }

        /// <summary>
        /// Family then type are rebuilt in order, since each narrows by the list above it.
        /// </summary>
        private void LcbpCategory_SelectionChanged(object sender, EventArgs e)
        {
            this.lNumSelCategories.Text = string.Format(VelvaTro.NumberOfSelectedCategories, this.lcbpCategory.SelectedItems.Count);
            SetUpFamilyFilter();
            SetUpTypeFilter();
            ActivateSelectTargetButton();
        }

        private void LcbpFamily_SelectionChanged(object sender, EventArgs e)
        {
            this.lNumSelFamilies.Text = string.Format(VelvaTro.NumberOfSelectedFamilies, this.lcbpFamily.SelectedItems.Count);
            SetUpTypeFilter();
            ActivateSelectTargetButton();
        }

        private void LcbpType_SelectionChanged(object sender, EventArgs e)
        {
            this.lNumSelTypes.Text = string.Format(VelvaTro.NumberOfSelectedTypes, this.lcbpType.SelectedItems.Count);
            ActivateSelectTargetButton();
        }

        private void LcbpLevel_SelectionChanged(object sender, EventArgs e)
        {
            this.lNumSelLevels.Text = string.Format(VelvaTro.NumberOfSelectedLevels, this.lcbpLevel.SelectedItems.Count);
            ActivateSelectTargetButton();
        }
                
        #endregion

        /// <summary>
        /// Duplicates are found by ElementId against the list. A duplicate adds nothing but still
        /// shows the form and rechecks the place button. Example: adding A twice leaves one entry
        /// and one box.
        /// </summary>
        public void AddDependentElement(FamilyInstance dependent, bool showTheForm = true)
        {
            bool alreadyAdded = false;
            if (this.NumberOfDependentElements > 0)
            {
                foreach (FamilyInstance d in this.DependentElements)
                {
                    if (d.Id.Equals(dependent.Id))
                    {
                        alreadyAdded = true;
                        break;
                    }
                }
            }
            if (!alreadyAdded)
            {
                this.DependentElements.Add(dependent);
                ShowSelectedDependentElement(dependent);
            }
            if (showTheForm) Show();
            ActivatePlaceCopiesButton();
        }

        /// <summary>
        /// Same duplicate rule as AddDependentElement, applied to the target list and panel.
        /// </summary>
        public void AddTargetElement(FamilyInstance target, bool showTheForm = true)
        {
            bool alreadyAdded = false;
            if (this.NumberOfTargetElements > 0)
            {
                foreach (FamilyInstance d in this.TargetElements)
                {
                    if (d.Id.Equals(target.Id))
                    {
                        alreadyAdded = true;
                        break;
                    }
                }
            }
            if (!alreadyAdded)
            {
                this.TargetElements.Add(target);
                ShowSelectedTargetElement(target);
            }
            if (showTheForm) Show();
            ActivatePlaceCopiesButton();
        }

        /// <summary>
        /// Each box gets its own ExternalEvent with a ManipulateSelectionHandler bound to that box,
        /// plus a Click handler that updates the details panel. Adding it to the panel fires
        /// flpDependent_ControlAdded. Any failure shows an error naming the element.
        /// </summary>
        private void ShowSelectedDependentElement(FamilyInstance dependent)
        {
            try
            {
                var specCheckBox = new SpecialCheckBox(dependent, this.imageSize, this.smallImageSize);
                var specCbEvent = ExternalEvent.Create(new ManipulateSelectionHandler(specCheckBox));
                specCheckBox.ManipulateSelectionEvent = specCbEvent;
                specCheckBox.Owner = this.flpDependent;
                specCheckBox.Click += new EventHandler(DependentSpecialCheckBox_Click);
                this.flpDependent.Controls.Add(specCheckBox);
            }
            catch (Exception e)
            {
                MessageBox.Show(string.Format(VelvaTro.ErrorShowingDependentElementInForm, dependent.Name, e.Message), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Same wiring as ShowSelectedDependentElement, but with the target panel and target click
        /// handler.
        /// </summary>
        private void ShowSelectedTargetElement(FamilyInstance target)
        {
            try
            {
                var specCheckBox = new SpecialCheckBox(target, this.imageSize, this.smallImageSize);
                var specCbEvent = ExternalEvent.Create(new ManipulateSelectionHandler(specCheckBox));
                specCheckBox.ManipulateSelectionEvent = specCbEvent;
                specCheckBox.Owner = this.flpTarget;
                specCheckBox.Click += new EventHandler(TargetSpecialCheckBox_Click);
                this.flpTarget.Controls.Add(specCheckBox);
            }
            catch (Exception e)
            {
                MessageBox.Show(string.Format(VelvaTro.ErrorShowingTargetElementInForm, target.Name, e.Message), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }            

        /// <summary>
        /// Writes the field instead of the setter, so there is no validation, message or Show. In
        /// same-family mode the following ActivateGroupBoxesOfTargetElements call then clears all
        /// targets.
        /// </summary>
        private void RemoveReferenceElement()
        {
            this.referenceElement = null;
            ResetReferenceElementLabels();
            this.pBoxRef.Image = null;
            SetUpAutomaticSelectionFilters();
            ActivateGroupBoxesOfTargetElements();
            ActivatePlaceCopiesButton();
        }

        /// <summary>
        /// Unticks the boxes, then empties the list and the panel; Controls.Clear fires
        /// ControlRemoved per box before the count label is set to 0.
        /// </summary>
        private void RemoveAllDependentElements()
        {
            foreach (var selectedDepElem in this.SelectedDependentElements)
            {
                selectedDepElem.Checked = false;
            }
            this.DependentElements.Clear();
            this.flpDependent.Controls.Clear();
            this.lNumSelectedDepElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, 0);
            ActivatePlaceCopiesButton();
        }

        private void RemoveAllTargetElements()
        {
            foreach (var selectedTarElem in this.SelectedTargetElements)
            {
                selectedTarElem.Checked = false;
            }
            this.TargetElements.Clear();
            this.flpTarget.Controls.Clear();
            this.lNumSelectedTarElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, 0);
            ActivatePlaceCopiesButton();
        }

        /// <summary>
        /// Iterates the snapshot list built by SelectedDependentElements, so removing each box from
        /// the panel inside the loop is allowed; List.Remove drops the element object the box
        /// holds.
        /// </summary>
        private void RemoveSelectedDependentElement()
        {
            if (this.SelectedDependentElements.Count > 0)
            {
                foreach (var selectedElem in this.SelectedDependentElements)
                {
                    selectedElem.Checked = false;
                    this.DependentElements.Remove(selectedElem.Element);
                    this.flpDependent.Controls.Remove(selectedElem);
                }
            }
            ActivatePlaceCopiesButton();
        }

        private void RemoveSelectedTargetElement()
        {
            if (this.SelectedTargetElements.Count > 0)
            {
                foreach (var selectedElem in this.SelectedTargetElements)
                {
                    selectedElem.Checked = false;
                    this.TargetElements.Remove(selectedElem.Element);
                    this.flpTarget.Controls.Remove(selectedElem);
                }
            }
            ActivatePlaceCopiesButton();
        }

        /// <summary>
        /// Acts only in same-family mode with targets present. With a reference, each pass of the
        /// while loop removes the first mismatching target and restarts, because changing
        /// TargetElements inside its own foreach would throw. Example: reference family F and
        /// targets A(F), B(G), C(G): pass one removes B, pass two removes C, pass three finds none
        /// and exits. Without a reference every target is removed.
        /// </summary>
        private void RemoveInvalidTargetElements()
        {
            if (this.cbSameType.Checked)
            {
                if (this.NumberOfTargetElements > 0)
                {                    
                    if (this.ReferenceElement != null)
                    {
                        while (true)
                        {
                            FamilyInstance remove = null;
                            foreach (var ti in TargetElements)
                            {
                                if (!ti.Symbol.FamilyName.Equals(this.ReferenceElement.Symbol.FamilyName))
                                {
                                    // The matching check box is removed too, so the panel and the
                                    // list stay in step.
                                    foreach (var selTarContr in this.flpTarget.Controls)
                                    {
                                        if (((SpecialCheckBox)selTarContr).Element.Id.Equals(ti.Id))
                                        {
                                            ((SpecialCheckBox)selTarContr).Checked = false;
                                            this.flpTarget.Controls.Remove((SpecialCheckBox)selTarContr);
                                        }
                                    } 
                                    remove = ti;
                                    break;
                                }
                            }
                            // Removing after the foreach has ended keeps the enumeration valid; a
                            // pass that finds no mismatch ends the loop.
                            if (remove != null) this.TargetElements.Remove(remove);
                            else break;
                        }                        
                        ActivatePlaceCopiesButton();
                    }
                    else
                    {
                        RemoveAllTargetElements();   
                    }
                }
            }
        }

        /// <summary>
        /// In same-family mode the target group needs a reference; without one all targets are
        /// cleared and the group disabled. The filter group is enabled only in automatic mode, and
        /// in same-family mode also only once a reference exists.
        /// </summary>
        private void ActivateGroupBoxesOfTargetElements()
        {
            if (this.cbSameType.Checked)
            {
                if (this.referenceElement != null)
                {
                    this.gbTargetElements.Enabled = true;
                    this.bSelectTargets.Enabled = true;
                }
                else
                {
                    RemoveAllTargetElements();
                    this.gbTargetElements.Enabled = false;
                }
                this.gbAutoSelectionFilter.Enabled = this.referenceElement != null && rbAutomatic.Checked;
            }
            else
            {
                this.gbTargetElements.Enabled = true;
                this.gbAutoSelectionFilter.Enabled = rbAutomatic.Checked;
            } 
        }

        private void ActivatePlaceCopiesButton()
        {
            this.bPlaceCopies.Enabled = (this.ReferenceElement != null && this.NumberOfDependentElements > 0 && this.NumberOfTargetElements > 0);
        }
        
        private void ResetReferenceElementLabels()
        {
            lRefCategory.Text = string.Format(VelvaTro.CategoryText, "-");
            lRefFamily.Text = string.Format(VelvaTro.FamilyText, "-");
            lRefType.Text = string.Format(VelvaTro.TypeText, "-");
        }

        private void ResetSelectedElementsLabels()
        {
            this.gbSelectedElement.Text = VelvaTro.SelectedElement;
            lCategory.Text = string.Format(VelvaTro.CategoryText, "-");
            lFamily.Text = string.Format(VelvaTro.FamilyText, "-");
            lType.Text = string.Format(VelvaTro.TypeText, "-");
            lLevel.Text = string.Format(VelvaTro.LevelText, "-");
        }

        /// <summary>
        /// ListCheckBoxPanel's SelectionChanged is not wired in InitializeComponent, so the
        /// handlers are attached here.
        /// </summary>
        private void InitializeAllListCheckBoxPanels()
        {
            lcbpLinkedModels.SelectionChanged += LcbpLinkedModels_SelectionChanged;
            lcbpCategory.SelectionChanged += LcbpCategory_SelectionChanged;
            lcbpFamily.SelectionChanged += LcbpFamily_SelectionChanged;
            lcbpType.SelectionChanged += LcbpType_SelectionChanged;
            lcbpLevel.SelectionChanged += LcbpLevel_SelectionChanged;
        }
        
        private void ResetLabelsOfAutomaticSelectionFilters()
        {
            lNumAvaiCategories.Text = string.Format(VelvaTro.NumberOfAvailableCategories, 0);
            lNumSelCategories.Text = string.Format(VelvaTro.NumberOfSelectedCategories, 0);
            lNumAvaiFamilies.Text = string.Format(VelvaTro.NumberOfAvailableFamilies, 0);
            lNumSelFamilies.Text = string.Format(VelvaTro.NumberOfSelectedFamilies, 0);
            lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
            lNumSelTypes.Text = string.Format(VelvaTro.NumberOfSelectedTypes, 0);
            lNumAvaiLevels.Text = string.Format(VelvaTro.NumberOfAvailableLevels, 0);
            lNumSelLevels.Text = string.Format(VelvaTro.NumberOfSelectedLevels, 0);
        }

        /// <summary>
        /// Unchecking fires each box's CheckedChanged handler, which hides its list and clears its
        /// selection; boxes that are already unchecked fire nothing.
        /// </summary>
        private void DeactivateAllAutomaticSelectionFilters()
        {
            cbActivateCategory.Checked = false;
            cbActivateFamily.Checked = false;
            cbActivateType.Checked = false;
            cbActivateLevel.Checked = false;
        }        

        /// <summary>
        /// Starts from a clean state with every filter off and no tabs. The linked-models tab is
        /// added only for linked targets with more than one link, category, family and type only
        /// when same-family mode is off, and level every time, so SelectTab(0) has a page. tpRoom
        /// and tpPhase are not inserted here, so the first rebuild removes them from view.
        /// </summary>
        private void SetUpAutomaticSelectionFilters()
        {
            DeactivateAllAutomaticSelectionFilters();
            // Clearing only detaches the pages; the TabPage objects stay in their fields and are
            // inserted again below.
            tcFilters.TabPages.Clear();


            //linked models
            if (rbTarLink.Checked && GetAllLinkedDocuments().Count > 1)
            {
                SetUpLinkedModelsTabPage();
                tcFilters.TabPages.Insert(0, tpLinkedModels);
            }

            //everything else
            if (!this.cbSameType.Checked)
            {
                SetUpCategoryTabPage();
                tcFilters.TabPages.Insert(tcFilters.TabPages.Count, tpCategory);

                SetUpFamilyFilter();
                tcFilters.TabPages.Insert(tcFilters.TabPages.Count, tpFamily);

                SetUpTypeFilter();
                tcFilters.TabPages.Insert(tcFilters.TabPages.Count, tpType);
            }            

            // The level list is built before its tab is appended, and the tab always goes last.
            SetUpLevelFilter();
            tcFilters.TabPages.Add(tpLevel);
            tcFilters.SelectTab(0);
        }

        /// <summary>
        /// First empties every ListCheckBoxPanel on the page, so each SetUp method must call it
        /// before AddItem. Warning hides every control, unticks check boxes and so fires their
        /// handlers, then shows only the page's message label. Ready hides the message and shows
        /// the activate box, leaving list and count labels as that box's handler last set them.
        /// </summary>
        private void Prepare(TabPage tabPage, TabPageState tabPageState)
        {
            foreach (Control c in tabPage.Controls)
            {
                if (c is ListCheckBoxPanel) (c as ListCheckBoxPanel).ClearAllControls();
            }

            if (tabPageState == TabPageState.Warning)
            {
                foreach (Control c in tabPage.Controls)
                {
                    c.Hide();
                    if (c is CheckBox) (c as CheckBox).Checked = false;
                }
                // Pages are matched by Name, so the page fields must keep their designer names for
                // this dispatch to work.
                if (tabPage.Name.Equals(tpLinkedModels.Name))
                {
                    this.lLinkedModelInfo.Show();
                }
                else if (tabPage.Name.Equals(tpCategory.Name))
                {
                    this.lCategoryWarning.Show();
                }
                else if (tabPage.Name.Equals(tpFamily.Name))
                {
                    this.lFamilyWarning.Show();
                }
                else if (tabPage.Name.Equals(tpType.Name))
                {
                    this.lTypeWarning.Show();
                }
                else if (tabPage.Name.Equals(tpLevel.Name))
                {
                    this.lLevelWarning.Show();
                }
                else
                {
                    MessageBox.Show(string.Format(VelvaTro.ErrorPreparingTabPage, tabPage.Text), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                // On the linked-models page Ready only shows the info label;
                // SetUpLinkedModelsTabPage manages the list itself.
                if (tabPage.Name.Equals(tpLinkedModels.Name))
                {
                    this.lLinkedModelInfo.Show();

                }
                else if (tabPage.Name.Equals(tpCategory.Name))
                {
                    this.lCategoryWarning.Hide();
                    this.cbActivateCategory.Show();
                }
                else if (tabPage.Name.Equals(tpFamily.Name))
                {
                    this.lFamilyWarning.Hide();
                    this.cbActivateFamily.Show();
                }
                else if (tabPage.Name.Equals(tpType.Name))
                {
                    this.lTypeWarning.Hide();
                    this.cbActivateType.Show();
                }
                else if (tabPage.Name.Equals(tpLevel.Name))
                {
                    this.lLevelWarning.Hide();
                    this.cbActivateLevel.Show();
                }
                else
                {
                    MessageBox.Show(string.Format(VelvaTro.ErrorPreparingTabPage, tabPage.Text), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }               

        /// <summary>
        /// Manual mode, and same-family mode without a reference, leave a hint and hide the list.
        /// Otherwise the list is refilled with one entry per linked document in the title order
        /// that GetAllLinkedDocuments returns.
        /// </summary>
        private void SetUpLinkedModelsTabPage()
        {
            if (this.rbManual.Checked)
            {
                this.lLinkedModelInfo.Text = VelvaTro.AutomaticSelectionModeIsDeactivated;
                this.lcbpLinkedModels.Hide();
                return;
            }

            if (this.cbSameType.Checked && this.referenceElement == null)
            {
                this.lLinkedModelInfo.Text = VelvaTro.PleaseSelectRefElemToActivateAutomaticSelection;
                this.lcbpLinkedModels.Hide();
                return;
            }

            this.lLinkedModelInfo.Text = VelvaTro.PleaseSelectLinkedModels;
            this.lcbpLinkedModels.ClearAllControls();
            foreach (var doc in GetAllLinkedDocuments())
            {
                this.lcbpLinkedModels.AddItem(new ListCheckBox(doc));
            }
            this.lcbpLinkedModels.Show();
        }

        /// <summary>
        /// Picks source documents in a fixed order: the host model for host targets, the ticked
        /// links when there are several, the single link when there is one, or else a warning. Only
        /// categories of FamilyInstance elements count. The result is de-duplicated, sorted by name
        /// and added; a failed sort keeps the unsorted order.
        /// </summary>
        private void SetUpCategoryTabPage()
        {
            if (this.rbManual.Checked)
            {
                lCategoryWarning.Text = VelvaTro.AutomaticSelectionModeIsDeactivated;
                Prepare(tpCategory, TabPageState.Warning);
                return;
            }

            var allCategories = new List<Category>();

            if (this.rbTarRevit.Checked)
            {
                // OfClass already limits the collector to family instances; the loop additionally
                // skips elements without a category.
                IList<Element> allFamInstInRevitModels = new FilteredElementCollector(Document).OfClass(typeof(FamilyInstance)).ToElements();

                foreach (Element elem in allFamInstInRevitModels)
                {
                    if (elem != null && elem is FamilyInstance && elem.Category != null)
                        allCategories.Add(elem.Category);
                }
                // Prepare is called after collecting and before AddItem, because it empties the
                // list panel.
                Prepare(tpCategory, TabPageState.Ready);
            }
            else if (GetAllLinkedDocuments().Count > 1)
            {
                if (this.lcbpLinkedModels.SelectedItems.Count > 0)
                {
                    foreach (var selectedDoc in this.lcbpLinkedModels.SelectedItems)
                    {
                        IList<Element> allFamInstInLinkedModel = new FilteredElementCollector((Document)selectedDoc).OfClass(typeof(FamilyInstance)).ToElements();

                        foreach (Element elem in allFamInstInLinkedModel)
                        {
                            if (elem != null && elem is FamilyInstance && elem.Category != null)
                                allCategories.Add(elem.Category);
                        }
                    }
                    Prepare(tpCategory, TabPageState.Ready);
                }
                else
                {
                    // Several links but none ticked means no document to read, so the page shows a
                    // prompt and an available count of 0.
                    lCategoryWarning.Text = VelvaTro.PleaseSelectRevitLinkToActivateThisFilter;
                    lNumAvaiCategories.Text = string.Format(VelvaTro.NumberOfAvailableCategories, 0);
                    Prepare(tpCategory, TabPageState.Warning);
                    return;
                }
            }
            else if (GetAllLinkedDocuments().Count == 1)
            {
                IList<Element> allFamInstInLinkedModel = new FilteredElementCollector(GetAllLinkedDocuments()[0]).OfClass(typeof(FamilyInstance)).ToElements();

                foreach (Element elem in allFamInstInLinkedModel)
                {
                    if (elem != null && elem is FamilyInstance && elem.Category != null)
                        allCategories.Add(elem.Category);
                }
                Prepare(tpCategory, TabPageState.Ready);
            }
            else
            {
                // Targets are set to links but the application holds no linked document at all.
                lCategoryWarning.Text = VelvaTro.ThereIsNoLinkedModelInThisProject;
                lNumAvaiCategories.Text = string.Format(VelvaTro.NumberOfAvailableCategories, 0);
                Prepare(tpCategory, TabPageState.Warning);
                return;
            }
            // De-duplication runs after all documents are collected, so a category present in
            // several ticked links appears once.
            var filteredCats = GetDistinctCategories(allCategories);

            try
            {
                filteredCats = filteredCats.OrderBy(c => c.Name).ToList();
            }
            catch (Exception) { }

            foreach (var cat in filteredCats)
            {
                this.lcbpCategory.AddItem(new ListCheckBox(cat));
            }
            this.lNumAvaiCategories.Text = string.Format(VelvaTro.NumberOfAvailableCategories, this.lcbpCategory.Items.Count);
        }

        /// <summary>
        /// Keeps the first of each equal group, in input order. Host mode compares Ids; link mode
        /// compares names, because the same category from different documents arrives as separate
        /// objects. Example: Doors from link X and Doors from link Y give one entry. The nested
        /// loop is quadratic in the number of categories.
        /// </summary>
        private List<Category> GetDistinctCategories(List<Category> categories)
        {
            var distinctCategories = new List<Category>();
            foreach (var revitNewCategory in categories)
            {
                if (distinctCategories.Count < 1)
                {
                    distinctCategories.Add(revitNewCategory);
                }
                else
                {
                    bool nextRevitNewCategory = false;
                    foreach (var distinctCategory in distinctCategories)
                    {
                        if (this.rbTarRevit.Checked)
                        {
                            if (revitNewCategory.Id.Equals(distinctCategory.Id))
                            {
                                nextRevitNewCategory = true;
                                break;
                            }
                        }
                        else
                        {
                            if (revitNewCategory.Name.Equals(distinctCategory.Name))
                            {
                                nextRevitNewCategory = true;
                                break;
                            }
                        }
                    }
                    if (!nextRevitNewCategory) distinctCategories.Add(revitNewCategory);
                }
            }
            return distinctCategories;
        }        

        /// <summary>
        /// Families come from the symbols of FamilyInstance elements that have a family category.
        /// They are de-duplicated, narrowed by the ticked categories and sorted by category name,
        /// then family name.
        /// </summary>
        private void SetUpFamilyFilter()
        {
            if (this.rbManual.Checked)
            {
                lFamilyWarning.Text = VelvaTro.AutomaticSelectionModeIsDeactivated;
                Prepare(tpFamily, TabPageState.Warning);
                return;
            }

            // An active category filter with nothing ticked would leave no families, so the tab
            // shows a prompt instead.
            if (this.cbActivateCategory.Checked && this.lcbpCategory.SelectedItems.Count < 1)
            {
                lFamilyWarning.Text = VelvaTro.PleaseSelectAtleastOneCategoryToActivateThisFilter;
                lNumAvaiFamilies.Text = string.Format(VelvaTro.NumberOfAvailableFamilies, 0);
                Prepare(tpFamily, TabPageState.Warning);
                return;
            }

            var allFamilies = new List<Family>();

            if (this.rbTarRevit.Checked)
            {
                IList<Element> allFamInstInRevitModels = new FilteredElementCollector(Document).OfClass(typeof(FamilyInstance)).ToElements();

                foreach (Element elem in allFamInstInRevitModels)
                {
                    // Families without a FamilyCategory are skipped, which also keeps the later
                    // sort by FamilyCategory.Name from failing on them.
                    if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                        allFamilies.Add((elem as FamilyInstance).Symbol.Family);
                }
                Prepare(tpFamily, TabPageState.Ready);
            }
            else if (GetAllLinkedDocuments().Count > 1)
            {
                if (this.lcbpLinkedModels.SelectedItems.Count > 0)
                {
                    foreach (var selectedDoc in this.lcbpLinkedModels.SelectedItems)
                    {
                        IList<Element> allFamInstInLinkedModel = new FilteredElementCollector((Document)selectedDoc).OfClass(typeof(FamilyInstance)).ToElements();

                        foreach (Element elem in allFamInstInLinkedModel)
                        {
                            if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                                allFamilies.Add((elem as FamilyInstance).Symbol.Family);
                        }
                    }
                    Prepare(tpFamily, TabPageState.Ready);
                }
                else
                {
                    lFamilyWarning.Text = VelvaTro.PleaseSelectRevitLinkToActivateThisFilter;
                    lNumAvaiFamilies.Text = string.Format(VelvaTro.NumberOfAvailableFamilies, 0);
                    Prepare(tpFamily, TabPageState.Warning);
                    return;
                }
            }
            else if (GetAllLinkedDocuments().Count == 1)
            {
                IList<Element> allFamInstInLinkedModel = new FilteredElementCollector(GetAllLinkedDocuments()[0]).OfClass(typeof(FamilyInstance)).ToElements();

                foreach (Element elem in allFamInstInLinkedModel)
                {
                    if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                        allFamilies.Add((elem as FamilyInstance).Symbol.Family);
                }
                Prepare(tpFamily, TabPageState.Ready);
            }
            else
            {
                lFamilyWarning.Text = VelvaTro.ThereIsNoLinkedModelInThisProject;
                lNumAvaiFamilies.Text = string.Format(VelvaTro.NumberOfAvailableFamilies, 0);
                Prepare(tpFamily, TabPageState.Warning);
                return;
            }
            // De-duplicating first means the category match runs once per distinct family.
            var filteredAndCategoryFilteredFamilies = FilterFamiliesByCategory(GetDistinctFamilies(allFamilies));

            try
            {
                // Example: Doors/Door B, Windows/Win A and Doors/Door A sort to Door A, Door B,
                // Win A.
                filteredAndCategoryFilteredFamilies = filteredAndCategoryFilteredFamilies.OrderBy(f => f.FamilyCategory.Name).ThenBy(f => f.Name).ToList();
            }
            catch (Exception) { }

            foreach (var fam in filteredAndCategoryFilteredFamilies)
            {
                this.lcbpFamily.AddItem(new ListCheckBox(fam));
            }
            this.lNumAvaiFamilies.Text = string.Format(VelvaTro.NumberOfAvailableFamilies, this.lcbpFamily.Items.Count);
        }

        /// <summary>
        /// Same first-wins de-duplication as GetDistinctCategories: Ids in the host model, family
        /// names across links. Example: family Door A present in two links gives one entry.
        /// </summary>
        private List<Family> GetDistinctFamilies(List<Family> families)
        {
            var distinctFamilies = new List<Family>();
            foreach (var revitNewFamily in families)
            {
                if (distinctFamilies.Count < 1)
                {
                    distinctFamilies.Add(revitNewFamily);
                }
                else
                {
                    bool nextRevitNewFamily = false;
                    foreach (var distinctFamily in distinctFamilies)
                    {
                        if (this.rbTarRevit.Checked)
                        {
                            if (revitNewFamily.Id.Equals(distinctFamily.Id))
                            {
                                nextRevitNewFamily = true;
                                break;
                            }
                        }
                        else
                        {
                            if (revitNewFamily.Name.Equals(distinctFamily.Name))
                            {
                                nextRevitNewFamily = true;
                                break;
                            }
                        }
                    }
                    if (!nextRevitNewFamily) distinctFamilies.Add(revitNewFamily);
                }
            }
            return distinctFamilies;
        }

        /// <summary>
        /// With the category filter on, keeps each family whose category matches any ticked one, by
        /// Id in host mode and by name for links; the inner break stops a family being added twice.
        /// With the filter off it returns the input list itself, not a copy.
        /// </summary>
        private List<Family> FilterFamiliesByCategory(List<Family> distinctFamilies)
        {
            var filteredFams = new List<Family>();
            if (this.cbActivateCategory.Checked)
            {
                if (this.lcbpCategory.SelectedItems.Count > 0)
                {
                    foreach (var aFam in distinctFamilies)
                    {
                        foreach (Category selectedCat in this.lcbpCategory.SelectedItems)
                        {
                            if (this.rbTarRevit.Checked)
                            {
                                if (aFam.FamilyCategory.Id.Equals(selectedCat.Id))
                                {
                                    filteredFams.Add(aFam);
                                    break;
                                }
                            }
                            else
                            {
                                if (aFam.FamilyCategory.Name.Equals(selectedCat.Name))
                                {
                                    filteredFams.Add(aFam);
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            else filteredFams = distinctFamilies;
            return filteredFams;
        }

        /// <summary>
        /// Two early warnings follow the chain: family filter on with nothing ticked, then category
        /// filter on with nothing ticked. In same-family mode only types of the reference's family
        /// are collected, and without a reference the tab shows a warning. Types are then narrowed
        /// by family when that filter is on, otherwise by category, otherwise only de-duplicated.
        /// </summary>
        private void SetUpTypeFilter()
        {
            if (this.rbManual.Checked)
            {
                lTypeWarning.Text = VelvaTro.AutomaticSelectionModeIsDeactivated;
                Prepare(tpType, TabPageState.Warning);
                return;
            }

            if (this.cbActivateFamily.Checked && this.lcbpFamily.SelectedItems.Count < 1)
            {
                lTypeWarning.Text = VelvaTro.PleaseSelectAtleastOneFamilyToActivateThisFilter;
                lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                Prepare(tpType, TabPageState.Warning);
                return;
            }

            if (this.cbActivateCategory.Checked && this.lcbpCategory.SelectedItems.Count < 1)
            {
                lTypeWarning.Text = VelvaTro.PleaseSelectAtleastOneCategoryToActivateThisFilter;
                lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                Prepare(tpType, TabPageState.Warning);
                return;
            }

            var allFamilySymbols = new List<FamilySymbol>();

            if (this.rbTarRevit.Checked)
            {
                FilteredElementCollector fec = new FilteredElementCollector(Document).OfClass(typeof(FamilyInstance));
                if (this.cbSameType.Checked)
                {
                    if (this.ReferenceElement != null)
                    {
                        foreach (Element elem in fec.ToElements())
                        {
                            // The family is matched by name, as in the linked branches below,
                            // since a reference picked from a link has ids from another document.
                            if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.FamilyName.Equals(this.ReferenceElement.Symbol.FamilyName))
                                allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                        }
                    }
                    else
                    {
                        lTypeWarning.Text = VelvaTro.PleaseSelectReferenceElement;
                        lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                        Prepare(tpType, TabPageState.Warning);
                        return;
                    }
                }
                else
                {
                    foreach (Element elem in fec.ToElements())
                    {
                        // Outside same-family mode, every type of a placed instance whose family
                        // has a category qualifies.
                        if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                            allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                    }
                }
                Prepare(tpType, TabPageState.Ready);
            }
            else if (GetAllLinkedDocuments().Count > 1)
            {
                if (this.lcbpLinkedModels.SelectedItems.Count > 0)
                {
                    // With several links the same-family check sits inside the loop, so a missing
                    // reference exits on the first document with a warning.
                    foreach (var selectedDoc in this.lcbpLinkedModels.SelectedItems)
                    {
                        FilteredElementCollector fec = new FilteredElementCollector((Document)selectedDoc).OfClass(typeof(FamilyInstance));
                        if (this.cbSameType.Checked)
                        {
                            if (this.ReferenceElement != null)
                            {
                                foreach (Element elem in fec.ToElements())
                                {
                                    if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.FamilyName.Equals(this.ReferenceElement.Symbol.FamilyName))
                                        allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                                }
                            }
                            else
                            {
                                lTypeWarning.Text = VelvaTro.PleaseSelectReferenceElement;
                                lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                                Prepare(tpType, TabPageState.Warning);
                                return;
                            }
                        }
                        else
                        {
                            foreach (Element elem in fec.ToElements())
                            {
                                if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                                    allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                            }
                        }                                                
                    }
                    Prepare(tpType, TabPageState.Ready);
                }
                else
                {
                    lTypeWarning.Text = VelvaTro.PleaseSelectRevitLinkToActivateThisFilter;
                    lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                    Prepare(tpType, TabPageState.Warning);
                    return;
                }
            }
            else if (GetAllLinkedDocuments().Count == 1)
            {
                FilteredElementCollector fec = new FilteredElementCollector(GetAllLinkedDocuments()[0]).OfClass(typeof(FamilyInstance));
                if (this.cbSameType.Checked)
                {
                    if (this.ReferenceElement != null)
                    {
                        foreach (Element elem in fec.ToElements())
                        {
                            if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.FamilyName.Equals(this.ReferenceElement.Symbol.FamilyName))
                                allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                        }
                    }
                    else
                    {
                        lTypeWarning.Text = VelvaTro.PleaseSelectReferenceElement;
                        lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                        Prepare(tpType, TabPageState.Warning);
                        return;
                    }
                }
                else
                {
                    foreach (Element elem in fec.ToElements())
                    {
                        if (elem != null && elem is FamilyInstance && (elem as FamilyInstance).Symbol != null && (elem as FamilyInstance).Symbol.Family != null && (elem as FamilyInstance).Symbol.Family.FamilyCategory != null)
                            allFamilySymbols.Add((elem as FamilyInstance).Symbol);
                    }
                }
                Prepare(tpType, TabPageState.Ready);
            }
            else
            {
                lTypeWarning.Text = VelvaTro.ThereIsNoLinkedModelInThisProject;
                lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, 0);
                Prepare(tpType, TabPageState.Warning);
                return;
            }

            List<FamilySymbol> filteredAndFamilyFilteredFamilySymbols;
            // The family filter takes precedence because the family list it draws from was already
            // narrowed by category.
            if (this.cbActivateFamily.Checked)
            {
                filteredAndFamilyFilteredFamilySymbols = FilterFamilySymbolsByFamily(GetDistinctFamilySymbols(allFamilySymbols));
            }
            else if (this.cbActivateCategory.Checked)
            {
                filteredAndFamilyFilteredFamilySymbols = FilterFamilySymbolsByCategory(GetDistinctFamilySymbols(allFamilySymbols));
            }
            else
            {
                filteredAndFamilyFilteredFamilySymbols = GetDistinctFamilySymbols(allFamilySymbols);
            }

            try
            {
                // Sorted by three keys: category name, family name, then type name.
                filteredAndFamilyFilteredFamilySymbols = filteredAndFamilyFilteredFamilySymbols.OrderBy(fs => fs.Family.FamilyCategory.Name).ThenBy(fs => fs.FamilyName).ThenBy(fs => fs.Name).ToList();
            }
            catch (Exception) { }

            foreach (FamilySymbol fs in filteredAndFamilyFilteredFamilySymbols)
            {
                this.lcbpType.AddItem(new ListCheckBox(fs));
            }
            this.lNumAvaiTypes.Text = string.Format(VelvaTro.NumberOfAvailableTypes, this.lcbpType.Items.Count);
        }

        /// <summary>
        /// Host mode compares Ids. Across links a type counts as equal only when both its name and
        /// its family name match. Example: type 900x2100 in families Door A and Door B stays as two
        /// entries, while Door A 900x2100 from two links becomes one.
        /// </summary>
        private List<FamilySymbol> GetDistinctFamilySymbols(List<FamilySymbol> familySymbols)
        {
            var distinctFamilySymbols = new List<FamilySymbol>();
            foreach (var revitNewFamilySymbol in familySymbols)
            {
                if (distinctFamilySymbols.Count < 1)
                {
                    distinctFamilySymbols.Add(revitNewFamilySymbol);
                }
                else
                {
                    bool nextRevitNewFamilySymbol = false;
                    foreach (var distinctFamilySymbol in distinctFamilySymbols)
                    {
                        if (this.rbTarRevit.Checked)
                        {
                            if (revitNewFamilySymbol.Id.Equals(distinctFamilySymbol.Id))
                            {
                                nextRevitNewFamilySymbol = true;
                                break;
                            }
                        }
                        else
                        {
                            if (revitNewFamilySymbol.Name.Equals(distinctFamilySymbol.Name) && revitNewFamilySymbol.FamilyName.Equals(distinctFamilySymbol.FamilyName))
                            {
                                nextRevitNewFamilySymbol = true;
                                break;
                            }
                        }
                    }
                    if (!nextRevitNewFamilySymbol) distinctFamilySymbols.Add(revitNewFamilySymbol);
                }
            }
            return distinctFamilySymbols;
        }
        
        /// <summary>
        /// Same matching and filter-off rule as FilterFamiliesByCategory, applied to each type's
        /// own category.
        /// </summary>
        private List<FamilySymbol> FilterFamilySymbolsByCategory(List<FamilySymbol> distinctFamilySymbols)
        {
            var filteredFams = new List<FamilySymbol>();
            if (this.cbActivateCategory.Checked)
            {
                if (this.lcbpCategory.SelectedItems.Count > 0)
                {
                    foreach (var aFS in distinctFamilySymbols)
                    {
                        foreach (Category selectedCat in this.lcbpCategory.SelectedItems)
                        {
                            if (this.rbTarRevit.Checked)
                            {
                                if (aFS.Category.Id.Equals(selectedCat.Id))
                                {
                                    filteredFams.Add(aFS);
                                    break;
                                }
                            }
                            else
                            {
                                if (aFS.Category.Name.Equals(selectedCat.Name))
                                {
                                    filteredFams.Add(aFS);
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            else filteredFams = distinctFamilySymbols;
            return filteredFams;
        }

        /// <summary>
        /// Keeps types whose family matches any ticked family, by Id in host mode and by family
        /// name for links; with the filter off it returns the input list itself.
        /// </summary>
        private List<FamilySymbol> FilterFamilySymbolsByFamily(List<FamilySymbol> distinctFamilySymbols)
        {
            var filteredFams = new List<FamilySymbol>();
            if (this.cbActivateFamily.Checked)
            {
                if (this.lcbpFamily.SelectedItems.Count > 0)
                {
                    foreach (var aFS in distinctFamilySymbols)
                    {
                        foreach (Family selectedFam in this.lcbpFamily.SelectedItems)
                        {
                            if (this.rbTarRevit.Checked)
                            {
                                if (aFS.Family.Id.Equals(selectedFam.Id))
                                {
                                    filteredFams.Add(aFS);
                                    break;
                                }
                            }
                            else
                            {
                                if (aFS.Family.Name.Equals(selectedFam.Name))
                                {
                                    filteredFams.Add(aFS);
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            else filteredFams = distinctFamilySymbols;
            return filteredFams;
        }

        /// <summary>
        /// Collects Level elements from the same source documents as the other filters, with no
        /// category or family narrowing.
        /// </summary>
        private void SetUpLevelFilter()
        {
            if (this.rbManual.Checked)
            {
                lLevelWarning.Text = VelvaTro.AutomaticSelectionModeIsDeactivated;
                Prepare(tpLevel, TabPageState.Warning);
                return;
            }

            var allLevels = new List<Level>();

            if (this.rbTarRevit.Checked)
            {
                IList<Element> allLevelsInRevitModels = new FilteredElementCollector(Document).OfClass(typeof(Level)).ToElements();

                foreach (Element elem in allLevelsInRevitModels)
                {
                    if (elem != null && elem is Level)
                        allLevels.Add((elem as Level));
                }
                Prepare(tpLevel, TabPageState.Ready);
            }
            else if (GetAllLinkedDocuments().Count > 1)
            {
                if (this.lcbpLinkedModels.SelectedItems.Count > 0)
                {
                    foreach (var selectedDoc in this.lcbpLinkedModels.SelectedItems)
                    {
                        IList<Element> allElementsInLinkedModel = new FilteredElementCollector((Document)selectedDoc).OfClass(typeof(Level)).ToElements();

                        foreach (Element elem in allElementsInLinkedModel)
                        {
                            if (elem != null && elem is Level)
                                allLevels.Add((elem as Level));
                        }
                    }
                    Prepare(tpLevel, TabPageState.Ready);
                }
                else
                {
                    lLevelWarning.Text = VelvaTro.PleaseSelectRevitLinkToActivateThisFilter;
                    lNumAvaiLevels.Text = string.Format(VelvaTro.NumberOfAvailableLevels, 0);
                    Prepare(tpLevel, TabPageState.Warning);
                    return;
                }
            }
            else if (GetAllLinkedDocuments().Count == 1)
            {
                IList<Element> allElementsInLinkedModel = new FilteredElementCollector(GetAllLinkedDocuments()[0]).OfClass(typeof(Level)).ToElements();

                foreach (Element elem in allElementsInLinkedModel)
                {
                    if (elem != null && elem is Level)
                        allLevels.Add((elem as Level));
                }
                Prepare(tpLevel, TabPageState.Ready);
            }
            else
            {
                lLevelWarning.Text = VelvaTro.ThereIsNoLinkedModelInThisProject;
                lNumAvaiLevels.Text = string.Format(VelvaTro.NumberOfAvailableLevels, 0);
                Prepare(tpLevel, TabPageState.Warning);
                return;
            }
            var filteredLevels = GetDistinctLevels(allLevels);

            try
            {
                // Levels sort bottom-up by Elevation; equal elevations fall back to name order.
                filteredLevels = filteredLevels.OrderBy(l => l.Elevation).ThenBy(l => l.Name).ToList();
            }
            catch (Exception) { }

            foreach (var level in filteredLevels)
            {
                this.lcbpLevel.AddItem(new ListCheckBox(level));
            }
            this.lNumAvaiLevels.Text = string.Format(VelvaTro.NumberOfAvailableLevels, this.lcbpLevel.Items.Count);
        }

        /// <summary>
        /// Across links, two levels are equal when their names match and their elevations differ by
        /// less than the application's VertexTolerance. Example: Level 1 at 0.0 in two links gives
        /// one entry, while Level 1 at 0.0 and Level 1 at 3.0 give two.
        /// </summary>
        private List<Level> GetDistinctLevels(List<Level> levels)
        {
            var distinctLevels = new List<Level>();
            foreach (var revitNewLevel in levels)
            {
                if (distinctLevels.Count < 1)
                {
                    distinctLevels.Add(revitNewLevel);
                }
                else
                {
                    bool nextRevitNewLevel = false;
                    foreach (var distinctLevel in distinctLevels)
                    {
                        if (this.rbTarRevit.Checked)
                        {
                            if (revitNewLevel.Id.Equals(distinctLevel.Id))
                            {
                                nextRevitNewLevel = true;
                                break;
                            }
                        }
                        else
                        {
                            if (revitNewLevel.Name.Equals(distinctLevel.Name) && System.Math.Abs(revitNewLevel.Elevation - distinctLevel.Elevation) < Document.Application.VertexTolerance)
                            {
                                nextRevitNewLevel = true;
                                break;
                            }
                        }
                    }
                    if (!nextRevitNewLevel) distinctLevels.Add(revitNewLevel);
                }
            }
            return distinctLevels;
        }

        /// <summary>
        /// Manual mode only mirrors the target group's enabled state. Automatic mode walks the
        /// visible tabs, skips linked models, and finds on each page its activate box and list
        /// panel. The button is enabled when at least one filter is on and every active filter has
        /// a ticked item. Example: category on with two ticked and level off enables it; level on
        /// with none ticked disables it.
        /// </summary>
        private void ActivateSelectTargetButton()
        {
            if (this.rbManual.Checked)
            {
                this.bSelectTargets.Enabled = gbTargetElements.Enabled ? true : false;
                return;
            }

            bool allDeactivated = true;
            bool noOtherEmptyFilter = true;

            if (this.tcFilters.TabPages.Count > 0)
            {
                int count = 0;
                do
                {
                    CheckBox cbControl = null;
                    ListCheckBoxPanel lcbpControl = null;

                    // The linked-models page holds no activate box, so without this skip it would
                    // reach the error branch below.
                    if (this.tcFilters.TabPages[count].Name.Equals(this.tpLinkedModels.Name)) //dont handle filter of linked models, would break!
                    {
                        count++;
                        continue;
                    }

                    foreach (Control c in this.tcFilters.TabPages[count].Controls)
                    {
                        // The activate box is found by its name containing cbActivate, so renaming
                        // those boxes breaks this lookup.
                        if ((c is CheckBox) && c.Name.Contains("cbActivate"))
                        {
                            cbControl = c as CheckBox;
                        }
                        else if (c is ListCheckBoxPanel)
                        {
                            lcbpControl = c as ListCheckBoxPanel;
                        }
                    }
                    if (cbControl != null && lcbpControl != null)
                    {
                        allDeactivated &= !cbControl.Checked;
                        // An active filter passes only with a ticked item; an inactive filter
                        // always passes.
                        noOtherEmptyFilter &= (cbControl.Checked && (lcbpControl.SelectedItems.Count > 0)) || !cbControl.Checked;
                    }
                    else
                    {
                        MessageBox.Show(string.Format(VelvaTro.ErrorHandleEnableConditionOfSelTarElem, this.tcFilters.TabPages[count].Text), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    count++;
                } while (count < this.tcFilters.TabPages.Count && noOtherEmptyFilter);

                // An early exit leaves noOtherEmptyFilter false, so the button ends disabled
                // whatever the later tabs hold.
                this.bSelectTargets.Enabled = !allDeactivated && noOtherEmptyFilter;
            }
            else this.bSelectTargets.Enabled = false;
        }        

        /// <summary>
        /// Scans every document open in the application, keeps those with IsLinked set and sorts
        /// them by title. The list is rebuilt on each call, so methods that call it several times
        /// rescan each time.
        /// </summary>
        private List<Document> GetAllLinkedDocuments()
        {
            var linkedDocuments = new List<Document>();

            foreach (Document doc in Document.Application.Documents)
            {
                if (doc.IsLinked) linkedDocuments.Add(doc);
            }

            try
            {
                // Title order keeps the linked-models list stable between rebuilds; a failed sort
                // keeps scan order.
                linkedDocuments = linkedDocuments.OrderBy(doc => doc.Title).ToList();
            }
            catch (Exception) { }

            return linkedDocuments;
        }

        /// <summary>
        /// Casts every control in the panel to T, so the panel must contain only T; the result is a
        /// new list.
        /// </summary>
        private List<T> GetCheckedControls< T >(FlowLayoutPanel flowLayoutPanel) where T : CheckBox
        {
            var selectedControls = new List<T>();
            foreach (T control in flowLayoutPanel.Controls)
            {
                if (control.Checked) selectedControls.Add(control);
            }
            return selectedControls;
        }

        /// <summary>
        /// Replaces the designer's built-in German texts with VelvaTro resource strings, then
        /// resets the reference and details labels to dashes and all counts to 0; it must run after
        /// InitializeComponent.
        /// </summary>
        private void SetControlsTextes()
        {            
            this.gbTemplate.Text = VelvaTro.Template;
            this.gbTemplateElements.Text = VelvaTro.TemplateElements;
            this.gbTemplatesRef.Text = VelvaTro.TemplatesReference;

            this.gbRefElementPosition.Text = VelvaTro.PositionOfElement;
            this.gbReferencesOfCopies.Text = VelvaTro.ReferencesOfCopies;
            this.gbTarElementPosition.Text = VelvaTro.PositionOfElement;
            this.gbSelectionType.Text = VelvaTro.SelectionMode;
            this.gbAutoSelectionFilter.Text = VelvaTro.AutomaticSelectionFilter;
            this.gbTargetElements.Text = VelvaTro.ReferenceElements;
            this.gbSelectedElement.Text = VelvaTro.SelectedElement;
            this.gbPlacementSettings.Text = VelvaTro.PlacementSettings;
                            
            this.bSelectReference.Text = VelvaTro.SelectReferenceElement;
            this.bSelectDependents.Text = VelvaTro.SelectElements;
            this.bSelectTargets.Text = VelvaTro.SelectElements;
            this.bShowDependent.Text = VelvaTro.ShowInModel;
            this.bShowTarget.Text = VelvaTro.ShowInModel;
            this.bRemoveDependent.Text = VelvaTro.RemoveElement;
            this.bRemoveAllDependents.Text = VelvaTro.RemoveAllElements;
            this.bRemoveTarget.Text = VelvaTro.RemoveElement;
            this.bRemoveAllTargets.Text = VelvaTro.RemoveAllElements;
            this.bPlaceCopies.Text = VelvaTro.PlaceCopies;
            this.bClose.Text = VelvaTro.Close;
            this.rbRefRevit.Text = VelvaTro.RevitModel;
            this.rbRefLink.Text = VelvaTro.RevitLink;
            this.rbTarRevit.Text = VelvaTro.RevitModel;
            this.rbTarLink.Text = VelvaTro.RevitLink;
            this.rbAutomatic.Text = VelvaTro.Automatic;
            this.rbManual.Text = VelvaTro.Manual;
            this.cbSameType.Text = VelvaTro.SameFamilyAsTemplatesReference;
            this.cbActivateCategory.Text = VelvaTro.ActivateThisFilter;
            this.cbActivateFamily.Text = VelvaTro.ActivateThisFilter;
            this.cbActivateType.Text = VelvaTro.ActivateThisFilter;
            this.cbActivateLevel.Text = VelvaTro.ActivateThisFilter;
            this.cbMirrorPosition.Text = VelvaTro.MirrorPositionOfCopies;
            this.cbFlip.Text = VelvaTro.FlipCopies;

            this.tpLinkedModels.Text = VelvaTro.LinkedModels;
            this.tpCategory.Text = VelvaTro.Category;
            this.tpFamily.Text = VelvaTro.Family;
            this.tpType.Text = VelvaTro.Type;
            this.tpLevel.Text = VelvaTro.Level;
            this.tpRoom.Text = VelvaTro.Room;
            this.tpPhase.Text = VelvaTro.Phase;
            this.lLinkedModelInfo.Text = VelvaTro.PleaseSelectLinkedModels;
            
            ResetReferenceElementLabels();
            lNumSelectedDepElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, 0);
            lNumSelectedTarElem.Text = string.Format(VelvaTro.NumberOfSelectedElements, 0);
            ResetSelectedElementsLabels();
            ResetLabelsOfAutomaticSelectionFilters();
        }

        #region Designer

        /// <summary>
        /// InitializeComponent never assigns this container, so it stays null.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.GroupBox gbTemplate;
        private System.Windows.Forms.GroupBox gbReferencesOfCopies;
        private System.Windows.Forms.GroupBox gbSelectedElement;
        private System.Windows.Forms.GroupBox gbRefElementPosition;
        private System.Windows.Forms.GroupBox gbTarElementPosition;
        private System.Windows.Forms.GroupBox gbTemplatesRef;
        private System.Windows.Forms.GroupBox gbTemplateElements;
        private System.Windows.Forms.GroupBox gbTargetElements;
        private System.Windows.Forms.GroupBox gbAutoSelectionFilter;
        private System.Windows.Forms.GroupBox gbSelectionType;
        private System.Windows.Forms.RadioButton rbRefLink;
        private System.Windows.Forms.RadioButton rbRefRevit;
        private System.Windows.Forms.RadioButton rbTarLink;
        private System.Windows.Forms.RadioButton rbTarRevit;
        private System.Windows.Forms.PictureBox pBoxRef;
        private System.Windows.Forms.PictureBox pBoxWarning;
        private System.Windows.Forms.Button bSelectDependents;
        private System.Windows.Forms.Button bShowDependent;
        private System.Windows.Forms.Button bRemoveDependent;
        private System.Windows.Forms.Button bRemoveAllDependents;
        private System.Windows.Forms.Button bSelectReference;
        private System.Windows.Forms.Button bSelectTargets;
        private System.Windows.Forms.Button bShowTarget;
        private System.Windows.Forms.Button bRemoveTarget;
        private System.Windows.Forms.Button bRemoveAllTargets;
        private System.Windows.Forms.Button bPlaceCopies;
        private System.Windows.Forms.Button bClose;
        private System.Windows.Forms.RadioButton rbManual;
        private System.Windows.Forms.RadioButton rbAutomatic;
        private System.Windows.Forms.FlowLayoutPanel flpDependent;
        private System.Windows.Forms.FlowLayoutPanel flpTarget;
        private System.Windows.Forms.TableLayoutPanel tlpBase;
        private System.Windows.Forms.TableLayoutPanel tlpSelectedElement;
        private System.Windows.Forms.TableLayoutPanel tlpInstancesRef;
        private System.Windows.Forms.TableLayoutPanel tlpTarButtons;
        private System.Windows.Forms.TableLayoutPanel tlpDepButtons;
        private System.Windows.Forms.CheckBox cbSameType;
        private System.Windows.Forms.CheckBox cbActivateCategory;
        private System.Windows.Forms.CheckBox cbActivateFamily;
        private System.Windows.Forms.CheckBox cbActivateType;
        private System.Windows.Forms.CheckBox cbActivateLevel;
        private ListCheckBoxPanel lcbpLinkedModels;
        private ListCheckBoxPanel lcbpCategory;
        private ListCheckBoxPanel lcbpFamily;
        private ListCheckBoxPanel lcbpType;
        private ListCheckBoxPanel lcbpLevel;
        private System.Windows.Forms.Label lNumSelectedTarElem;
        private System.Windows.Forms.Label lNumSelectedDepElem;
        private System.Windows.Forms.Label lRefFamily;
        private System.Windows.Forms.Label lRefType;
        private System.Windows.Forms.Label lRefCategory;
        private System.Windows.Forms.Label lCategory;
        private System.Windows.Forms.Label lFamily;
        private System.Windows.Forms.Label lType;
        private System.Windows.Forms.Label lLevel;
        private System.Windows.Forms.Label lNumAvaiCategories;
        private System.Windows.Forms.Label lNumSelFamilies;
        private System.Windows.Forms.Label lNumSelTypes;
        private System.Windows.Forms.Label lNumSelLevels;
        private System.Windows.Forms.Label lNumSelCategories;
        private System.Windows.Forms.Label lNumAvaiFamilies;
        private System.Windows.Forms.Label lNumAvaiTypes;
        private System.Windows.Forms.Label lNumAvaiLevels;
        private System.Windows.Forms.Label lCategoryWarning;
        private System.Windows.Forms.Label lFamilyWarning;
        private System.Windows.Forms.Label lTypeWarning;
        private System.Windows.Forms.Label lLevelWarning;
        private System.Windows.Forms.CheckBox cbFlip;
        private System.Windows.Forms.CheckBox cbMirrorPosition;
        private System.Windows.Forms.GroupBox gbPlacementSettings;
        private System.Windows.Forms.TabControl tcFilters;
        private System.Windows.Forms.TabPage tpLinkedModels;
        private System.Windows.Forms.TabPage tpCategory;
        private System.Windows.Forms.TabPage tpFamily;
        private System.Windows.Forms.TabPage tpType;
        private System.Windows.Forms.TabPage tpLevel;
        private System.Windows.Forms.TabPage tpRoom;
        private System.Windows.Forms.TabPage tpPhase;
        private System.Windows.Forms.Label lLinkedModelInfo;

        /// <summary>
        /// Disposes the designer container when one exists, then lets base.Dispose release the form
        /// and its child controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the control tree. A three-column base table holds the template group on the left,
        /// the target and placement groups in the upper middle and right, and the details panel
        /// with the place and close buttons below. The show and remove buttons, the place button,
        /// and the target and filter groups start disabled, and filter count labels start hidden.
        /// tpRoom and tpPhase are created empty.
        /// </summary>
        private void InitializeComponent()
        {
            this.gbTemplate = new System.Windows.Forms.GroupBox();
            this.gbTemplatesRef = new System.Windows.Forms.GroupBox();
            this.pBoxRef = new System.Windows.Forms.PictureBox();
            this.lRefFamily = new System.Windows.Forms.Label();
            this.lRefType = new System.Windows.Forms.Label();
            this.lRefCategory = new System.Windows.Forms.Label();
            this.bSelectReference = new System.Windows.Forms.Button();
            this.gbRefElementPosition = new System.Windows.Forms.GroupBox();
            this.rbRefLink = new System.Windows.Forms.RadioButton();
            this.rbRefRevit = new System.Windows.Forms.RadioButton();
            this.gbTemplateElements = new System.Windows.Forms.GroupBox();
            this.flpDependent = new System.Windows.Forms.FlowLayoutPanel();
            this.lNumSelectedDepElem = new System.Windows.Forms.Label();
            this.tlpDepButtons = new System.Windows.Forms.TableLayoutPanel();
            this.bRemoveDependent = new System.Windows.Forms.Button();
            this.bRemoveAllDependents = new System.Windows.Forms.Button();
            this.bSelectDependents = new System.Windows.Forms.Button();
            this.bShowDependent = new System.Windows.Forms.Button();
            this.gbSelectionType = new System.Windows.Forms.GroupBox();
            this.pBoxWarning = new System.Windows.Forms.PictureBox();
            this.cbSameType = new System.Windows.Forms.CheckBox();
            this.rbManual = new System.Windows.Forms.RadioButton();
            this.rbAutomatic = new System.Windows.Forms.RadioButton();
            this.gbTargetElements = new System.Windows.Forms.GroupBox();
            this.flpTarget = new System.Windows.Forms.FlowLayoutPanel();
            this.lNumSelectedTarElem = new System.Windows.Forms.Label();
            this.tlpTarButtons = new System.Windows.Forms.TableLayoutPanel();
            this.bRemoveTarget = new System.Windows.Forms.Button();
            this.bRemoveAllTargets = new System.Windows.Forms.Button();
            this.bSelectTargets = new System.Windows.Forms.Button();
            this.bShowTarget = new System.Windows.Forms.Button();
            this.gbSelectedElement = new System.Windows.Forms.GroupBox();
            this.tlpSelectedElement = new System.Windows.Forms.TableLayoutPanel();
            this.lFamily = new System.Windows.Forms.Label();
            this.lType = new System.Windows.Forms.Label();
            this.lCategory = new System.Windows.Forms.Label();
            this.lLevel = new System.Windows.Forms.Label();
            this.gbPlacementSettings = new System.Windows.Forms.GroupBox();
            this.cbFlip = new System.Windows.Forms.CheckBox();
            this.cbMirrorPosition = new System.Windows.Forms.CheckBox();
            this.gbReferencesOfCopies = new System.Windows.Forms.GroupBox();
            this.tlpInstancesRef = new System.Windows.Forms.TableLayoutPanel();
            this.gbAutoSelectionFilter = new System.Windows.Forms.GroupBox();
            this.tcFilters = new System.Windows.Forms.TabControl();
            this.tpLinkedModels = new System.Windows.Forms.TabPage();
            this.lLinkedModelInfo = new System.Windows.Forms.Label();
            this.lcbpLinkedModels = new ListCheckBoxPanel();
            this.tpCategory = new System.Windows.Forms.TabPage();
            this.cbActivateCategory = new System.Windows.Forms.CheckBox();
            this.lNumAvaiCategories = new System.Windows.Forms.Label();
            this.lNumSelCategories = new System.Windows.Forms.Label();
            this.lcbpCategory = new ListCheckBoxPanel();
            this.lCategoryWarning = new System.Windows.Forms.Label();
            this.tpFamily = new System.Windows.Forms.TabPage();
            this.cbActivateFamily = new System.Windows.Forms.CheckBox();
            this.lNumAvaiFamilies = new System.Windows.Forms.Label();
            this.lNumSelFamilies = new System.Windows.Forms.Label();
            this.lcbpFamily = new ListCheckBoxPanel();
            this.lFamilyWarning = new System.Windows.Forms.Label();
            this.tpType = new System.Windows.Forms.TabPage();
            this.cbActivateType = new System.Windows.Forms.CheckBox();
            this.lNumAvaiTypes = new System.Windows.Forms.Label();
            this.lNumSelTypes = new System.Windows.Forms.Label();
            this.lcbpType = new ListCheckBoxPanel();
            this.lTypeWarning = new System.Windows.Forms.Label();
            this.tpLevel = new System.Windows.Forms.TabPage();
            this.lNumAvaiLevels = new System.Windows.Forms.Label();
            this.lNumSelLevels = new System.Windows.Forms.Label();
            this.cbActivateLevel = new System.Windows.Forms.CheckBox();
            this.lLevelWarning = new System.Windows.Forms.Label();
            this.lcbpLevel = new ListCheckBoxPanel();
            this.tpRoom = new System.Windows.Forms.TabPage();
            this.tpPhase = new System.Windows.Forms.TabPage();
            this.gbTarElementPosition = new System.Windows.Forms.GroupBox();
            this.rbTarLink = new System.Windows.Forms.RadioButton();
            this.rbTarRevit = new System.Windows.Forms.RadioButton();
            this.tlpBase = new System.Windows.Forms.TableLayoutPanel();
            this.bClose = new System.Windows.Forms.Button();
            this.bPlaceCopies = new System.Windows.Forms.Button();
            this.gbTemplate.SuspendLayout();
            this.gbTemplatesRef.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pBoxRef)).BeginInit();
            this.gbRefElementPosition.SuspendLayout();
            this.gbTemplateElements.SuspendLayout();
            this.tlpDepButtons.SuspendLayout();
            this.gbSelectionType.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pBoxWarning)).BeginInit();
            this.gbTargetElements.SuspendLayout();
            this.tlpTarButtons.SuspendLayout();
            this.gbSelectedElement.SuspendLayout();
            this.tlpSelectedElement.SuspendLayout();
            this.gbPlacementSettings.SuspendLayout();
            this.gbReferencesOfCopies.SuspendLayout();
            this.tlpInstancesRef.SuspendLayout();
            this.gbAutoSelectionFilter.SuspendLayout();
            this.tcFilters.SuspendLayout();
            this.tpLinkedModels.SuspendLayout();
            this.tpCategory.SuspendLayout();
            this.tpFamily.SuspendLayout();
            this.tpType.SuspendLayout();
            this.tpLevel.SuspendLayout();
            this.gbTarElementPosition.SuspendLayout();
            this.tlpBase.SuspendLayout();
            this.SuspendLayout();
            // 
            // gbTemplate
            // 
            this.gbTemplate.Controls.Add(this.gbTemplatesRef);
            this.gbTemplate.Controls.Add(this.gbTemplateElements);
            this.gbTemplate.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbTemplate.Location = new System.Drawing.Point(3, 3);
            this.gbTemplate.MinimumSize = new System.Drawing.Size(322, 391);
            this.gbTemplate.Name = "gbTemplate";
            this.tlpBase.SetRowSpan(this.gbTemplate, 4);
            this.gbTemplate.Size = new System.Drawing.Size(322, 456);
            this.gbTemplate.TabIndex = 0;
            this.gbTemplate.TabStop = false;
            this.gbTemplate.Text = "Vorlage";
            // 
            // gbTemplatesRef
            // 
            this.gbTemplatesRef.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.gbTemplatesRef.Controls.Add(this.pBoxRef);
            this.gbTemplatesRef.Controls.Add(this.lRefFamily);
            this.gbTemplatesRef.Controls.Add(this.lRefType);
            this.gbTemplatesRef.Controls.Add(this.lRefCategory);
            this.gbTemplatesRef.Controls.Add(this.bSelectReference);
            this.gbTemplatesRef.Controls.Add(this.gbRefElementPosition);
            this.gbTemplatesRef.Location = new System.Drawing.Point(6, 279);
            this.gbTemplatesRef.MinimumSize = new System.Drawing.Size(310, 171);
            this.gbTemplatesRef.Name = "gbTemplatesRef";
            this.gbTemplatesRef.Size = new System.Drawing.Size(310, 171);
            this.gbTemplatesRef.TabIndex = 1;
            this.gbTemplatesRef.TabStop = false;
            this.gbTemplatesRef.Text = "Referenz der Vorlage";
            // 
            // pBoxRef
            // 
            this.pBoxRef.InitialImage = null;
            this.pBoxRef.Location = new System.Drawing.Point(6, 67);
            this.pBoxRef.Name = "pBoxRef";
            this.pBoxRef.Size = new System.Drawing.Size(64, 64);
            this.pBoxRef.TabIndex = 5;
            this.pBoxRef.TabStop = false;
            // 
            // lRefFamily
            // 
            this.lRefFamily.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefFamily.Location = new System.Drawing.Point(76, 92);
            this.lRefFamily.Name = "lRefFamily";
            this.lRefFamily.Size = new System.Drawing.Size(228, 13);
            this.lRefFamily.TabIndex = 2;
            this.lRefFamily.Text = "Familie: -";
            this.lRefFamily.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lRefType
            // 
            this.lRefType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefType.Location = new System.Drawing.Point(76, 111);
            this.lRefType.Name = "lRefType";
            this.lRefType.Size = new System.Drawing.Size(228, 13);
            this.lRefType.TabIndex = 3;
            this.lRefType.Text = "Typ: -";
            this.lRefType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lRefCategory
            // 
            this.lRefCategory.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefCategory.Location = new System.Drawing.Point(76, 73);
            this.lRefCategory.Name = "lRefCategory";
            this.lRefCategory.Size = new System.Drawing.Size(228, 13);
            this.lRefCategory.TabIndex = 1;
            this.lRefCategory.Text = "Kategorie: -";
            this.lRefCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // bSelectReference
            // 
            this.bSelectReference.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.bSelectReference.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bSelectReference.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlLight;
            this.bSelectReference.FlatAppearance.BorderSize = 2;
            this.bSelectReference.Location = new System.Drawing.Point(70, 137);
            this.bSelectReference.Name = "bSelectReference";
            this.bSelectReference.Size = new System.Drawing.Size(170, 28);
            this.bSelectReference.TabIndex = 4;
            this.bSelectReference.Text = "Referenzelement auswählen";
            this.bSelectReference.UseVisualStyleBackColor = false;
            this.bSelectReference.Click += new System.EventHandler(this.bSelectReference_Click);
            // 
            // gbRefElementPosition
            // 
            this.gbRefElementPosition.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.gbRefElementPosition.Controls.Add(this.rbRefLink);
            this.gbRefElementPosition.Controls.Add(this.rbRefRevit);
            this.gbRefElementPosition.Location = new System.Drawing.Point(6, 19);
            this.gbRefElementPosition.Name = "gbRefElementPosition";
            this.gbRefElementPosition.Size = new System.Drawing.Size(298, 42);
            this.gbRefElementPosition.TabIndex = 0;
            this.gbRefElementPosition.TabStop = false;
            this.gbRefElementPosition.Text = "Position des Elements";
            // 
            // rbRefLink
            // 
            this.rbRefLink.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rbRefLink.AutoSize = true;
            this.rbRefLink.Location = new System.Drawing.Point(176, 19);
            this.rbRefLink.Name = "rbRefLink";
            this.rbRefLink.Size = new System.Drawing.Size(116, 17);
            this.rbRefLink.TabIndex = 1;
            this.rbRefLink.Text = "Verknüpftes Modell";
            this.rbRefLink.UseVisualStyleBackColor = true;
            this.rbRefLink.CheckedChanged += new System.EventHandler(this.rbRefLink_CheckedChanged);
            // 
            // rbRefRevit
            // 
            this.rbRefRevit.AutoSize = true;
            this.rbRefRevit.Location = new System.Drawing.Point(6, 19);
            this.rbRefRevit.Name = "rbRefRevit";
            this.rbRefRevit.Size = new System.Drawing.Size(84, 17);
            this.rbRefRevit.TabIndex = 0;
            this.rbRefRevit.Text = "Revit-Modell";
            this.rbRefRevit.UseVisualStyleBackColor = true;
            this.rbRefRevit.CheckedChanged += new System.EventHandler(this.rbRefRevit_CheckedChanged);
            // 
            // gbTemplateElements
            // 
            this.gbTemplateElements.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.gbTemplateElements.Controls.Add(this.flpDependent);
            this.gbTemplateElements.Controls.Add(this.lNumSelectedDepElem);
            this.gbTemplateElements.Controls.Add(this.tlpDepButtons);
            this.gbTemplateElements.Location = new System.Drawing.Point(6, 19);
            this.gbTemplateElements.MinimumSize = new System.Drawing.Size(310, 189);
            this.gbTemplateElements.Name = "gbTemplateElements";
            this.gbTemplateElements.Size = new System.Drawing.Size(310, 254);
            this.gbTemplateElements.TabIndex = 0;
            this.gbTemplateElements.TabStop = false;
            this.gbTemplateElements.Text = "Vorlageelemente";
            // 
            // flpDependent
            // 
            this.flpDependent.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.flpDependent.AutoScroll = true;
            this.flpDependent.BackColor = System.Drawing.SystemColors.Control;
            this.flpDependent.Location = new System.Drawing.Point(6, 39);
            this.flpDependent.MinimumSize = new System.Drawing.Size(298, 73);
            this.flpDependent.Name = "flpDependent";
            this.flpDependent.Size = new System.Drawing.Size(298, 138);
            this.flpDependent.TabIndex = 1;
            this.flpDependent.ControlAdded += new System.Windows.Forms.ControlEventHandler(this.flpDependent_ControlAdded);
            this.flpDependent.ControlRemoved += new System.Windows.Forms.ControlEventHandler(this.flpDependent_ControlRemoved);
            // 
            // lNumSelectedDepElem
            // 
            this.lNumSelectedDepElem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lNumSelectedDepElem.Location = new System.Drawing.Point(6, 19);
            this.lNumSelectedDepElem.Name = "lNumSelectedDepElem";
            this.lNumSelectedDepElem.Size = new System.Drawing.Size(298, 13);
            this.lNumSelectedDepElem.TabIndex = 0;
            this.lNumSelectedDepElem.Text = "Anzahl der ausgewählten Elemente: 0";
            // 
            // tlpDepButtons
            // 
            this.tlpDepButtons.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.tlpDepButtons.ColumnCount = 2;
            this.tlpDepButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpDepButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpDepButtons.Controls.Add(this.bRemoveDependent, 0, 1);
            this.tlpDepButtons.Controls.Add(this.bRemoveAllDependents, 1, 1);
            this.tlpDepButtons.Controls.Add(this.bSelectDependents, 0, 0);
            this.tlpDepButtons.Controls.Add(this.bShowDependent, 1, 0);
            this.tlpDepButtons.Location = new System.Drawing.Point(6, 183);
            this.tlpDepButtons.Margin = new System.Windows.Forms.Padding(3, 3, 3, 0);
            this.tlpDepButtons.Name = "tlpDepButtons";
            this.tlpDepButtons.RowCount = 2;
            this.tlpDepButtons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpDepButtons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpDepButtons.Size = new System.Drawing.Size(298, 68);
            this.tlpDepButtons.TabIndex = 2;
            // 
            // bRemoveDependent
            // 
            this.bRemoveDependent.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bRemoveDependent.Enabled = false;
            this.bRemoveDependent.Location = new System.Drawing.Point(7, 37);
            this.bRemoveDependent.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bRemoveDependent.Name = "bRemoveDependent";
            this.bRemoveDependent.Size = new System.Drawing.Size(135, 28);
            this.bRemoveDependent.TabIndex = 1;
            this.bRemoveDependent.Text = "Element entfernen";
            this.bRemoveDependent.UseVisualStyleBackColor = true;
            this.bRemoveDependent.Click += new System.EventHandler(this.bRemoveDependent_Click);
            // 
            // bRemoveAllDependents
            // 
            this.bRemoveAllDependents.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bRemoveAllDependents.Enabled = false;
            this.bRemoveAllDependents.Location = new System.Drawing.Point(156, 37);
            this.bRemoveAllDependents.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bRemoveAllDependents.Name = "bRemoveAllDependents";
            this.bRemoveAllDependents.Size = new System.Drawing.Size(135, 28);
            this.bRemoveAllDependents.TabIndex = 2;
            this.bRemoveAllDependents.Text = "Alle Elemente entfernen";
            this.bRemoveAllDependents.UseVisualStyleBackColor = true;
            this.bRemoveAllDependents.Click += new System.EventHandler(this.bRemoveAllDependents_Click);
            // 
            // bSelectDependents
            // 
            this.bSelectDependents.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bSelectDependents.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bSelectDependents.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlLight;
            this.bSelectDependents.FlatAppearance.BorderSize = 2;
            this.bSelectDependents.Location = new System.Drawing.Point(7, 3);
            this.bSelectDependents.Name = "bSelectDependents";
            this.bSelectDependents.Size = new System.Drawing.Size(135, 28);
            this.bSelectDependents.TabIndex = 0;
            this.bSelectDependents.Text = "Elemente auswählen";
            this.bSelectDependents.UseVisualStyleBackColor = false;
            this.bSelectDependents.Click += new System.EventHandler(this.bSelectDependents_Click);
            // 
            // bShowDependent
            // 
            this.bShowDependent.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bShowDependent.Enabled = false;
            this.bShowDependent.Location = new System.Drawing.Point(156, 3);
            this.bShowDependent.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bShowDependent.Name = "bShowDependent";
            this.bShowDependent.Size = new System.Drawing.Size(135, 28);
            this.bShowDependent.TabIndex = 3;
            this.bShowDependent.Text = "Im Modell anzeigen";
            this.bShowDependent.UseVisualStyleBackColor = true;
            this.bShowDependent.Click += new System.EventHandler(this.bShowDependent_Click);
            // 
            // gbSelectionType
            // 
            this.gbSelectionType.Controls.Add(this.pBoxWarning);
            this.gbSelectionType.Controls.Add(this.cbSameType);
            this.gbSelectionType.Controls.Add(this.rbManual);
            this.gbSelectionType.Controls.Add(this.rbAutomatic);
            this.gbSelectionType.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbSelectionType.Location = new System.Drawing.Point(324, 3);
            this.gbSelectionType.MinimumSize = new System.Drawing.Size(235, 65);
            this.gbSelectionType.Name = "gbSelectionType";
            this.gbSelectionType.Size = new System.Drawing.Size(315, 65);
            this.gbSelectionType.TabIndex = 5;
            this.gbSelectionType.TabStop = false;
            this.gbSelectionType.Text = "Auswahlart";
            // 
            // pBoxWarning
            // 
            this.pBoxWarning.Image = global::Referenced_Element_Planer.Properties.Resources.WarningSign;
            this.pBoxWarning.Location = new System.Drawing.Point(6, 42);
            this.pBoxWarning.Name = "pBoxWarning";
            this.pBoxWarning.Size = new System.Drawing.Size(15, 15);
            this.pBoxWarning.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pBoxWarning.TabIndex = 3;
            this.pBoxWarning.TabStop = false;
            // 
            // cbSameType
            // 
            this.cbSameType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.cbSameType.Location = new System.Drawing.Point(27, 42);
            this.cbSameType.Name = "cbSameType";
            this.cbSameType.Size = new System.Drawing.Size(282, 17);
            this.cbSameType.TabIndex = 2;
            this.cbSameType.Text = "Gleicher Typ wie die Vorlagereferenz";
            this.cbSameType.UseVisualStyleBackColor = true;
            this.cbSameType.CheckedChanged += new System.EventHandler(this.cbSameType_CheckedChanged);
            // 
            // rbManual
            // 
            this.rbManual.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rbManual.AutoSize = true;
            this.rbManual.Location = new System.Drawing.Point(247, 19);
            this.rbManual.Name = "rbManual";
            this.rbManual.Size = new System.Drawing.Size(62, 17);
            this.rbManual.TabIndex = 1;
            this.rbManual.Text = "Manuell";
            this.rbManual.UseVisualStyleBackColor = true;
            this.rbManual.CheckedChanged += new System.EventHandler(this.rbManual_CheckedChanged);
            // 
            // rbAutomatic
            // 
            this.rbAutomatic.AutoSize = true;
            this.rbAutomatic.Location = new System.Drawing.Point(6, 19);
            this.rbAutomatic.Name = "rbAutomatic";
            this.rbAutomatic.Size = new System.Drawing.Size(83, 17);
            this.rbAutomatic.TabIndex = 0;
            this.rbAutomatic.Text = "Automatisch";
            this.rbAutomatic.UseVisualStyleBackColor = true;
            this.rbAutomatic.CheckedChanged += new System.EventHandler(this.rbAutomatic_CheckedChanged);
            // 
            // gbTargetElements
            // 
            this.gbTargetElements.Controls.Add(this.flpTarget);
            this.gbTargetElements.Controls.Add(this.lNumSelectedTarElem);
            this.gbTargetElements.Controls.Add(this.tlpTarButtons);
            this.gbTargetElements.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbTargetElements.Enabled = false;
            this.gbTargetElements.Location = new System.Drawing.Point(324, 74);
            this.gbTargetElements.MinimumSize = new System.Drawing.Size(310, 189);
            this.gbTargetElements.Name = "gbTargetElements";
            this.gbTargetElements.Size = new System.Drawing.Size(315, 189);
            this.gbTargetElements.TabIndex = 3;
            this.gbTargetElements.TabStop = false;
            this.gbTargetElements.Text = "Referenzelemete";
            // 
            // flpTarget
            // 
            this.flpTarget.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.flpTarget.AutoScroll = true;
            this.flpTarget.BackColor = System.Drawing.SystemColors.Control;
            this.flpTarget.Location = new System.Drawing.Point(6, 39);
            this.flpTarget.MinimumSize = new System.Drawing.Size(298, 73);
            this.flpTarget.Name = "flpTarget";
            this.flpTarget.Size = new System.Drawing.Size(303, 73);
            this.flpTarget.TabIndex = 1;
            this.flpTarget.ControlAdded += new System.Windows.Forms.ControlEventHandler(this.flpTarget_ControlAdded);
            this.flpTarget.ControlRemoved += new System.Windows.Forms.ControlEventHandler(this.flpTarget_ControlRemoved);
            // 
            // lNumSelectedTarElem
            // 
            this.lNumSelectedTarElem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lNumSelectedTarElem.Location = new System.Drawing.Point(6, 19);
            this.lNumSelectedTarElem.Name = "lNumSelectedTarElem";
            this.lNumSelectedTarElem.Size = new System.Drawing.Size(303, 13);
            this.lNumSelectedTarElem.TabIndex = 0;
            this.lNumSelectedTarElem.Text = "Anzahl der ausgewählten Elemente: 0";
            // 
            // tlpTarButtons
            // 
            this.tlpTarButtons.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.tlpTarButtons.ColumnCount = 2;
            this.tlpTarButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpTarButtons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpTarButtons.Controls.Add(this.bRemoveTarget, 0, 1);
            this.tlpTarButtons.Controls.Add(this.bRemoveAllTargets, 1, 1);
            this.tlpTarButtons.Controls.Add(this.bSelectTargets, 0, 0);
            this.tlpTarButtons.Controls.Add(this.bShowTarget, 1, 0);
            this.tlpTarButtons.Location = new System.Drawing.Point(6, 118);
            this.tlpTarButtons.Margin = new System.Windows.Forms.Padding(3, 3, 3, 0);
            this.tlpTarButtons.Name = "tlpTarButtons";
            this.tlpTarButtons.RowCount = 2;
            this.tlpTarButtons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpTarButtons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpTarButtons.Size = new System.Drawing.Size(303, 68);
            this.tlpTarButtons.TabIndex = 2;
            // 
            // bRemoveTarget
            // 
            this.bRemoveTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bRemoveTarget.Enabled = false;
            this.bRemoveTarget.Location = new System.Drawing.Point(8, 37);
            this.bRemoveTarget.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bRemoveTarget.Name = "bRemoveTarget";
            this.bRemoveTarget.Size = new System.Drawing.Size(135, 28);
            this.bRemoveTarget.TabIndex = 1;
            this.bRemoveTarget.Text = "Element entfernen";
            this.bRemoveTarget.UseVisualStyleBackColor = true;
            this.bRemoveTarget.Click += new System.EventHandler(this.bRemoveTarget_Click);
            // 
            // bRemoveAllTargets
            // 
            this.bRemoveAllTargets.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bRemoveAllTargets.Enabled = false;
            this.bRemoveAllTargets.Location = new System.Drawing.Point(159, 37);
            this.bRemoveAllTargets.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bRemoveAllTargets.Name = "bRemoveAllTargets";
            this.bRemoveAllTargets.Size = new System.Drawing.Size(135, 28);
            this.bRemoveAllTargets.TabIndex = 2;
            this.bRemoveAllTargets.Text = "Alle Elemente entfernen";
            this.bRemoveAllTargets.UseVisualStyleBackColor = true;
            this.bRemoveAllTargets.Click += new System.EventHandler(this.bRemoveAllTargets_Click);
            // 
            // bSelectTargets
            // 
            this.bSelectTargets.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bSelectTargets.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bSelectTargets.FlatAppearance.BorderColor = System.Drawing.SystemColors.ControlLight;
            this.bSelectTargets.FlatAppearance.BorderSize = 2;
            this.bSelectTargets.Location = new System.Drawing.Point(8, 3);
            this.bSelectTargets.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bSelectTargets.Name = "bSelectTargets";
            this.bSelectTargets.Size = new System.Drawing.Size(135, 28);
            this.bSelectTargets.TabIndex = 0;
            this.bSelectTargets.Text = "Elemente auswählen";
            this.bSelectTargets.UseVisualStyleBackColor = false;
            this.bSelectTargets.Click += new System.EventHandler(this.bSelectTargets_Click);
            // 
            // bShowTarget
            // 
            this.bShowTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bShowTarget.Enabled = false;
            this.bShowTarget.Location = new System.Drawing.Point(159, 3);
            this.bShowTarget.Margin = new System.Windows.Forms.Padding(0, 3, 0, 3);
            this.bShowTarget.Name = "bShowTarget";
            this.bShowTarget.Size = new System.Drawing.Size(135, 28);
            this.bShowTarget.TabIndex = 3;
            this.bShowTarget.Text = "Im Modell anzeigen";
            this.bShowTarget.UseVisualStyleBackColor = true;
            this.bShowTarget.Click += new System.EventHandler(this.bShowTarget_Click);
            // 
            // gbSelectedElement
            // 
            this.gbSelectedElement.Controls.Add(this.tlpSelectedElement);
            this.gbSelectedElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbSelectedElement.Location = new System.Drawing.Point(331, 365);
            this.gbSelectedElement.MinimumSize = new System.Drawing.Size(350, 94);
            this.gbSelectedElement.Name = "gbSelectedElement";
            this.gbSelectedElement.Size = new System.Drawing.Size(466, 94);
            this.gbSelectedElement.TabIndex = 2;
            this.gbSelectedElement.TabStop = false;
            this.gbSelectedElement.Text = "Ausgewähltes Element";
            // 
            // tlpSelectedElement
            // 
            this.tlpSelectedElement.ColumnCount = 2;
            this.tlpSelectedElement.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpSelectedElement.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpSelectedElement.Controls.Add(this.lFamily, 0, 1);
            this.tlpSelectedElement.Controls.Add(this.lType, 0, 2);
            this.tlpSelectedElement.Controls.Add(this.lCategory, 0, 0);
            this.tlpSelectedElement.Controls.Add(this.lLevel, 1, 0);
            this.tlpSelectedElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpSelectedElement.Location = new System.Drawing.Point(3, 16);
            this.tlpSelectedElement.Margin = new System.Windows.Forms.Padding(0);
            this.tlpSelectedElement.MinimumSize = new System.Drawing.Size(344, 75);
            this.tlpSelectedElement.Name = "tlpSelectedElement";
            this.tlpSelectedElement.Padding = new System.Windows.Forms.Padding(0, 3, 0, 0);
            this.tlpSelectedElement.RowCount = 3;
            this.tlpSelectedElement.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpSelectedElement.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpSelectedElement.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpSelectedElement.Size = new System.Drawing.Size(460, 75);
            this.tlpSelectedElement.TabIndex = 0;
            // 
            // lFamily
            // 
            this.lFamily.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lFamily.AutoSize = true;
            this.tlpSelectedElement.SetColumnSpan(this.lFamily, 2);
            this.lFamily.Location = new System.Drawing.Point(3, 27);
            this.lFamily.Name = "lFamily";
            this.lFamily.Size = new System.Drawing.Size(454, 13);
            this.lFamily.TabIndex = 6;
            this.lFamily.Text = "Familie: -";
            this.lFamily.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lType
            // 
            this.lType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lType.AutoSize = true;
            this.tlpSelectedElement.SetColumnSpan(this.lType, 2);
            this.lType.Location = new System.Drawing.Point(3, 51);
            this.lType.Name = "lType";
            this.lType.Size = new System.Drawing.Size(454, 13);
            this.lType.TabIndex = 8;
            this.lType.Text = "Typ: -";
            this.lType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lCategory
            // 
            this.lCategory.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lCategory.AutoSize = true;
            this.lCategory.Location = new System.Drawing.Point(3, 3);
            this.lCategory.Name = "lCategory";
            this.lCategory.Size = new System.Drawing.Size(224, 13);
            this.lCategory.TabIndex = 4;
            this.lCategory.Text = "Kategorie: -";
            this.lCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lLevel
            // 
            this.lLevel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lLevel.AutoSize = true;
            this.lLevel.Location = new System.Drawing.Point(233, 3);
            this.lLevel.Name = "lLevel";
            this.lLevel.Size = new System.Drawing.Size(224, 13);
            this.lLevel.TabIndex = 9;
            this.lLevel.Text = "Ebene: -";
            // 
            // gbPlacementSettings
            // 
            this.tlpBase.SetColumnSpan(this.gbPlacementSettings, 2);
            this.gbPlacementSettings.Controls.Add(this.cbFlip);
            this.gbPlacementSettings.Controls.Add(this.cbMirrorPosition);
            this.gbPlacementSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbPlacementSettings.Location = new System.Drawing.Point(331, 294);
            this.gbPlacementSettings.MinimumSize = new System.Drawing.Size(512, 65);
            this.gbPlacementSettings.Name = "gbPlacementSettings";
            this.gbPlacementSettings.Size = new System.Drawing.Size(648, 65);
            this.gbPlacementSettings.TabIndex = 3;
            this.gbPlacementSettings.TabStop = false;
            this.gbPlacementSettings.Text = "Platzierungseinstellungen";
            // 
            // cbFlip
            // 
            this.cbFlip.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.cbFlip.Location = new System.Drawing.Point(6, 42);
            this.cbFlip.Name = "cbFlip";
            this.cbFlip.Size = new System.Drawing.Size(636, 17);
            this.cbFlip.TabIndex = 1;
            this.cbFlip.Text = "Die neuen zu platzierenden Exemplare umdrehen, wenn ihre Referenz umgedreht oder gespiegelt ist.";
            this.cbFlip.UseVisualStyleBackColor = true;
            // 
            // cbMirrorPosition
            // 
            this.cbMirrorPosition.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.cbMirrorPosition.Location = new System.Drawing.Point(6, 19);
            this.cbMirrorPosition.Name = "cbMirrorPosition";
            this.cbMirrorPosition.Size = new System.Drawing.Size(636, 17);
            this.cbMirrorPosition.TabIndex = 2;
            this.cbMirrorPosition.Text = "Die Position der neuen Exemplare spiegeln, wenn ihre Referenz umgedreht oder gespiegelt ist.";
            this.cbMirrorPosition.UseVisualStyleBackColor = true;
            // 
            // gbReferencesOfCopies
            // 
            this.tlpBase.SetColumnSpan(this.gbReferencesOfCopies, 2);
            this.gbReferencesOfCopies.Controls.Add(this.tlpInstancesRef);
            this.gbReferencesOfCopies.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbReferencesOfCopies.Location = new System.Drawing.Point(331, 3);
            this.gbReferencesOfCopies.MinimumSize = new System.Drawing.Size(578, 282);
            this.gbReferencesOfCopies.Name = "gbReferencesOfCopies";
            this.gbReferencesOfCopies.Size = new System.Drawing.Size(648, 285);
            this.gbReferencesOfCopies.TabIndex = 1;
            this.gbReferencesOfCopies.TabStop = false;
            this.gbReferencesOfCopies.Text = "Referenzen der Exemplare";
            // 
            // tlpInstancesRef
            // 
            this.tlpInstancesRef.ColumnCount = 2;
            this.tlpInstancesRef.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpInstancesRef.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpInstancesRef.Controls.Add(this.gbAutoSelectionFilter, 0, 1);
            this.tlpInstancesRef.Controls.Add(this.gbSelectionType, 1, 0);
            this.tlpInstancesRef.Controls.Add(this.gbTarElementPosition, 0, 0);
            this.tlpInstancesRef.Controls.Add(this.gbTargetElements, 1, 2);
            this.tlpInstancesRef.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpInstancesRef.Location = new System.Drawing.Point(3, 16);
            this.tlpInstancesRef.Margin = new System.Windows.Forms.Padding(0);
            this.tlpInstancesRef.Name = "tlpInstancesRef";
            this.tlpInstancesRef.RowCount = 3;
            this.tlpInstancesRef.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48F));
            this.tlpInstancesRef.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23F));
            this.tlpInstancesRef.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpInstancesRef.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpInstancesRef.Size = new System.Drawing.Size(642, 266);
            this.tlpInstancesRef.TabIndex = 0;
            // 
            // gbAutoSelectionFilter
            // 
            this.gbAutoSelectionFilter.Controls.Add(this.tcFilters);
            this.gbAutoSelectionFilter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbAutoSelectionFilter.Enabled = false;
            this.gbAutoSelectionFilter.Location = new System.Drawing.Point(3, 51);
            this.gbAutoSelectionFilter.Name = "gbAutoSelectionFilter";
            this.tlpInstancesRef.SetRowSpan(this.gbAutoSelectionFilter, 2);
            this.gbAutoSelectionFilter.Size = new System.Drawing.Size(315, 212);
            this.gbAutoSelectionFilter.TabIndex = 4;
            this.gbAutoSelectionFilter.TabStop = false;
            this.gbAutoSelectionFilter.Text = "Automatische Auswahlfilter";
            // 
            // tcFilters
            // 
            this.tcFilters.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.tcFilters.Controls.Add(this.tpLinkedModels);
            this.tcFilters.Controls.Add(this.tpCategory);
            this.tcFilters.Controls.Add(this.tpFamily);
            this.tcFilters.Controls.Add(this.tpType);
            this.tcFilters.Controls.Add(this.tpLevel);
            this.tcFilters.Controls.Add(this.tpRoom);
            this.tcFilters.Controls.Add(this.tpPhase);
            this.tcFilters.Location = new System.Drawing.Point(6, 19);
            this.tcFilters.Name = "tcFilters";
            this.tcFilters.SelectedIndex = 0;
            this.tcFilters.Size = new System.Drawing.Size(305, 187);
            this.tcFilters.TabIndex = 0;
            // 
            // tpLinkedModels
            // 
            this.tpLinkedModels.Controls.Add(this.lLinkedModelInfo);
            this.tpLinkedModels.Controls.Add(this.lcbpLinkedModels);
            this.tpLinkedModels.Location = new System.Drawing.Point(4, 22);
            this.tpLinkedModels.Name = "tpLinkedModels";
            this.tpLinkedModels.Padding = new System.Windows.Forms.Padding(3);
            this.tpLinkedModels.Size = new System.Drawing.Size(297, 161);
            this.tpLinkedModels.TabIndex = 6;
            this.tpLinkedModels.Text = "Verknüpfte Modelle";
            this.tpLinkedModels.UseVisualStyleBackColor = true;
            // 
            // lLinkedModelInfo
            // 
            this.lLinkedModelInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lLinkedModelInfo.AutoEllipsis = true;
            this.lLinkedModelInfo.Location = new System.Drawing.Point(9, 9);
            this.lLinkedModelInfo.Name = "lLinkedModelInfo";
            this.lLinkedModelInfo.Size = new System.Drawing.Size(282, 29);
            this.lLinkedModelInfo.TabIndex = 0;
            this.lLinkedModelInfo.Text = "Bitte wählen Sie das/die gewünschte(n) verknüpfte(n) Modell(e) aus:";
            // 
            // lcbpLinkedModels
            // 
            this.lcbpLinkedModels.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lcbpLinkedModels.AutoScroll = true;
            this.lcbpLinkedModels.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.lcbpLinkedModels.Location = new System.Drawing.Point(12, 41);
            this.lcbpLinkedModels.Name = "lcbpLinkedModels";
            this.lcbpLinkedModels.Size = new System.Drawing.Size(277, 112);
            this.lcbpLinkedModels.TabIndex = 1;
            this.lcbpLinkedModels.WrapContents = false;
            // 
            // tpCategory
            // 
            this.tpCategory.AutoScroll = true;
            this.tpCategory.Controls.Add(this.cbActivateCategory);
            this.tpCategory.Controls.Add(this.lNumAvaiCategories);
            this.tpCategory.Controls.Add(this.lNumSelCategories);
            this.tpCategory.Controls.Add(this.lcbpCategory);
            this.tpCategory.Controls.Add(this.lCategoryWarning);
            this.tpCategory.Location = new System.Drawing.Point(4, 22);
            this.tpCategory.Name = "tpCategory";
            this.tpCategory.Padding = new System.Windows.Forms.Padding(3);
            this.tpCategory.Size = new System.Drawing.Size(297, 161);
            this.tpCategory.TabIndex = 0;
            this.tpCategory.Text = "Kategorie";
            this.tpCategory.UseVisualStyleBackColor = true;
            // 
            // cbActivateCategory
            // 
            this.cbActivateCategory.AutoSize = true;
            this.cbActivateCategory.Location = new System.Drawing.Point(9, 9);
            this.cbActivateCategory.Name = "cbActivateCategory";
            this.cbActivateCategory.Size = new System.Drawing.Size(133, 17);
            this.cbActivateCategory.TabIndex = 0;
            this.cbActivateCategory.Text = "Diesen Filter aktivieren";
            this.cbActivateCategory.UseVisualStyleBackColor = true;
            this.cbActivateCategory.CheckedChanged += new System.EventHandler(this.cbActivateCategory_CheckedChanged);
            // 
            // lNumAvaiCategories
            // 
            this.lNumAvaiCategories.AutoSize = true;
            this.lNumAvaiCategories.Location = new System.Drawing.Point(14, 33);
            this.lNumAvaiCategories.Name = "lNumAvaiCategories";
            this.lNumAvaiCategories.Size = new System.Drawing.Size(186, 13);
            this.lNumAvaiCategories.TabIndex = 1;
            this.lNumAvaiCategories.Text = "Anzahl der vorhandenen Kategorien: -";
            this.lNumAvaiCategories.Visible = false;
            // 
            // lNumSelCategories
            // 
            this.lNumSelCategories.AutoSize = true;
            this.lNumSelCategories.Location = new System.Drawing.Point(14, 52);
            this.lNumSelCategories.Name = "lNumSelCategories";
            this.lNumSelCategories.Size = new System.Drawing.Size(189, 13);
            this.lNumSelCategories.TabIndex = 1;
            this.lNumSelCategories.Text = "Anzahl der ausgewählten Kategorien: -";
            this.lNumSelCategories.Visible = false;
            // 
            // lcbpCategory
            // 
            this.lcbpCategory.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lcbpCategory.AutoScroll = true;
            this.lcbpCategory.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.lcbpCategory.Location = new System.Drawing.Point(18, 74);
            this.lcbpCategory.Name = "lcbpCategory";
            this.lcbpCategory.Size = new System.Drawing.Size(271, 79);
            this.lcbpCategory.TabIndex = 4;
            this.lcbpCategory.WrapContents = false;
            // 
            // lCategoryWarning
            // 
            this.lCategoryWarning.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lCategoryWarning.AutoEllipsis = true;
            this.lCategoryWarning.Location = new System.Drawing.Point(9, 9);
            this.lCategoryWarning.Name = "lCategoryWarning";
            this.lCategoryWarning.Size = new System.Drawing.Size(282, 29);
            this.lCategoryWarning.TabIndex = 3;
            this.lCategoryWarning.Text = "Text";
            this.lCategoryWarning.Visible = false;
            // 
            // tpFamily
            // 
            this.tpFamily.Controls.Add(this.cbActivateFamily);
            this.tpFamily.Controls.Add(this.lNumAvaiFamilies);
            this.tpFamily.Controls.Add(this.lNumSelFamilies);
            this.tpFamily.Controls.Add(this.lcbpFamily);
            this.tpFamily.Controls.Add(this.lFamilyWarning);
            this.tpFamily.Location = new System.Drawing.Point(4, 22);
            this.tpFamily.Name = "tpFamily";
            this.tpFamily.Padding = new System.Windows.Forms.Padding(3);
            this.tpFamily.Size = new System.Drawing.Size(297, 161);
            this.tpFamily.TabIndex = 1;
            this.tpFamily.Text = "Familie";
            this.tpFamily.UseVisualStyleBackColor = true;
            // 
            // cbActivateFamily
            // 
            this.cbActivateFamily.AutoSize = true;
            this.cbActivateFamily.Location = new System.Drawing.Point(9, 9);
            this.cbActivateFamily.Name = "cbActivateFamily";
            this.cbActivateFamily.Size = new System.Drawing.Size(133, 17);
            this.cbActivateFamily.TabIndex = 3;
            this.cbActivateFamily.Text = "Diesen Filter aktivieren";
            this.cbActivateFamily.UseVisualStyleBackColor = true;
            this.cbActivateFamily.CheckedChanged += new System.EventHandler(this.cbActivateFamily_CheckedChanged);
            // 
            // lNumAvaiFamilies
            // 
            this.lNumAvaiFamilies.AutoSize = true;
            this.lNumAvaiFamilies.Location = new System.Drawing.Point(14, 33);
            this.lNumAvaiFamilies.Name = "lNumAvaiFamilies";
            this.lNumAvaiFamilies.Size = new System.Drawing.Size(173, 13);
            this.lNumAvaiFamilies.TabIndex = 4;
            this.lNumAvaiFamilies.Text = "Anzahl der vorhandenen Familien: -";
            this.lNumAvaiFamilies.Visible = false;
            // 
            // lNumSelFamilies
            // 
            this.lNumSelFamilies.AutoSize = true;
            this.lNumSelFamilies.Location = new System.Drawing.Point(14, 52);
            this.lNumSelFamilies.Name = "lNumSelFamilies";
            this.lNumSelFamilies.Size = new System.Drawing.Size(176, 13);
            this.lNumSelFamilies.TabIndex = 4;
            this.lNumSelFamilies.Text = "Anzahl der ausgewählten Familien: -";
            this.lNumSelFamilies.Visible = false;
            // 
            // lcbpFamily
            // 
            this.lcbpFamily.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lcbpFamily.AutoScroll = true;
            this.lcbpFamily.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.lcbpFamily.Location = new System.Drawing.Point(18, 74);
            this.lcbpFamily.Name = "lcbpFamily";
            this.lcbpFamily.Size = new System.Drawing.Size(271, 79);
            this.lcbpFamily.TabIndex = 4;
            this.lcbpFamily.WrapContents = false;
            // 
            // lFamilyWarning
            // 
            this.lFamilyWarning.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lFamilyWarning.AutoEllipsis = true;
            this.lFamilyWarning.Location = new System.Drawing.Point(9, 9);
            this.lFamilyWarning.Name = "lFamilyWarning";
            this.lFamilyWarning.Size = new System.Drawing.Size(282, 29);
            this.lFamilyWarning.TabIndex = 6;
            this.lFamilyWarning.Text = "Text";
            this.lFamilyWarning.Visible = false;
            // 
            // tpType
            // 
            this.tpType.Controls.Add(this.cbActivateType);
            this.tpType.Controls.Add(this.lNumAvaiTypes);
            this.tpType.Controls.Add(this.lNumSelTypes);
            this.tpType.Controls.Add(this.lcbpType);
            this.tpType.Controls.Add(this.lTypeWarning);
            this.tpType.Location = new System.Drawing.Point(4, 22);
            this.tpType.Name = "tpType";
            this.tpType.Padding = new System.Windows.Forms.Padding(3);
            this.tpType.Size = new System.Drawing.Size(297, 161);
            this.tpType.TabIndex = 2;
            this.tpType.Text = "Typ";
            this.tpType.UseVisualStyleBackColor = true;
            // 
            // cbActivateType
            // 
            this.cbActivateType.AutoSize = true;
            this.cbActivateType.Location = new System.Drawing.Point(9, 9);
            this.cbActivateType.Name = "cbActivateType";
            this.cbActivateType.Size = new System.Drawing.Size(133, 17);
            this.cbActivateType.TabIndex = 5;
            this.cbActivateType.Text = "Diesen Filter aktivieren";
            this.cbActivateType.UseVisualStyleBackColor = true;
            this.cbActivateType.CheckedChanged += new System.EventHandler(this.cbActivateType_CheckedChanged);
            // 
            // lNumAvaiTypes
            // 
            this.lNumAvaiTypes.AutoSize = true;
            this.lNumAvaiTypes.Location = new System.Drawing.Point(14, 33);
            this.lNumAvaiTypes.Name = "lNumAvaiTypes";
            this.lNumAvaiTypes.Size = new System.Drawing.Size(165, 13);
            this.lNumAvaiTypes.TabIndex = 6;
            this.lNumAvaiTypes.Text = "Anzahl der vorhandenen Typen: -";
            this.lNumAvaiTypes.Visible = false;
            // 
            // lNumSelTypes
            // 
            this.lNumSelTypes.AutoSize = true;
            this.lNumSelTypes.Location = new System.Drawing.Point(14, 52);
            this.lNumSelTypes.Name = "lNumSelTypes";
            this.lNumSelTypes.Size = new System.Drawing.Size(168, 13);
            this.lNumSelTypes.TabIndex = 6;
            this.lNumSelTypes.Text = "Anzahl der ausgewählten Typen: -";
            this.lNumSelTypes.Visible = false;
            // 
            // lcbpType
            // 
            this.lcbpType.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lcbpType.AutoScroll = true;
            this.lcbpType.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.lcbpType.Location = new System.Drawing.Point(18, 74);
            this.lcbpType.Name = "lcbpType";
            this.lcbpType.Size = new System.Drawing.Size(271, 79);
            this.lcbpType.TabIndex = 4;
            this.lcbpType.WrapContents = false;
            // 
            // lTypeWarning
            // 
            this.lTypeWarning.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lTypeWarning.AutoEllipsis = true;
            this.lTypeWarning.Location = new System.Drawing.Point(9, 9);
            this.lTypeWarning.Name = "lTypeWarning";
            this.lTypeWarning.Size = new System.Drawing.Size(282, 29);
            this.lTypeWarning.TabIndex = 8;
            this.lTypeWarning.Text = "Text";
            this.lTypeWarning.Visible = false;
            // 
            // tpLevel
            // 
            this.tpLevel.Controls.Add(this.lNumAvaiLevels);
            this.tpLevel.Controls.Add(this.lNumSelLevels);
            this.tpLevel.Controls.Add(this.cbActivateLevel);
            this.tpLevel.Controls.Add(this.lLevelWarning);
            this.tpLevel.Controls.Add(this.lcbpLevel);
            this.tpLevel.Location = new System.Drawing.Point(4, 22);
            this.tpLevel.Name = "tpLevel";
            this.tpLevel.Padding = new System.Windows.Forms.Padding(3);
            this.tpLevel.Size = new System.Drawing.Size(297, 161);
            this.tpLevel.TabIndex = 3;
            this.tpLevel.Text = "Ebene";
            this.tpLevel.UseVisualStyleBackColor = true;
            // 
            // lNumAvaiLevels
            // 
            this.lNumAvaiLevels.AutoSize = true;
            this.lNumAvaiLevels.Location = new System.Drawing.Point(14, 33);
            this.lNumAvaiLevels.Name = "lNumAvaiLevels";
            this.lNumAvaiLevels.Size = new System.Drawing.Size(172, 13);
            this.lNumAvaiLevels.TabIndex = 6;
            this.lNumAvaiLevels.Text = "Anzahl der vorhandenen Ebenen: -";
            this.lNumAvaiLevels.Visible = false;
            // 
            // lNumSelLevels
            // 
            this.lNumSelLevels.AutoSize = true;
            this.lNumSelLevels.Location = new System.Drawing.Point(14, 52);
            this.lNumSelLevels.Name = "lNumSelLevels";
            this.lNumSelLevels.Size = new System.Drawing.Size(175, 13);
            this.lNumSelLevels.TabIndex = 6;
            this.lNumSelLevels.Text = "Anzahl der ausgewählten Ebenen: -";
            this.lNumSelLevels.Visible = false;
            // 
            // cbActivateLevel
            // 
            this.cbActivateLevel.AutoSize = true;
            this.cbActivateLevel.Location = new System.Drawing.Point(9, 9);
            this.cbActivateLevel.Name = "cbActivateLevel";
            this.cbActivateLevel.Size = new System.Drawing.Size(133, 17);
            this.cbActivateLevel.TabIndex = 5;
            this.cbActivateLevel.Text = "Diesen Filter aktivieren";
            this.cbActivateLevel.UseVisualStyleBackColor = true;
            this.cbActivateLevel.CheckedChanged += new System.EventHandler(this.cbActivateLevel_CheckedChanged);
            // 
            // lLevelWarning
            // 
            this.lLevelWarning.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lLevelWarning.AutoEllipsis = true;
            this.lLevelWarning.Location = new System.Drawing.Point(9, 9);
            this.lLevelWarning.Name = "lLevelWarning";
            this.lLevelWarning.Size = new System.Drawing.Size(282, 29);
            this.lLevelWarning.TabIndex = 9;
            this.lLevelWarning.Text = "Text";
            this.lLevelWarning.Visible = false;
            // 
            // lcbpLevel
            // 
            this.lcbpLevel.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.lcbpLevel.AutoScroll = true;
            this.lcbpLevel.FlowDirection = System.Windows.Forms.FlowDirection.TopDown;
            this.lcbpLevel.Location = new System.Drawing.Point(18, 74);
            this.lcbpLevel.Name = "lcbpLevel";
            this.lcbpLevel.Size = new System.Drawing.Size(271, 79);
            this.lcbpLevel.TabIndex = 4;
            this.lcbpLevel.WrapContents = false;
            // 
            // tpRoom
            // 
            this.tpRoom.Location = new System.Drawing.Point(4, 22);
            this.tpRoom.Name = "tpRoom";
            this.tpRoom.Padding = new System.Windows.Forms.Padding(3);
            this.tpRoom.Size = new System.Drawing.Size(297, 161);
            this.tpRoom.TabIndex = 4;
            this.tpRoom.Text = "Raum";
            this.tpRoom.UseVisualStyleBackColor = true;
            // 
            // tpPhase
            // 
            this.tpPhase.Location = new System.Drawing.Point(4, 22);
            this.tpPhase.Name = "tpPhase";
            this.tpPhase.Padding = new System.Windows.Forms.Padding(3);
            this.tpPhase.Size = new System.Drawing.Size(297, 161);
            this.tpPhase.TabIndex = 5;
            this.tpPhase.Text = "Phase";
            this.tpPhase.UseVisualStyleBackColor = true;
            // 
            // gbTarElementPosition
            // 
            this.gbTarElementPosition.Controls.Add(this.rbTarLink);
            this.gbTarElementPosition.Controls.Add(this.rbTarRevit);
            this.gbTarElementPosition.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbTarElementPosition.Location = new System.Drawing.Point(3, 3);
            this.gbTarElementPosition.MinimumSize = new System.Drawing.Size(220, 42);
            this.gbTarElementPosition.Name = "gbTarElementPosition";
            this.gbTarElementPosition.Size = new System.Drawing.Size(315, 42);
            this.gbTarElementPosition.TabIndex = 0;
            this.gbTarElementPosition.TabStop = false;
            this.gbTarElementPosition.Text = "Position des Elements";
            // 
            // rbTarLink
            // 
            this.rbTarLink.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rbTarLink.AutoSize = true;
            this.rbTarLink.Location = new System.Drawing.Point(193, 19);
            this.rbTarLink.Name = "rbTarLink";
            this.rbTarLink.Size = new System.Drawing.Size(116, 17);
            this.rbTarLink.TabIndex = 2;
            this.rbTarLink.Text = "Verknüpftes Modell";
            this.rbTarLink.UseVisualStyleBackColor = true;
            this.rbTarLink.CheckedChanged += new System.EventHandler(this.rbTarLink_CheckedChanged);
            // 
            // rbTarRevit
            // 
            this.rbTarRevit.AutoSize = true;
            this.rbTarRevit.Location = new System.Drawing.Point(6, 19);
            this.rbTarRevit.Name = "rbTarRevit";
            this.rbTarRevit.Size = new System.Drawing.Size(84, 17);
            this.rbTarRevit.TabIndex = 1;
            this.rbTarRevit.Text = "Revit-Modell";
            this.rbTarRevit.UseVisualStyleBackColor = true;
            this.rbTarRevit.CheckedChanged += new System.EventHandler(this.rbTarRevit_CheckedChanged);
            // 
            // tlpBase
            // 
            this.tlpBase.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.tlpBase.ColumnCount = 3;
            this.tlpBase.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 41F));
            this.tlpBase.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 59F));
            this.tlpBase.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 182F));
            this.tlpBase.Controls.Add(this.bClose, 2, 3);
            this.tlpBase.Controls.Add(this.gbSelectedElement, 1, 2);
            this.tlpBase.Controls.Add(this.gbTemplate, 0, 0);
            this.tlpBase.Controls.Add(this.bPlaceCopies, 2, 2);
            this.tlpBase.Controls.Add(this.gbReferencesOfCopies, 1, 0);
            this.tlpBase.Controls.Add(this.gbPlacementSettings, 1, 1);
            this.tlpBase.Location = new System.Drawing.Point(9, 9);
            this.tlpBase.Margin = new System.Windows.Forms.Padding(0);
            this.tlpBase.Name = "tlpBase";
            this.tlpBase.RowCount = 4;
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 71F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tlpBase.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tlpBase.Size = new System.Drawing.Size(982, 462);
            this.tlpBase.TabIndex = 0;
            // 
            // bClose
            // 
            this.bClose.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bClose.Location = new System.Drawing.Point(811, 422);
            this.bClose.Name = "bClose";
            this.bClose.Size = new System.Drawing.Size(160, 30);
            this.bClose.TabIndex = 5;
            this.bClose.Text = "Beenden";
            this.bClose.UseVisualStyleBackColor = true;
            this.bClose.Click += new System.EventHandler(this.bClose_Click);
            // 
            // bPlaceCopies
            // 
            this.bPlaceCopies.Anchor = System.Windows.Forms.AnchorStyles.Bottom;
            this.bPlaceCopies.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bPlaceCopies.Enabled = false;
            this.bPlaceCopies.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.bPlaceCopies.Location = new System.Drawing.Point(811, 369);
            this.bPlaceCopies.Name = "bPlaceCopies";
            this.bPlaceCopies.Size = new System.Drawing.Size(160, 40);
            this.bPlaceCopies.TabIndex = 4;
            this.bPlaceCopies.Text = "Exemplare platzieren";
            this.bPlaceCopies.UseVisualStyleBackColor = false;
            this.bPlaceCopies.Click += new System.EventHandler(this.bPlaceCopies_Click);
            // 
            // ElementPlanerForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(999, 479);
            this.Controls.Add(this.tlpBase);
            this.MaximizeBox = false;
            this.MinimumSize = new System.Drawing.Size(1015, 518);
            this.Name = "ElementPlanerForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            this.Text = title;
            this.gbTemplate.ResumeLayout(false);
            this.gbTemplatesRef.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.pBoxRef)).EndInit();
            this.gbRefElementPosition.ResumeLayout(false);
            this.gbRefElementPosition.PerformLayout();
            this.gbTemplateElements.ResumeLayout(false);
            this.tlpDepButtons.ResumeLayout(false);
            this.gbSelectionType.ResumeLayout(false);
            this.gbSelectionType.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pBoxWarning)).EndInit();
            this.gbTargetElements.ResumeLayout(false);
            this.tlpTarButtons.ResumeLayout(false);
            this.gbSelectedElement.ResumeLayout(false);
            this.tlpSelectedElement.ResumeLayout(false);
            this.tlpSelectedElement.PerformLayout();
            this.gbPlacementSettings.ResumeLayout(false);
            this.gbReferencesOfCopies.ResumeLayout(false);
            this.tlpInstancesRef.ResumeLayout(false);
            this.gbAutoSelectionFilter.ResumeLayout(false);
            this.tcFilters.ResumeLayout(false);
            this.tpLinkedModels.ResumeLayout(false);
            this.tpCategory.ResumeLayout(false);
            this.tpCategory.PerformLayout();
            this.tpFamily.ResumeLayout(false);
            this.tpFamily.PerformLayout();
            this.tpType.ResumeLayout(false);
            this.tpType.PerformLayout();
            this.tpLevel.ResumeLayout(false);
            this.tpLevel.PerformLayout();
            this.gbTarElementPosition.ResumeLayout(false);
            this.gbTarElementPosition.PerformLayout();
            this.tlpBase.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
