using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Referenced_Element_Planer.Resources;
using System;
using System.Drawing;
using System.Windows.Forms;
using Color = System.Drawing.Color;

namespace Referenced_Element_Planer.ExtendedControls
{
    public class SpecialCheckBox : CheckBox
    {
        #region Properties

        /// <summary>
        /// The Type of the Element referred with the current SpecialCheckBox
        /// </summary>
        public SCBElementType ElementType { get; set; }

        /// <summary>
        /// The Element referred by the current SpecialCheckBox
        /// </summary>
        public FamilyInstance Element { get; private set; }

        /// <summary>
        /// The Owner of the current SpecialCheckBox. Needed to automatically uncheck
        /// the other SpecialCheckBoxes in case one is checked
        /// </summary>
        public FlowLayoutPanel Owner { private get; set; }

        /// <summary>
        /// The Preview Image when the current SpecialCheckBox is checked
        /// </summary>
        public Image CheckedStateImage
        {
            get { return checkedStateImage; }
            set
            {
                checkedStateImage = value;
                SetBackBackgroundImage();
            }
        }

        /// <summary>
        /// The Preview Image when the current SpecialCheckBox is unchecked
        /// </summary>
        public Image UnCheckedStateImage
        {
            get { return unCheckedStateImage; }
            set
            {
                unCheckedStateImage = value;
                SetBackBackgroundImage();
            }
        }

        /// <summary>
        /// Setter used to enable or disable the extension of the checkedChanged event handler
        /// </summary>
        public bool SpecialCheckChangedHandlerEnabled
        {
            get { return specialCheckChangedHandlerEnabled; }
            set
            {
                // Without this guard, setting true twice would subscribe the handler twice, so it
                // would run twice per change.
                if (value != specialCheckChangedHandlerEnabled)
                {
                    specialCheckChangedHandlerEnabled = value;
                    if (value == true)
                    {
                        this.CheckedChanged += SpecialCheckBox_CheckedChanged;
                    }
                    else
                    {
                        this.CheckedChanged -= SpecialCheckBox_CheckedChanged;
                    }
                }
            }
        }

        /// <summary>
        /// Boolean variable linking the 'AutomaticellySelectionElementInRevit' Setting with the CheckedChanged
        /// a. If true => relevant element in Revit is selected
        /// b. If false => relevant element is Revit is not selected
        /// </summary>
        public bool AutomaticallySelectElementInRevit { get; set; }

        /// <summary>
        /// Specify the method that should be raised in case this.Check is set to true while automaticallySelectElementInRevit = true 
        /// </summary>
        public ExternalEvent ManipulateSelectionEvent { private get; set; }

        private bool specialCheckChangedHandlerEnabled;
        private Image checkedStateImage;
        private Image unCheckedStateImage;

        #endregion

        #region Constructor

        public SpecialCheckBox(FamilyInstance familyInstance, Size uncheckedSize, Size checkedSize)
        {
            // A null instance is rejected because Name, the images and the selection all depend on
            // Element.
            Element = familyInstance ?? throw new ArgumentNullException(nameof(familyInstance));
            this.Appearance = Appearance.Button;
            this.BackgroundImageLayout = ImageLayout.Center;
            this.FlatAppearance.BorderColor = Color.FromKnownColor(KnownColor.ControlLight);
            this.FlatAppearance.BorderSize = 1;
            this.FlatStyle = FlatStyle.Flat;
            // The control is named after the element id, so a box can be found in its panel by
            // that id.
            this.Name = Element.Id.ToString();
            // The box takes whichever size has the larger area so both previews fit. For example,
            // checked 100x80 (8000) against unchecked 90x90 (8100) gives 90x90.
            this.Size = checkedSize.Height*checkedSize.Width > uncheckedSize.Height*uncheckedSize.Width ? checkedSize : uncheckedSize;
            try
            {
                // If the type is not an ElementType, the cast gives null and the call throws. The
                // catch then shows a message, both images stay null and no background image is
                // set.
                CheckedStateImage = (Element.Document.GetElement(Element.GetTypeId()) as ElementType).GetPreviewImage(checkedSize);
                UnCheckedStateImage = (Element.Document.GetElement(Element.GetTypeId()) as ElementType).GetPreviewImage(uncheckedSize);
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format(VelvaTro.ErrorRetrievingDepElementsImage, ex.Message), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // The handler is attached only after both images are set, and the guard in the setter
            // means it is attached exactly once.
            this.SpecialCheckChangedHandlerEnabled = true;
        }

        #endregion

        /// <summary>
        /// If a preview image for checked as well as unchecked element was found, set it to the background
        /// </summary>
        private void SetBackBackgroundImage()
        {
            // A background is shown only once both images exist. Setting just one of them leaves
            // the current background unchanged.
            if ((CheckedStateImage != null) && (UnCheckedStateImage != null))
            {
                this.BackgroundImage = Checked ? CheckedStateImage : UnCheckedStateImage;
            }
        }

        /// <summary>
        /// Handler to adapt the appearance of a checkbox in case of check state is changed, e.g. changing backgroundImage of the checkbox
        /// Case checked = true of current checkbox => all other checkboxes in FlowPanel automatically unchecked
        /// Case automaticellySelectElementInRevit = true => selection of referenced element in Revit is changed 
        /// </summary>
        private void SpecialCheckBox_CheckedChanged(object sender, EventArgs e)
        {
            // The thick light-blue border marks the checked box, and the thin ControlLight border
            // matches the one set in the constructor.
            FlatAppearance.BorderColor = Checked ? Color.FromArgb(204, 228, 247) : Color.FromKnownColor(KnownColor.ControlLight);
            FlatAppearance.BorderSize = Checked ? 5 : 1;
            if ((CheckedStateImage != null) & (UnCheckedStateImage != null))
            {
                BackgroundImage = Checked ? CheckedStateImage : UnCheckedStateImage;
            }
            if (Checked == true)
            {
                try
                {
                    // Setting another box to false raises that box's own CheckedChanged, which
                    // takes the unchecked path, so this loop does not recurse. If Owner was never
                    // set, the exception lands in the catch below.
                    foreach (Control cb in Owner.Controls)
                    {
                        // Non-SpecialCheckBox controls in the panel are skipped.
                        if (((cb as SpecialCheckBox != null) && (!(cb as SpecialCheckBox).Equals(this))))
                        {
                            (cb as SpecialCheckBox).Checked = false;
                        }
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show(string.Format(VelvaTro.ErrorUpdatingSelectedItemInSpecialCheckBox, ex.Message), VelvaTro.ErrorTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            // This runs on both checking and unchecking. When one box is checked, each box it
            // unchecks may raise its own event too if its setting is on.
            if (this.AutomaticallySelectElementInRevit == true)
            {
                // With no event assigned, nothing happens.
                this.ManipulateSelectionEvent?.Raise();
            }

        }

        /// <summary>
        /// Method to allow setting Selection in Revit to element referred by the current SCB
        /// </summary>
        public void SelectElementInRevit()
        {
            // Does nothing if ManipulateSelectionEvent was never assigned.
            this.ManipulateSelectionEvent?.Raise();
        }
        
    }
}
