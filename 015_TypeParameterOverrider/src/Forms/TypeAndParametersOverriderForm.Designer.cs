using System.Data;
using System.Linq;

namespace Type_Parameter_Overrider.Forms
{
    public class TypeAndParametersOverriderForm : System.Windows.Forms.Form
    {
        private const string FormsText = "RALDERIO Magic Type/Parameter Overrider";
        private const string Column0 = "Parameter ID";
        private const string Column1 = "Reference Parameter";
        private const string Column2 = "Reference Parameter Value";
        private const string Column3 = "Target Parameter";
        private const string Column4 = "Target Parameter Value";
        private const string ColumnInfo = "Information";
        private Autodesk.Revit.DB.Element referenceElement;
        private Autodesk.Revit.DB.Element targetElement;
        private System.Collections.Generic.List<Autodesk.Revit.DB.Element> targetElements;
        private System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> parametersToBeOverridden;
        private bool overrideMultipleElements;
        private bool replaceMultipleElements;
        private Autodesk.Revit.UI.ExternalEvent selectReferenceElementEvent;
        private Autodesk.Revit.UI.ExternalEvent selectTargetElementEvent;
        private Autodesk.Revit.UI.ExternalEvent selectMultipleTargetElementsEvent;
        private Autodesk.Revit.UI.ExternalEvent deselectTargetElementsEvent;
        private Autodesk.Revit.UI.ExternalEvent applyReferenceParametersEvent;
        private Autodesk.Revit.UI.ExternalEvent applyReferenceTypeAndParametersEvent;
        private static TypeAndParametersOverriderForm instance;

        public Autodesk.Revit.DB.Element ReferenceElement
        {
            get { return referenceElement; }
            private set { referenceElement = value; }
        }

        public Autodesk.Revit.DB.Element TargetElement
        {
            get { return targetElement; }
            private set { targetElement = value; }
        }

        public System.Collections.Generic.List<Autodesk.Revit.DB.Element> TargetElements
        {
            get { return targetElements; }
            private set { targetElements = value; }
        }

        public System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> ParametersToBeOverridden
        {
            get { return parametersToBeOverridden; }
            private set { parametersToBeOverridden = value; }
        }

        public bool OverrideMultipleElements
        {
            get { return overrideMultipleElements; }
            private set { overrideMultipleElements = value; }
        }

        public bool ReplaceMultipleElements
        {
            get { return replaceMultipleElements; }
            private set { replaceMultipleElements = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent SelectReferenceElementEvent
        {
            private get { return selectReferenceElementEvent; }
            set { selectReferenceElementEvent = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent SelectTargetElementEvent
        {
            private get { return selectTargetElementEvent; }
            set { selectTargetElementEvent = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent SelectMultipleTargetElementsEvent
        {
            private get { return selectMultipleTargetElementsEvent; }
            set { selectMultipleTargetElementsEvent = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent DeselectTargetElementsEvent
        {
            private get { return deselectTargetElementsEvent; }
            set { deselectTargetElementsEvent = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent ApplyReferenceParametersEvent
        {
            private get { return applyReferenceParametersEvent; }
            set { applyReferenceParametersEvent = value; }
        }

        public Autodesk.Revit.UI.ExternalEvent ApplyReferenceTypeAndParametersEvent
        {
            private get { return applyReferenceTypeAndParametersEvent; }
            set { applyReferenceTypeAndParametersEvent = value; }
        }

        public static TypeAndParametersOverriderForm Instance
        {
            get
            {
                if (instance == null)
                {
                    instance = new TypeAndParametersOverriderForm ();
                }
                return instance;
            }
        }

        #region Constructors

        //Singleton
        TypeAndParametersOverriderForm ()
        {
            InitializeComponent ();
            try
            {
                this.Text = FormsText;
                this.SetControlsTextes ();
                this.FormClosed += new System.Windows.Forms.FormClosedEventHandler (this.TypeAndParametersOverriderForm_FormClosed);
                this.Icon = Type_Parameter_Overrider.Properties.Resources.Type_Parameter_Overrider;
            }
            catch (System.Exception)
            {
            }
            this.InitialOverridableParametersTable ();
            this.ShowOverridableParameters ();
        }

        #endregion

        #region Events by buttons

        private void bReference_Click (object sender, System.EventArgs e)
        {
            this.Hide ();
            this.bReference.Enabled = false;
            this.SelectReferenceElementEvent.Raise ();
        }

        private void bTarget_Click (object sender, System.EventArgs e)
        {
            this.Hide ();
            this.bTarget.Enabled = false;
            this.SelectTargetElementEvent.Raise ();
        }

        private void bMultipleTargets_Click (object sender, System.EventArgs e)
        {
            this.Hide ();
            this.bMultipleTargets.Enabled = false;
            this.SelectMultipleTargetElementsEvent.Raise ();
        }

        private void bDeselectMultipleTargets_Click (object sender, System.EventArgs e)
        {
            this.TargetElements = null;
            lNumSelectedTargets.Text = string.Format (Resources.VelvaTro.NumberOfSelectedTargetElements, 1);
            if (this.DeselectTargetElementsEvent != null)
                this.DeselectTargetElementsEvent.Raise ();
            this.bDeselectMultipleTargets.Enabled = false;
        }

        private void bReplaceOnlyParams_Click (object sender, System.EventArgs e)
        {
            if (this.ReferenceElement.Category == null)
                System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.ReferenceElementHasInvalidCategory, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            else if (this.TargetElement.Category == null)
                System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.TargetElementHasInvalidCategory, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            else
            {
                if (this.TargetElement.Category.Id.IntegerValue != this.ReferenceElement.Category.Id.IntegerValue)
                    System.Windows.Forms.MessageBox.Show (this.dgvOverridableParameters.SelectedRows.Count > 1 ? Resources.VelvaTro.ParametersCanNotBeTransfered : Resources.VelvaTro.ParameterCanNotBeTransfered, Resources.VelvaTro.ErrorTitleReplacingElement, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                else if (this.TargetElements != null && this.TargetElements.Count > 0)
                {
                    System.Windows.Forms.DialogResult res = System.Windows.Forms.MessageBox.Show (this.dgvOverridableParameters.SelectedRows.Count > 1 ? string.Format (Resources.VelvaTro.ManyTargetElementsManyParams, this.TargetElements.Count + 1) : string.Format (Resources.VelvaTro.ManyTargetElementsOneParam, this.TargetElements.Count + 1), Resources.VelvaTro.Caution, System.Windows.Forms.MessageBoxButtons.YesNoCancel, System.Windows.Forms.MessageBoxIcon.Exclamation);
                    switch (res)
                    {
                        case System.Windows.Forms.DialogResult.Yes:
                            this.OverrideMultipleElements = true;
                            this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                            this.ApplyReferenceParametersEvent.Raise ();
                            break;
                        case System.Windows.Forms.DialogResult.No:
                            this.OverrideMultipleElements = false;
                            this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                            this.ApplyReferenceParametersEvent.Raise ();
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    this.OverrideMultipleElements = false;
                    this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                    this.ApplyReferenceParametersEvent.Raise ();
                }
            }
        }

        private void bReplace_Click (object sender, System.EventArgs e)
        {
            if (this.ReferenceElement.Category == null)
                System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.ReferenceElementHasInvalidCategory, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            else if (this.TargetElement.Category == null)
                System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.TargetElementHasInvalidCategory, Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            else
            {
                if (this.targetElement.Category.Id.IntegerValue != this.ReferenceElement.Category.Id.IntegerValue)
                    System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.ElementsMustHaveSameCategory, Resources.VelvaTro.ErrorTitleReplacingElement, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                else if (this.TargetElements != null && this.TargetElements.Count > 0)
                {
                    System.Windows.Forms.DialogResult res = System.Windows.Forms.MessageBox.Show (string.Format (Resources.VelvaTro.ManyTargetElementsReplace, this.TargetElements.Count + 1), Resources.VelvaTro.Caution, System.Windows.Forms.MessageBoxButtons.YesNoCancel, System.Windows.Forms.MessageBoxIcon.Exclamation);
                    switch (res)
                    {
                        case System.Windows.Forms.DialogResult.Yes:
                            this.ReplaceMultipleElements = true;
                            this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                            this.ApplyReferenceTypeAndParametersEvent.Raise ();
                            break;
                        case System.Windows.Forms.DialogResult.No:
                            this.ReplaceMultipleElements = false;
                            this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                            this.ApplyReferenceTypeAndParametersEvent.Raise ();
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    this.ReplaceMultipleElements = false;
                    this.RetrieveSelectedParameters (this.dgvOverridableParameters);
                    this.ApplyReferenceTypeAndParametersEvent.Raise ();
                }
            }
        }

        private void bSelectAll_Click (object sender, System.EventArgs e)
        {
            this.dgvOverridableParameters.SelectAll ();
        }

        private void bSelectNone_Click (object sender, System.EventArgs e)
        {
            this.dgvOverridableParameters.ClearSelection ();
        }

        private void cbNumber_CheckedChanged (object sender, System.EventArgs e)
        {
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        private void cbString_CheckedChanged (object sender, System.EventArgs e)
        {
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        private void cbCommonParameters_CheckedChanged (object sender, System.EventArgs e)
        {
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        private void cbParametersInReference_CheckedChanged (object sender, System.EventArgs e)
        {
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        private void cbSharedParameters_CheckedChanged (object sender, System.EventArgs e)
        {
            if (!this.cbSharedParameters.Checked)
            {
                this.cbOnlySharedParameters.Checked = false;
                this.cbOnlySharedParameters.Enabled = false;
            }
            else
                this.cbOnlySharedParameters.Enabled = true;
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        private void cbOnlySharedParameters_CheckedChanged (object sender, System.EventArgs e)
        {
            if (this.gbFilterParameters.Enabled)
                this.ShowOverridableParameters ();
        }

        #endregion

        #region Events by dataGridview

        private void dgvOverridableParameters_SelectionChanged (object sender, System.EventArgs e)
        {
            if (this.ReferenceElement == null || this.TargetElement == null)
            {
                lNumSelectedParameters.Text = string.Empty;
                bReplaceOnlyParams.Enabled = false;
            }
            else
            {
                lNumSelectedParameters.Text = string.Format (Resources.VelvaTro.NumberOfSelectedParameters, this.dgvOverridableParameters.SelectedRows.Count);
                bReplaceOnlyParams.Enabled = this.dgvOverridableParameters.SelectedRows.Count > 0;
            }
        }

        #endregion

        #region TypeAndParametersOverriderHandler

        public void onReferenceElementSelected (object sender, System.EventArgs e)
        {
            Autodesk.Revit.DB.Element[] selectedElements = (e as EventObject).Object as Autodesk.Revit.DB.Element[];
            int prev = this.ReferenceElement != null ? this.ReferenceElement.Id.IntegerValue : -1;
            if (selectedElements[0] != null)
            {
                this.ReferenceElement = selectedElements[0];
                lRefCategory.Text = string.Format (Resources.VelvaTro.Category, this.ReferenceElement.Category == null ? null : this.ReferenceElement.Category.Name);
                lRefFamily.Text = string.Format (Resources.VelvaTro.Family, selectedElements[1] != null ? (selectedElements[1] as Autodesk.Revit.DB.Family).Name : selectedElements[3] != null ? (selectedElements[3] as Autodesk.Revit.DB.ElementType).FamilyName : "-");
                lRefFamilySymbol.Text = string.Format (Resources.VelvaTro.Type, selectedElements[2] != null ? (selectedElements[2] as Autodesk.Revit.DB.FamilySymbol).Name : selectedElements[3] != null ? (selectedElements[3] as Autodesk.Revit.DB.ElementType).Name : "-");
                this.InitialOverridableParametersTable ();
                if (prev != this.ReferenceElement.Id.IntegerValue)
                    this.EnableFilterSettings ();
                this.ShowOverridableParameters ();
            }
            this.Show ();
            this.bReference.Enabled = true;
        }

        public void onTargetElementSelected (object sender, System.EventArgs e)
        {
            Autodesk.Revit.DB.Element[] selectedElements = (e as EventObject).Object as Autodesk.Revit.DB.Element[];
            int prev = this.TargetElement != null ? this.TargetElement.Id.IntegerValue : -1;
            if (selectedElements[0] != null)
            {
                this.TargetElement = selectedElements[0];
                lTargetCategory.Text = string.Format (Resources.VelvaTro.Category, this.TargetElement.Category == null ? null : this.TargetElement.Category.Name);
                lTargetFamily.Text = string.Format (Resources.VelvaTro.Family, selectedElements[1] != null ? (selectedElements[1] as Autodesk.Revit.DB.Family).Name : selectedElements[3] != null ? (selectedElements[3] as Autodesk.Revit.DB.ElementType).FamilyName : "-");
                lTargetFamilySymbol.Text = string.Format (Resources.VelvaTro.Type, selectedElements[2] != null ? (selectedElements[2] as Autodesk.Revit.DB.FamilySymbol).Name : selectedElements[3] != null ? (selectedElements[3] as Autodesk.Revit.DB.ElementType).Name : "-");
                this.InitialOverridableParametersTable ();
                if (prev != this.TargetElement.Id.IntegerValue)
                    this.EnableFilterSettings ();
                this.ShowOverridableParameters ();
                this.bMultipleTargets.Enabled = true;
                if (this.targetElements != null)
                    this.bDeselectMultipleTargets_Click (this, new System.EventArgs ());
                else
                    lNumSelectedTargets.Text = string.Format (Resources.VelvaTro.NumberOfSelectedTargetElements, 1);
            }
            this.Show ();
            this.bTarget.Enabled = true;
        }

        public void onMultipleTargetElementsSelected (object sender, System.EventArgs e)
        {
            System.Collections.Generic.List<Autodesk.Revit.DB.Element> multipleTargetElements = (e as EventObject).Object as System.Collections.Generic.List<Autodesk.Revit.DB.Element>;
            if (multipleTargetElements != null)
            {
                if (multipleTargetElements.Count > 0)
                {
                    System.Windows.Forms.MessageBox.Show (multipleTargetElements.Count > 1 ? string.Format (Resources.VelvaTro.ManyMoreTargetElementsAreSelected, multipleTargetElements.Count) : Resources.VelvaTro.OneMoreTargetElementIsSelected, Resources.VelvaTro.Information, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                    this.TargetElements = multipleTargetElements;
                    lNumSelectedTargets.Text = string.Format (Resources.VelvaTro.NumberOfSelectedTargetElements, multipleTargetElements.Count + 1);
                    this.bDeselectMultipleTargets.Enabled = true;
                }
                else
                    System.Windows.Forms.MessageBox.Show (Resources.VelvaTro.NoElementWithSameFamilySelected, Resources.VelvaTro.Information, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
            }
            this.Show ();
            this.bMultipleTargets.Enabled = true;
        }

        public void onParametersAreOverridden (object sender, System.EventArgs e)
        {
            this.Focus ();
            if (e != null)
            {
                int overridenElements = ((e as EventObject).Object as int[])[0];
                int overridenParameters = ((e as EventObject).Object as int[])[1];
                System.Windows.Forms.MessageBox.Show
                    (
                        overridenElements < 1 ? Resources.VelvaTro.NoElementWasEdited : (overridenElements > 1 ? string.Format (Resources.VelvaTro.ManyTargetElementsWereEdited, overridenElements) : Resources.VelvaTro.TargetElementWasEdited) + "\n" +
                        (overridenParameters < 1 ? Resources.VelvaTro.NoParameterWasTransfered : overridenParameters > 1 ? string.Format (Resources.VelvaTro.ManyParametersWereTransfered, overridenParameters) : Resources.VelvaTro.OneParameterWasTransfered)
                        ,
                        Resources.VelvaTro.Confirmation,
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

        public void onElementsTypeIsChanged (object sender, System.EventArgs e)
        {
            this.Focus ();
            if (e != null)
            {
                int replacedElements = ((e as EventObject).Object as int[])[0];
                int updatedElementsParameters = ((e as EventObject).Object as int[])[1];
                System.Windows.Forms.MessageBox.Show
                    (
                        replacedElements < 1 ? Resources.VelvaTro.NoElementWasReplaced : (replacedElements > 1 ? string.Format (Resources.VelvaTro.ManyElementsWereReplaced, replacedElements) : Resources.VelvaTro.OneElementWasReplaced) + "\n" +
                        (updatedElementsParameters < 1 ? Resources.VelvaTro.NoParameterWasOverridden : updatedElementsParameters > 1 ? string.Format (Resources.VelvaTro.ManyParametersWereOverridden, updatedElementsParameters) : Resources.VelvaTro.OneParameterWasOverridden),
                        Resources.VelvaTro.Confirmation,
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Information);
            }
        }

        public void onElementCanNotBeEdited (object sender, System.EventArgs e)
        {
            this.Focus ();
            System.Windows.Forms.MessageBox.Show
                        (
                            Resources.VelvaTro.TargetElementCouldNotBeEdited,
                            Resources.VelvaTro.Caution,
                            System.Windows.Forms.MessageBoxButtons.OK,
                            System.Windows.Forms.MessageBoxIcon.Warning);
        }

        public void onElementsTypeCanNotBeChanged (object sender, System.EventArgs e)
        {
            this.Focus ();
            System.Windows.Forms.MessageBox.Show
                        (
                         Resources.VelvaTro.ReferenceElementCouldNotBeReplaced,
                         Resources.VelvaTro.Caution,
                         System.Windows.Forms.MessageBoxButtons.OK,
                         System.Windows.Forms.MessageBoxIcon.Warning);
        }

        #endregion

        #region Helper methods

        private void InitialOverridableParametersTable ()
        {
            this.InitialiseDataSource ();

            this.dgvOverridableParameters.AllowUserToAddRows = false;
            this.dgvOverridableParameters.AllowUserToDeleteRows = false;
            this.dgvOverridableParameters.AllowUserToResizeRows = false;
            this.dgvOverridableParameters.ReadOnly = true;
            this.dgvOverridableParameters.RowHeadersVisible = false;

            if (this.ReferenceElement != null && this.TargetElement != null)
            {
                this.dgvOverridableParameters.Enabled = true;
                this.dgvOverridableParameters.ColumnHeadersVisible = true;
                this.dgvOverridableParameters.Columns[Column0].Visible = false;
                this.dgvOverridableParameters.Columns[Column3].Visible = false;

                try
                {
                    this.dgvOverridableParameters.Columns[Column1].HeaderText = Resources.VelvaTro.HeaderParameter;
                    this.dgvOverridableParameters.Columns[Column2].HeaderText = Resources.VelvaTro.HeaderReferenceValue;
                    this.dgvOverridableParameters.Columns[Column4].HeaderText = Resources.VelvaTro.HeaderTargetValue;
                }
                catch (System.Exception)
                {
                }

                this.dgvOverridableParameters.Columns[Column1].FillWeight = 25;
                this.dgvOverridableParameters.Columns[Column1].AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
                this.dgvOverridableParameters.Columns[Column2].FillWeight = 20;
                this.dgvOverridableParameters.Columns[Column2].AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
                this.dgvOverridableParameters.Columns[Column4].FillWeight = 20;
                this.dgvOverridableParameters.Columns[Column4].AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
                this.dgvOverridableParameters.RowsDefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            }
            else
            {
                this.dgvOverridableParameters.Enabled = false;
                this.dgvOverridableParameters.ColumnHeadersVisible = false;
                this.dgvOverridableParameters.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
                this.dgvOverridableParameters.RowsDefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            }
        }

        private void InitialiseDataSource ()
        {
            System.Data.DataTable source = new System.Data.DataTable ();
            if (this.ReferenceElement != null && this.TargetElement != null)
            {
                source.Columns.Add (Column0, typeof (int));
                source.Columns.Add (Column1, typeof (string));
                source.Columns.Add (Column2, typeof (string));
                source.Columns.Add (Column3, typeof (string));
                source.Columns.Add (Column4, typeof (string));
            }
            else
                source.Columns.Add (ColumnInfo, typeof (string));
            this.dgvOverridableParameters.DataSource = source;
        }

        private void ShowOverridableParameters ()
        {
            System.Data.DataTable source = this.dgvOverridableParameters.DataSource as System.Data.DataTable; ;
            source.Clear ();
            try
            {
                if (this.TargetElement != null && this.ReferenceElement != null)
                {
                    System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> targetParameterList = new System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> ();
                    System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> referenceParameterList = new System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> ();
                    System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> referenceParametersNotInTarget = new System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> ();

                    foreach (Autodesk.Revit.DB.Parameter referenceParam in this.ReferenceElement.Parameters)
                    {
                        if (referenceParam != null && !referenceParam.IsReadOnly)
                        {
                            if (!cbNumber.Checked)
                            {
                                if (referenceParam.StorageType.Equals (Autodesk.Revit.DB.StorageType.Integer))
                                    continue;
                                if (referenceParam.StorageType.Equals (Autodesk.Revit.DB.StorageType.Double))
                                    continue;
                                if (referenceParam.StorageType.Equals (Autodesk.Revit.DB.StorageType.ElementId))
                                    continue;
                            }
                            if (!cbString.Checked)
                            {
                                if (referenceParam.StorageType.Equals (Autodesk.Revit.DB.StorageType.String))
                                    continue;
                            }
                            if (cbSharedParameters.Checked || !referenceParam.IsShared)
                            {
                                if (cbOnlySharedParameters.Checked == false || referenceParam.IsShared == true)
                                {
                                    bool existParameterInTarget = false;
                                    foreach (Autodesk.Revit.DB.Parameter targetParam in this.TargetElement.Parameters)
                                    {
                                        if (targetParam != null)
                                        {
                                            if (referenceParam.Id.IntegerValue == targetParam.Id.IntegerValue || this.AreParametersEqualByDefinition (referenceParam, targetParam))
                                            {
                                                existParameterInTarget = true;
                                                if (cbCommonParameters.Checked == true)
                                                {
                                                    if (referenceParam.HasValue || targetParam.HasValue)
                                                    {
                                                        if (!targetParam.IsReadOnly && referenceParam.Id.IntegerValue != -1002052 && referenceParam.Id.IntegerValue != -1002051 && referenceParam.Id.IntegerValue != -1002050 && referenceParam.Id.IntegerValue != -1002003 && referenceParam.Id.IntegerValue != -1002002 && referenceParam.Id.IntegerValue != -1002001)
                                                        {
                                                            targetParameterList.Add (targetParam);
                                                            referenceParameterList.Add (referenceParam);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    if (existParameterInTarget == false && this.cbParametersInReference.Checked == true)
                                    {
                                        referenceParametersNotInTarget.Add (referenceParam);
                                    }
                                }
                            }
                        }
                    }

                    //Sort the lists
                    targetParameterList.Sort ((x, y) => { return x.Definition.Name.CompareTo (y.Definition.Name); });
                    referenceParameterList.Sort ((x, y) => { return x.Definition.Name.CompareTo (y.Definition.Name); });
                    referenceParametersNotInTarget.Sort ((x, y) => { return x.Definition.Name.CompareTo (y.Definition.Name); });

                    //Fill datasource with compatible parameters
                    for (int a = 0; a < referenceParameterList.Count; a++)
                    {
                        System.Data.DataRow row = source.NewRow ();
                        row[0] = referenceParameterList.ElementAt (a).Id.IntegerValue;
                        row[1] = referenceParameterList.ElementAt (a).Definition.Name;
                        row[2] = string.IsNullOrWhiteSpace (referenceParameterList.ElementAt (a).AsValueString ()) ? referenceParameterList.ElementAt (a).AsString () : referenceParameterList.ElementAt (a).AsValueString ();
                        row[3] = targetParameterList.ElementAt (a).Definition.Name;
                        row[4] = string.IsNullOrWhiteSpace (targetParameterList.ElementAt (a).AsValueString ()) ? targetParameterList.ElementAt (a).AsString () : targetParameterList.ElementAt (a).AsValueString ();
                        source.Rows.Add (row);
                    }
                    //Fill datasource with parameters that only exist in reference
                    for (int i = 0; i < referenceParametersNotInTarget.Count; i++)
                    {
                        System.Data.DataRow row = source.NewRow ();
                        row[0] = referenceParametersNotInTarget.ElementAt (i).Id.IntegerValue;
                        row[1] = referenceParametersNotInTarget.ElementAt (i).Definition.Name;
                        row[2] = string.IsNullOrWhiteSpace (referenceParametersNotInTarget.ElementAt (i).AsValueString ()) ? referenceParametersNotInTarget.ElementAt (i).AsString () : referenceParametersNotInTarget.ElementAt (i).AsValueString ();
                        row[3] = string.Empty;
                        row[4] = string.Empty;
                        source.Rows.Add (row);
                    }

                    lNumParameters.Text = string.Format (Resources.VelvaTro.NumberOfParameters, this.dgvOverridableParameters.RowCount);
                    this.bReplace.Enabled = true;
                }
                else
                {
                    System.Data.DataRow row = source.NewRow ();
                    string selectedElement;
                    if (this.ReferenceElement == null && this.TargetElement == null)
                        selectedElement = Resources.VelvaTro.PleaseSelectReferenceAndTargetElements;
                    else if (this.ReferenceElement == null)
                        selectedElement = Resources.VelvaTro.PleaseSelectReferenceElement;
                    else
                        selectedElement = Resources.VelvaTro.PleaseSelectTargetElement;
                    row.SetField<string> (ColumnInfo, selectedElement);
                    source.Rows.Add (row);
                    lNumParameters.Text = Resources.VelvaTro.ThereIsNoParameterAvailable;
                }
                this.dgvOverridableParameters.DataSource = source;
                if (this.TargetElement != null && this.ReferenceElement != null)
                    this.dgvOverridableParameters.ClearSelection ();
                else
                    this.dgvOverridableParameters.SelectAll ();
            }
            catch (System.Exception ex)
            {
                System.Windows.Forms.MessageBox.Show (string.Format (Resources.VelvaTro.ErrorFillingTheTable, ex.Message), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                this.bReplace.Enabled = false;
            }
        }

        private void RetrieveSelectedParameters (System.Windows.Forms.DataGridView dataGridView)
        {
            this.ParametersToBeOverridden = new System.Collections.Generic.List<Autodesk.Revit.DB.Parameter> ();
            if (dataGridView.SelectedRows != null)
                foreach (System.Windows.Forms.DataGridViewRow row in dataGridView.SelectedRows)
                    if (row != null && row.Cells[Column0].Value != null && !string.IsNullOrEmpty (row.Cells[Column0].ToString ()))
                    {
                        try
                        {
                            int id = int.Parse (row.Cells[Column0].Value.ToString ());
                            this.ParametersToBeOverridden.Add (this.RetrieveParameterFromReferenceElement (id));
                        }
                        catch (System.Exception ex)
                        {
                            System.Windows.Forms.MessageBox.Show (string.Format (Resources.VelvaTro.ErrorRetrievingDataFromTable, ex.ToString ()), Resources.VelvaTro.ErrorTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
                        }
                    }
        }

        private void EnableFilterSettings ()
        {
            if (this.referenceElement != null && this.targetElement != null && !this.gbFilterParameters.Enabled)
            {
                this.CheckCheckBoxes (true);
                this.gbFilterParameters.Enabled = true;
            }
            else
                //Reset Filter settings
                if (this.referenceElement != null && this.targetElement != null && this.gbFilterParameters.Enabled)
            {
                this.gbFilterParameters.Enabled = false;
                this.CheckCheckBoxes (true);
                this.gbFilterParameters.Enabled = true;
            }
        }

        private void CheckCheckBoxes (bool check)
        {
            this.cbNumber.Checked = check;
            this.cbString.Checked = check;
            this.cbCommonParameters.Checked = check;
            this.cbParametersInReference.Checked = check;
            this.cbSharedParameters.Checked = check;
            this.cbOnlySharedParameters.Checked = false;
        }

        private Autodesk.Revit.DB.Parameter RetrieveParameterFromReferenceElement (int id)
        {
            foreach (Autodesk.Revit.DB.Parameter param in this.ReferenceElement.Parameters)
                if (param != null)
                    if (param.Id.IntegerValue == id)
                        return param;
            throw new System.Exception (string.Format (Resources.VelvaTro.ErrorParameterDoesNotExist, id));
        }

        private bool AreParametersEqualByDefinition (Autodesk.Revit.DB.Parameter reference, Autodesk.Revit.DB.Parameter target)
        {
            if (reference.Definition.Name.Equals (target.Definition.Name))
            {
                if (reference.Definition.ParameterGroup.ToString ().Equals (target.Definition.ParameterGroup.ToString ()))
                {
                    if (reference.Definition.ParameterType.ToString ().Equals (target.Definition.ParameterType.ToString ()))
                    {
                        if (reference.Definition.UnitType.ToString ().Equals (target.Definition.UnitType.ToString ()))
                        {
                            if (reference.IsReadOnly.Equals (target.IsReadOnly))
                            {
                                if (reference.IsShared && target.IsShared)
                                    return reference.GUID.ToString ().Equals (target.GUID.ToString ());
                                else
                                    return reference.IsShared.Equals (target.IsShared);
                            }
                        }
                    }
                }
            }
            return false;
        }

        private void SetControlsTextes ()
        {
            try
            {
                this.gbReferenceElement.Text = Resources.VelvaTro.ReferenceElement;
                this.gbTargetElement.Text = Resources.VelvaTro.TargetElement;
                this.gbMultipleElements.Text = Resources.VelvaTro.MoreTargetElementsFromThisFamily;
                this.gbParameters.Text = Resources.VelvaTro.OverridableNonReadOnlyParams;
                this.gbFilterParameters.Text = Resources.VelvaTro.FilterSettings;
                this.gbParameterType.Text = Resources.VelvaTro.TypeOfParameters;
                this.gbSharedParameters.Text = Resources.VelvaTro.SharedParameters;
                this.lTargetCategory.Text = string.Format (Resources.VelvaTro.Category, "-");
                this.lTargetFamily.Text = string.Format (Resources.VelvaTro.Family, "-");
                this.lTargetFamilySymbol.Text = string.Format (Resources.VelvaTro.Type, "-");
                this.lRefCategory.Text = string.Format (Resources.VelvaTro.Category, "-");
                this.lRefFamily.Text = string.Format (Resources.VelvaTro.Family, "-");
                this.lRefFamilySymbol.Text = string.Format (Resources.VelvaTro.Type, "-");
                this.lNumSelectedTargets.Text = string.Format (Resources.VelvaTro.NumberOfSelectedTargetElements, 0);
                this.lNumParameters.Text = Resources.VelvaTro.ThereIsNoParameterAvailable;
                this.lNumSelectedParameters.Text = string.Empty;
                this.cbCommonParameters.Text = Resources.VelvaTro.ParametersInBoth;
                this.cbParametersInReference.Text = Resources.VelvaTro.ParametersInReference;
                this.cbNumber.Text = Resources.VelvaTro.Number;
                this.cbString.Text = Resources.VelvaTro.Text;
                this.cbSharedParameters.Text = Resources.VelvaTro.DisplaySharedParameters;
                this.cbOnlySharedParameters.Text = Resources.VelvaTro.DisplayOnlySharedParameters;
                this.bReference.Text = Resources.VelvaTro.SelectReferenceElement;
                this.bTarget.Text = Resources.VelvaTro.SelectTargetElement;
                this.bMultipleTargets.Text = Resources.VelvaTro.SelectMoreTargetElements;
                this.bDeselectMultipleTargets.Text = Resources.VelvaTro.DeselectOtherTargetElements;
                this.bReplaceOnlyParams.Text = Resources.VelvaTro.TransferOnlySelectedParameters;
                this.bReplace.Text = Resources.VelvaTro.ReplaceAndTransferSelectedParameters;
                this.bSelectAll.Text = Resources.VelvaTro.SelectAll;
                this.bSelectNone.Text = Resources.VelvaTro.SelectNone;
            }
            catch (System.Exception)
            {
            }
        }

        private void TypeAndParametersOverriderForm_FormClosed (object sender, System.Windows.Forms.FormClosedEventArgs e)
        {
            TypeAndParametersOverriderForm.instance = null;
        }

        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose (bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose ();
            }
            base.Dispose (disposing);
        }

        #region Generated Methods

        private System.Windows.Forms.Button bTarget;
        private System.Windows.Forms.DataGridView dgvOverridableParameters;
        private System.Windows.Forms.GroupBox gbTargetElement;
        private System.Windows.Forms.Label lTargetFamilySymbol;
        private System.Windows.Forms.Label lTargetFamily;
        private System.Windows.Forms.Label lTargetCategory;
        private System.Windows.Forms.GroupBox gbReferenceElement;
        private System.Windows.Forms.Label lRefFamilySymbol;
        private System.Windows.Forms.Label lRefFamily;
        private System.Windows.Forms.Label lRefCategory;
        private System.Windows.Forms.Button bReplace;
        private System.Windows.Forms.GroupBox gbParameters;
        private System.Windows.Forms.GroupBox gbFilterParameters;
        private System.Windows.Forms.GroupBox gbParameterType;
        private System.Windows.Forms.CheckBox cbString;
        private System.Windows.Forms.CheckBox cbNumber;
        private System.Windows.Forms.CheckBox cbParametersInReference;
        private System.Windows.Forms.CheckBox cbCommonParameters;
        private System.Windows.Forms.CheckBox cbSharedParameters;
        private System.Windows.Forms.Button bSelectNone;
        private System.Windows.Forms.Button bSelectAll;
        private System.Windows.Forms.Label lNumSelectedParameters;
        private System.Windows.Forms.Label lNumParameters;
        private System.Windows.Forms.Button bMultipleTargets;
        private System.Windows.Forms.Label lNumSelectedTargets;
        private System.Windows.Forms.Button bDeselectMultipleTargets;
        private System.Windows.Forms.GroupBox gbMultipleElements;
        private System.Windows.Forms.GroupBox gbSharedParameters;
        private System.Windows.Forms.CheckBox cbOnlySharedParameters;
        private System.Windows.Forms.Button bReplaceOnlyParams;
        private System.Windows.Forms.Button bReference;
        private System.Windows.Forms.TableLayoutPanel tlpReferenceElement;
        private System.Windows.Forms.TableLayoutPanel tlpBase;
        private System.Windows.Forms.TableLayoutPanel tlpLeftSide;
        private System.Windows.Forms.TableLayoutPanel tlpTargetElement;
        private System.Windows.Forms.TableLayoutPanel tlpFilterSettings;
        private System.Windows.Forms.TableLayoutPanel tlpFilterSettingsBottom;
        private System.Windows.Forms.TableLayoutPanel tlpFilterSettingsMiddle;
        private System.Windows.Forms.TableLayoutPanel tlpFilterSettingsUp;
        private System.Windows.Forms.TableLayoutPanel tlpOtherTargetElements;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
        {
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle ();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle ();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle ();
            this.bTarget = new System.Windows.Forms.Button ();
            this.dgvOverridableParameters = new System.Windows.Forms.DataGridView ();
            this.gbTargetElement = new System.Windows.Forms.GroupBox ();
            this.tlpTargetElement = new System.Windows.Forms.TableLayoutPanel ();
            this.gbMultipleElements = new System.Windows.Forms.GroupBox ();
            this.tlpOtherTargetElements = new System.Windows.Forms.TableLayoutPanel ();
            this.bDeselectMultipleTargets = new System.Windows.Forms.Button ();
            this.bMultipleTargets = new System.Windows.Forms.Button ();
            this.lNumSelectedTargets = new System.Windows.Forms.Label ();
            this.lTargetCategory = new System.Windows.Forms.Label ();
            this.lTargetFamily = new System.Windows.Forms.Label ();
            this.lTargetFamilySymbol = new System.Windows.Forms.Label ();
            this.gbReferenceElement = new System.Windows.Forms.GroupBox ();
            this.tlpReferenceElement = new System.Windows.Forms.TableLayoutPanel ();
            this.lRefCategory = new System.Windows.Forms.Label ();
            this.lRefFamily = new System.Windows.Forms.Label ();
            this.lRefFamilySymbol = new System.Windows.Forms.Label ();
            this.bReference = new System.Windows.Forms.Button ();
            this.bReplace = new System.Windows.Forms.Button ();
            this.gbParameters = new System.Windows.Forms.GroupBox ();
            this.gbFilterParameters = new System.Windows.Forms.GroupBox ();
            this.tlpFilterSettings = new System.Windows.Forms.TableLayoutPanel ();
            this.tlpFilterSettingsBottom = new System.Windows.Forms.TableLayoutPanel ();
            this.gbParameterType = new System.Windows.Forms.GroupBox ();
            this.cbString = new System.Windows.Forms.CheckBox ();
            this.cbNumber = new System.Windows.Forms.CheckBox ();
            this.gbSharedParameters = new System.Windows.Forms.GroupBox ();
            this.cbSharedParameters = new System.Windows.Forms.CheckBox ();
            this.cbOnlySharedParameters = new System.Windows.Forms.CheckBox ();
            this.tlpFilterSettingsMiddle = new System.Windows.Forms.TableLayoutPanel ();
            this.cbParametersInReference = new System.Windows.Forms.CheckBox ();
            this.bSelectNone = new System.Windows.Forms.Button ();
            this.tlpFilterSettingsUp = new System.Windows.Forms.TableLayoutPanel ();
            this.cbCommonParameters = new System.Windows.Forms.CheckBox ();
            this.bSelectAll = new System.Windows.Forms.Button ();
            this.lNumSelectedParameters = new System.Windows.Forms.Label ();
            this.lNumParameters = new System.Windows.Forms.Label ();
            this.bReplaceOnlyParams = new System.Windows.Forms.Button ();
            this.tlpBase = new System.Windows.Forms.TableLayoutPanel ();
            this.tlpLeftSide = new System.Windows.Forms.TableLayoutPanel ();
            ((System.ComponentModel.ISupportInitialize)(this.dgvOverridableParameters)).BeginInit ();
            this.gbTargetElement.SuspendLayout ();
            this.tlpTargetElement.SuspendLayout ();
            this.gbMultipleElements.SuspendLayout ();
            this.tlpOtherTargetElements.SuspendLayout ();
            this.gbReferenceElement.SuspendLayout ();
            this.tlpReferenceElement.SuspendLayout ();
            this.gbParameters.SuspendLayout ();
            this.gbFilterParameters.SuspendLayout ();
            this.tlpFilterSettings.SuspendLayout ();
            this.tlpFilterSettingsBottom.SuspendLayout ();
            this.gbParameterType.SuspendLayout ();
            this.gbSharedParameters.SuspendLayout ();
            this.tlpFilterSettingsMiddle.SuspendLayout ();
            this.tlpFilterSettingsUp.SuspendLayout ();
            this.tlpBase.SuspendLayout ();
            this.tlpLeftSide.SuspendLayout ();
            this.SuspendLayout ();
            // 
            // bTarget
            // 
            this.bTarget.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bTarget.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bTarget.Location = new System.Drawing.Point (39, 99);
            this.bTarget.Name = "bTarget";
            this.bTarget.Size = new System.Drawing.Size (160, 27);
            this.bTarget.TabIndex = 2;
            this.bTarget.Text = "Zielelement auswählen";
            this.bTarget.UseVisualStyleBackColor = false;
            this.bTarget.Click += new System.EventHandler (this.bTarget_Click);
            // 
            // dgvOverridableParameters
            // 
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            this.dgvOverridableParameters.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvOverridableParameters.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvOverridableParameters.BackgroundColor = System.Drawing.SystemColors.ButtonFace;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle2.Font = new System.Drawing.Font ("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvOverridableParameters.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
            this.dgvOverridableParameters.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle3.Font = new System.Drawing.Font ("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvOverridableParameters.DefaultCellStyle = dataGridViewCellStyle3;
            this.dgvOverridableParameters.Location = new System.Drawing.Point (6, 39);
            this.dgvOverridableParameters.Name = "dgvOverridableParameters";
            this.dgvOverridableParameters.RowHeadersWidth = 20;
            this.dgvOverridableParameters.RowTemplate.ReadOnly = true;
            this.dgvOverridableParameters.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvOverridableParameters.Size = new System.Drawing.Size (505, 330);
            this.dgvOverridableParameters.TabIndex = 5;
            this.dgvOverridableParameters.SelectionChanged += new System.EventHandler (this.dgvOverridableParameters_SelectionChanged);
            // 
            // gbTargetElement
            // 
            this.gbTargetElement.Controls.Add (this.tlpTargetElement);
            this.gbTargetElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbTargetElement.Location = new System.Drawing.Point (3, 131);
            this.gbTargetElement.Name = "gbTargetElement";
            this.gbTargetElement.Size = new System.Drawing.Size (245, 268);
            this.gbTargetElement.TabIndex = 0;
            this.gbTargetElement.TabStop = false;
            this.gbTargetElement.Text = "Zielelement";
            // 
            // tlpTargetElement
            // 
            this.tlpTargetElement.ColumnCount = 1;
            this.tlpTargetElement.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpTargetElement.Controls.Add (this.gbMultipleElements, 0, 5);
            this.tlpTargetElement.Controls.Add (this.bTarget, 0, 4);
            this.tlpTargetElement.Controls.Add (this.lNumSelectedTargets, 0, 3);
            this.tlpTargetElement.Controls.Add (this.lTargetCategory, 0, 0);
            this.tlpTargetElement.Controls.Add (this.lTargetFamily, 0, 1);
            this.tlpTargetElement.Controls.Add (this.lTargetFamilySymbol, 0, 2);
            this.tlpTargetElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpTargetElement.Location = new System.Drawing.Point (3, 16);
            this.tlpTargetElement.Name = "tlpTargetElement";
            this.tlpTargetElement.RowCount = 6;
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 11.22244F));
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 11.22244F));
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 11.22244F));
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 11.22244F));
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Absolute, 33F));
            this.tlpTargetElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 55.11022F));
            this.tlpTargetElement.Size = new System.Drawing.Size (239, 249);
            this.tlpTargetElement.TabIndex = 0;
            // 
            // gbMultipleElements
            // 
            this.gbMultipleElements.Controls.Add (this.tlpOtherTargetElements);
            this.gbMultipleElements.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbMultipleElements.Location = new System.Drawing.Point (3, 132);
            this.gbMultipleElements.Name = "gbMultipleElements";
            this.gbMultipleElements.Size = new System.Drawing.Size (233, 114);
            this.gbMultipleElements.TabIndex = 0;
            this.gbMultipleElements.TabStop = false;
            this.gbMultipleElements.Text = "Weitere Zielelemente aus dieser Familie";
            // 
            // tlpOtherTargetElements
            // 
            this.tlpOtherTargetElements.ColumnCount = 1;
            this.tlpOtherTargetElements.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpOtherTargetElements.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpOtherTargetElements.Controls.Add (this.bDeselectMultipleTargets, 0, 1);
            this.tlpOtherTargetElements.Controls.Add (this.bMultipleTargets, 0, 0);
            this.tlpOtherTargetElements.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpOtherTargetElements.Location = new System.Drawing.Point (3, 16);
            this.tlpOtherTargetElements.Margin = new System.Windows.Forms.Padding (0);
            this.tlpOtherTargetElements.Name = "tlpOtherTargetElements";
            this.tlpOtherTargetElements.RowCount = 2;
            this.tlpOtherTargetElements.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpOtherTargetElements.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 50F));
            this.tlpOtherTargetElements.Size = new System.Drawing.Size (227, 95);
            this.tlpOtherTargetElements.TabIndex = 0;
            // 
            // bDeselectMultipleTargets
            // 
            this.bDeselectMultipleTargets.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bDeselectMultipleTargets.Enabled = false;
            this.bDeselectMultipleTargets.Location = new System.Drawing.Point (33, 51);
            this.bDeselectMultipleTargets.Name = "bDeselectMultipleTargets";
            this.bDeselectMultipleTargets.Size = new System.Drawing.Size (160, 40);
            this.bDeselectMultipleTargets.TabIndex = 4;
            this.bDeselectMultipleTargets.Text = "Weitere ausgewählte Zielelemente abwählen";
            this.bDeselectMultipleTargets.UseVisualStyleBackColor = true;
            this.bDeselectMultipleTargets.Click += new System.EventHandler (this.bDeselectMultipleTargets_Click);
            // 
            // bMultipleTargets
            // 
            this.bMultipleTargets.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bMultipleTargets.Enabled = false;
            this.bMultipleTargets.Location = new System.Drawing.Point (33, 3);
            this.bMultipleTargets.Name = "bMultipleTargets";
            this.bMultipleTargets.Size = new System.Drawing.Size (160, 40);
            this.bMultipleTargets.TabIndex = 3;
            this.bMultipleTargets.Text = "Weitere Elemente als Zielelemente auswählen";
            this.bMultipleTargets.UseVisualStyleBackColor = true;
            this.bMultipleTargets.Click += new System.EventHandler (this.bMultipleTargets_Click);
            // 
            // lNumSelectedTargets
            // 
            this.lNumSelectedTargets.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lNumSelectedTargets.Location = new System.Drawing.Point (3, 77);
            this.lNumSelectedTargets.Name = "lNumSelectedTargets";
            this.lNumSelectedTargets.Size = new System.Drawing.Size (233, 13);
            this.lNumSelectedTargets.TabIndex = 0;
            this.lNumSelectedTargets.Text = "Anzahl der ausgewählten Zielelemente: 0";
            this.lNumSelectedTargets.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lTargetCategory
            // 
            this.lTargetCategory.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lTargetCategory.Location = new System.Drawing.Point (3, 5);
            this.lTargetCategory.Name = "lTargetCategory";
            this.lTargetCategory.Size = new System.Drawing.Size (233, 13);
            this.lTargetCategory.TabIndex = 0;
            this.lTargetCategory.Text = "Kategorie: ";
            this.lTargetCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lTargetFamily
            // 
            this.lTargetFamily.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lTargetFamily.Location = new System.Drawing.Point (3, 29);
            this.lTargetFamily.Name = "lTargetFamily";
            this.lTargetFamily.Size = new System.Drawing.Size (233, 13);
            this.lTargetFamily.TabIndex = 0;
            this.lTargetFamily.Text = "Familie:";
            this.lTargetFamily.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lTargetFamilySymbol
            // 
            this.lTargetFamilySymbol.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lTargetFamilySymbol.Location = new System.Drawing.Point (3, 53);
            this.lTargetFamilySymbol.Name = "lTargetFamilySymbol";
            this.lTargetFamilySymbol.Size = new System.Drawing.Size (233, 13);
            this.lTargetFamilySymbol.TabIndex = 0;
            this.lTargetFamilySymbol.Text = "Typ: ";
            this.lTargetFamilySymbol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // gbReferenceElement
            // 
            this.gbReferenceElement.Controls.Add (this.tlpReferenceElement);
            this.gbReferenceElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbReferenceElement.Location = new System.Drawing.Point (3, 3);
            this.gbReferenceElement.Name = "gbReferenceElement";
            this.gbReferenceElement.Size = new System.Drawing.Size (245, 122);
            this.gbReferenceElement.TabIndex = 0;
            this.gbReferenceElement.TabStop = false;
            this.gbReferenceElement.Text = "Referenzelement";
            // 
            // tlpReferenceElement
            // 
            this.tlpReferenceElement.ColumnCount = 1;
            this.tlpReferenceElement.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpReferenceElement.Controls.Add (this.lRefCategory, 0, 0);
            this.tlpReferenceElement.Controls.Add (this.lRefFamily, 0, 1);
            this.tlpReferenceElement.Controls.Add (this.lRefFamilySymbol, 0, 2);
            this.tlpReferenceElement.Controls.Add (this.bReference, 0, 3);
            this.tlpReferenceElement.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpReferenceElement.Location = new System.Drawing.Point (3, 16);
            this.tlpReferenceElement.Name = "tlpReferenceElement";
            this.tlpReferenceElement.RowCount = 4;
            this.tlpReferenceElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpReferenceElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpReferenceElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 33.33333F));
            this.tlpReferenceElement.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Absolute, 33F));
            this.tlpReferenceElement.Size = new System.Drawing.Size (239, 103);
            this.tlpReferenceElement.TabIndex = 2;
            // 
            // lRefCategory
            // 
            this.lRefCategory.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefCategory.Location = new System.Drawing.Point (3, 5);
            this.lRefCategory.Name = "lRefCategory";
            this.lRefCategory.Size = new System.Drawing.Size (233, 13);
            this.lRefCategory.TabIndex = 0;
            this.lRefCategory.Text = "Kategorie:";
            this.lRefCategory.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lRefFamily
            // 
            this.lRefFamily.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefFamily.Location = new System.Drawing.Point (3, 28);
            this.lRefFamily.Name = "lRefFamily";
            this.lRefFamily.Size = new System.Drawing.Size (233, 13);
            this.lRefFamily.TabIndex = 0;
            this.lRefFamily.Text = "Familie:";
            this.lRefFamily.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lRefFamilySymbol
            // 
            this.lRefFamilySymbol.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefFamilySymbol.Location = new System.Drawing.Point (3, 51);
            this.lRefFamilySymbol.Name = "lRefFamilySymbol";
            this.lRefFamilySymbol.Size = new System.Drawing.Size (233, 13);
            this.lRefFamilySymbol.TabIndex = 0;
            this.lRefFamilySymbol.Text = "Typ: ";
            this.lRefFamilySymbol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // bReference
            // 
            this.bReference.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bReference.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.bReference.FlatAppearance.BorderSize = 2;
            this.bReference.Location = new System.Drawing.Point (39, 72);
            this.bReference.Name = "bReference";
            this.bReference.Size = new System.Drawing.Size (160, 27);
            this.bReference.TabIndex = 1;
            this.bReference.Text = "Referenzelement auswählen";
            this.bReference.UseVisualStyleBackColor = false;
            this.bReference.Click += new System.EventHandler (this.bReference_Click);
            // 
            // bReplace
            // 
            this.bReplace.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bReplace.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.bReplace.Enabled = false;
            this.bReplace.FlatAppearance.BorderColor = System.Drawing.SystemColors.MenuHighlight;
            this.bReplace.FlatAppearance.BorderSize = 2;
            this.bReplace.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.bReplace.Font = new System.Drawing.Font ("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.bReplace.Location = new System.Drawing.Point (28, 456);
            this.bReplace.Name = "bReplace";
            this.bReplace.Size = new System.Drawing.Size (194, 65);
            this.bReplace.TabIndex = 15;
            this.bReplace.Text = "Referenzelement erzetzen und die ausgewählte Parameter übertragen";
            this.bReplace.UseVisualStyleBackColor = false;
            this.bReplace.Click += new System.EventHandler (this.bReplace_Click);
            // 
            // gbParameters
            // 
            this.gbParameters.Controls.Add (this.dgvOverridableParameters);
            this.gbParameters.Controls.Add (this.gbFilterParameters);
            this.gbParameters.Controls.Add (this.lNumSelectedParameters);
            this.gbParameters.Controls.Add (this.lNumParameters);
            this.gbParameters.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gbParameters.Location = new System.Drawing.Point (260, 6);
            this.gbParameters.Margin = new System.Windows.Forms.Padding (3, 6, 3, 3);
            this.gbParameters.Name = "gbParameters";
            this.gbParameters.Size = new System.Drawing.Size (517, 522);
            this.gbParameters.TabIndex = 0;
            this.gbParameters.TabStop = false;
            this.gbParameters.Text = "Überschreibbare und nicht-schreibgeschützte Exemplarparameter";
            // 
            // gbFilterParameters
            // 
            this.gbFilterParameters.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gbFilterParameters.Controls.Add (this.tlpFilterSettings);
            this.gbFilterParameters.Enabled = false;
            this.gbFilterParameters.Location = new System.Drawing.Point (6, 375);
            this.gbFilterParameters.Name = "gbFilterParameters";
            this.gbFilterParameters.Size = new System.Drawing.Size (505, 142);
            this.gbFilterParameters.TabIndex = 0;
            this.gbFilterParameters.TabStop = false;
            this.gbFilterParameters.Text = "Filtereinstellungen";
            // 
            // tlpFilterSettings
            // 
            this.tlpFilterSettings.ColumnCount = 1;
            this.tlpFilterSettings.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpFilterSettings.Controls.Add (this.tlpFilterSettingsBottom, 0, 2);
            this.tlpFilterSettings.Controls.Add (this.tlpFilterSettingsMiddle, 0, 1);
            this.tlpFilterSettings.Controls.Add (this.tlpFilterSettingsUp, 0, 0);
            this.tlpFilterSettings.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpFilterSettings.Location = new System.Drawing.Point (3, 16);
            this.tlpFilterSettings.Name = "tlpFilterSettings";
            this.tlpFilterSettings.RowCount = 3;
            this.tlpFilterSettings.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 21.58635F));
            this.tlpFilterSettings.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 21.58635F));
            this.tlpFilterSettings.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 56.82731F));
            this.tlpFilterSettings.Size = new System.Drawing.Size (499, 123);
            this.tlpFilterSettings.TabIndex = 0;
            // 
            // tlpFilterSettingsBottom
            // 
            this.tlpFilterSettingsBottom.ColumnCount = 2;
            this.tlpFilterSettingsBottom.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 33F));
            this.tlpFilterSettingsBottom.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 67F));
            this.tlpFilterSettingsBottom.Controls.Add (this.gbParameterType, 0, 0);
            this.tlpFilterSettingsBottom.Controls.Add (this.gbSharedParameters, 1, 0);
            this.tlpFilterSettingsBottom.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpFilterSettingsBottom.Location = new System.Drawing.Point (0, 52);
            this.tlpFilterSettingsBottom.Margin = new System.Windows.Forms.Padding (0);
            this.tlpFilterSettingsBottom.Name = "tlpFilterSettingsBottom";
            this.tlpFilterSettingsBottom.RowCount = 1;
            this.tlpFilterSettingsBottom.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpFilterSettingsBottom.Size = new System.Drawing.Size (499, 71);
            this.tlpFilterSettingsBottom.TabIndex = 14;
            // 
            // gbParameterType
            // 
            this.gbParameterType.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gbParameterType.Controls.Add (this.cbString);
            this.gbParameterType.Controls.Add (this.cbNumber);
            this.gbParameterType.Location = new System.Drawing.Point (3, 3);
            this.gbParameterType.Name = "gbParameterType";
            this.gbParameterType.Size = new System.Drawing.Size (158, 65);
            this.gbParameterType.TabIndex = 0;
            this.gbParameterType.TabStop = false;
            this.gbParameterType.Text = "Parameter von Typ";
            // 
            // cbString
            // 
            this.cbString.AutoSize = true;
            this.cbString.Location = new System.Drawing.Point (7, 42);
            this.cbString.Name = "cbString";
            this.cbString.Size = new System.Drawing.Size (47, 17);
            this.cbString.TabIndex = 11;
            this.cbString.Text = "Text";
            this.cbString.UseVisualStyleBackColor = true;
            this.cbString.CheckedChanged += new System.EventHandler (this.cbString_CheckedChanged);
            // 
            // cbNumber
            // 
            this.cbNumber.AutoSize = true;
            this.cbNumber.Location = new System.Drawing.Point (7, 19);
            this.cbNumber.Name = "cbNumber";
            this.cbNumber.Size = new System.Drawing.Size (47, 17);
            this.cbNumber.TabIndex = 10;
            this.cbNumber.Text = "Zahl";
            this.cbNumber.UseVisualStyleBackColor = true;
            this.cbNumber.CheckedChanged += new System.EventHandler (this.cbNumber_CheckedChanged);
            // 
            // gbSharedParameters
            // 
            this.gbSharedParameters.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gbSharedParameters.Controls.Add (this.cbSharedParameters);
            this.gbSharedParameters.Controls.Add (this.cbOnlySharedParameters);
            this.gbSharedParameters.Location = new System.Drawing.Point (167, 3);
            this.gbSharedParameters.Name = "gbSharedParameters";
            this.gbSharedParameters.Size = new System.Drawing.Size (329, 65);
            this.gbSharedParameters.TabIndex = 0;
            this.gbSharedParameters.TabStop = false;
            this.gbSharedParameters.Text = "Gemeinsam genutzte Parameter";
            // 
            // cbSharedParameters
            // 
            this.cbSharedParameters.AutoSize = true;
            this.cbSharedParameters.Location = new System.Drawing.Point (7, 19);
            this.cbSharedParameters.Name = "cbSharedParameters";
            this.cbSharedParameters.Size = new System.Drawing.Size (222, 17);
            this.cbSharedParameters.TabIndex = 8;
            this.cbSharedParameters.Text = "Gemeinsam genutzte Parameter anzeigen";
            this.cbSharedParameters.UseVisualStyleBackColor = true;
            this.cbSharedParameters.CheckedChanged += new System.EventHandler (this.cbSharedParameters_CheckedChanged);
            // 
            // cbOnlySharedParameters
            // 
            this.cbOnlySharedParameters.AutoSize = true;
            this.cbOnlySharedParameters.Enabled = false;
            this.cbOnlySharedParameters.Location = new System.Drawing.Point (26, 42);
            this.cbOnlySharedParameters.Name = "cbOnlySharedParameters";
            this.cbOnlySharedParameters.Size = new System.Drawing.Size (240, 17);
            this.cbOnlySharedParameters.TabIndex = 9;
            this.cbOnlySharedParameters.Text = "Nur gemeinsam genutzte Parameter anzeigen";
            this.cbOnlySharedParameters.UseVisualStyleBackColor = true;
            this.cbOnlySharedParameters.CheckedChanged += new System.EventHandler (this.cbOnlySharedParameters_CheckedChanged);
            // 
            // tlpFilterSettingsMiddle
            // 
            this.tlpFilterSettingsMiddle.ColumnCount = 2;
            this.tlpFilterSettingsMiddle.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 76F));
            this.tlpFilterSettingsMiddle.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 24F));
            this.tlpFilterSettingsMiddle.Controls.Add (this.cbParametersInReference, 0, 0);
            this.tlpFilterSettingsMiddle.Controls.Add (this.bSelectNone, 1, 0);
            this.tlpFilterSettingsMiddle.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpFilterSettingsMiddle.Location = new System.Drawing.Point (0, 26);
            this.tlpFilterSettingsMiddle.Margin = new System.Windows.Forms.Padding (0);
            this.tlpFilterSettingsMiddle.Name = "tlpFilterSettingsMiddle";
            this.tlpFilterSettingsMiddle.RowCount = 1;
            this.tlpFilterSettingsMiddle.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpFilterSettingsMiddle.Size = new System.Drawing.Size (499, 26);
            this.tlpFilterSettingsMiddle.TabIndex = 14;
            // 
            // cbParametersInReference
            // 
            this.cbParametersInReference.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cbParametersInReference.AutoSize = true;
            this.cbParametersInReference.Location = new System.Drawing.Point (3, 4);
            this.cbParametersInReference.Name = "cbParametersInReference";
            this.cbParametersInReference.Size = new System.Drawing.Size (333, 17);
            this.cbParametersInReference.TabIndex = 7;
            this.cbParametersInReference.Text = "Parameter anzeigen, die nur im Referenzelement vorhanden sind.";
            this.cbParametersInReference.UseVisualStyleBackColor = true;
            this.cbParametersInReference.CheckedChanged += new System.EventHandler (this.cbParametersInReference_CheckedChanged);
            // 
            // bSelectNone
            // 
            this.bSelectNone.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.bSelectNone.Location = new System.Drawing.Point (397, 1);
            this.bSelectNone.Margin = new System.Windows.Forms.Padding (0);
            this.bSelectNone.Name = "bSelectNone";
            this.bSelectNone.Size = new System.Drawing.Size (102, 23);
            this.bSelectNone.TabIndex = 13;
            this.bSelectNone.Text = "Keine Auswählen";
            this.bSelectNone.UseVisualStyleBackColor = true;
            this.bSelectNone.Click += new System.EventHandler (this.bSelectNone_Click);
            // 
            // tlpFilterSettingsUp
            // 
            this.tlpFilterSettingsUp.ColumnCount = 2;
            this.tlpFilterSettingsUp.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 76F));
            this.tlpFilterSettingsUp.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 24F));
            this.tlpFilterSettingsUp.Controls.Add (this.cbCommonParameters, 0, 0);
            this.tlpFilterSettingsUp.Controls.Add (this.bSelectAll, 1, 0);
            this.tlpFilterSettingsUp.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpFilterSettingsUp.Location = new System.Drawing.Point (0, 0);
            this.tlpFilterSettingsUp.Margin = new System.Windows.Forms.Padding (0);
            this.tlpFilterSettingsUp.Name = "tlpFilterSettingsUp";
            this.tlpFilterSettingsUp.RowCount = 1;
            this.tlpFilterSettingsUp.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpFilterSettingsUp.Size = new System.Drawing.Size (499, 26);
            this.tlpFilterSettingsUp.TabIndex = 14;
            // 
            // cbCommonParameters
            // 
            this.cbCommonParameters.Anchor = System.Windows.Forms.AnchorStyles.Left;
            this.cbCommonParameters.AutoSize = true;
            this.cbCommonParameters.Location = new System.Drawing.Point (3, 4);
            this.cbCommonParameters.Name = "cbCommonParameters";
            this.cbCommonParameters.Size = new System.Drawing.Size (318, 17);
            this.cbCommonParameters.TabIndex = 6;
            this.cbCommonParameters.Text = "Parameter anzeigen, die in beiden Elementen vorhanden sind.";
            this.cbCommonParameters.UseVisualStyleBackColor = true;
            this.cbCommonParameters.CheckedChanged += new System.EventHandler (this.cbCommonParameters_CheckedChanged);
            // 
            // bSelectAll
            // 
            this.bSelectAll.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.bSelectAll.Location = new System.Drawing.Point (397, 1);
            this.bSelectAll.Margin = new System.Windows.Forms.Padding (0);
            this.bSelectAll.Name = "bSelectAll";
            this.bSelectAll.Size = new System.Drawing.Size (102, 23);
            this.bSelectAll.TabIndex = 12;
            this.bSelectAll.Text = "Alle Auswählen";
            this.bSelectAll.UseVisualStyleBackColor = true;
            this.bSelectAll.Click += new System.EventHandler (this.bSelectAll_Click);
            // 
            // lNumSelectedParameters
            // 
            this.lNumSelectedParameters.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.lNumSelectedParameters.Location = new System.Drawing.Point (291, 19);
            this.lNumSelectedParameters.Name = "lNumSelectedParameters";
            this.lNumSelectedParameters.Size = new System.Drawing.Size (220, 13);
            this.lNumSelectedParameters.TabIndex = 0;
            this.lNumSelectedParameters.Text = "Anzahl der ausgewählten Parameter:";
            this.lNumSelectedParameters.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lNumParameters
            // 
            this.lNumParameters.AutoSize = true;
            this.lNumParameters.Location = new System.Drawing.Point (6, 19);
            this.lNumParameters.Name = "lNumParameters";
            this.lNumParameters.Size = new System.Drawing.Size (111, 13);
            this.lNumParameters.TabIndex = 0;
            this.lNumParameters.Text = "Anzahl der Parameter:";
            // 
            // bReplaceOnlyParams
            // 
            this.bReplaceOnlyParams.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.bReplaceOnlyParams.BackColor = System.Drawing.SystemColors.ButtonHighlight;
            this.bReplaceOnlyParams.Enabled = false;
            this.bReplaceOnlyParams.FlatAppearance.BorderColor = System.Drawing.SystemColors.MenuHighlight;
            this.bReplaceOnlyParams.FlatAppearance.BorderSize = 2;
            this.bReplaceOnlyParams.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.bReplaceOnlyParams.Font = new System.Drawing.Font ("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.bReplaceOnlyParams.Location = new System.Drawing.Point (28, 405);
            this.bReplaceOnlyParams.Name = "bReplaceOnlyParams";
            this.bReplaceOnlyParams.Size = new System.Drawing.Size (194, 45);
            this.bReplaceOnlyParams.TabIndex = 14;
            this.bReplaceOnlyParams.Text = "Nur ausgewählte Parameter übertragen";
            this.bReplaceOnlyParams.UseVisualStyleBackColor = false;
            this.bReplaceOnlyParams.Click += new System.EventHandler (this.bReplaceOnlyParams_Click);
            // 
            // tlpBase
            // 
            this.tlpBase.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tlpBase.ColumnCount = 2;
            this.tlpBase.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 33F));
            this.tlpBase.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 67F));
            this.tlpBase.Controls.Add (this.gbParameters, 1, 0);
            this.tlpBase.Controls.Add (this.tlpLeftSide, 0, 0);
            this.tlpBase.Location = new System.Drawing.Point (12, 12);
            this.tlpBase.Name = "tlpBase";
            this.tlpBase.RowCount = 1;
            this.tlpBase.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpBase.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Absolute, 20F));
            this.tlpBase.Size = new System.Drawing.Size (780, 531);
            this.tlpBase.TabIndex = 0;
            // 
            // tlpLeftSide
            // 
            this.tlpLeftSide.ColumnCount = 1;
            this.tlpLeftSide.ColumnStyles.Add (new System.Windows.Forms.ColumnStyle (System.Windows.Forms.SizeType.Percent, 100F));
            this.tlpLeftSide.Controls.Add (this.gbReferenceElement, 0, 0);
            this.tlpLeftSide.Controls.Add (this.bReplace, 0, 3);
            this.tlpLeftSide.Controls.Add (this.gbTargetElement, 0, 1);
            this.tlpLeftSide.Controls.Add (this.bReplaceOnlyParams, 0, 2);
            this.tlpLeftSide.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tlpLeftSide.Location = new System.Drawing.Point (3, 3);
            this.tlpLeftSide.Name = "tlpLeftSide";
            this.tlpLeftSide.RowCount = 4;
            this.tlpLeftSide.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 32F));
            this.tlpLeftSide.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Percent, 68F));
            this.tlpLeftSide.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Absolute, 51F));
            this.tlpLeftSide.RowStyles.Add (new System.Windows.Forms.RowStyle (System.Windows.Forms.SizeType.Absolute, 71F));
            this.tlpLeftSide.Size = new System.Drawing.Size (251, 525);
            this.tlpLeftSide.TabIndex = 0;
            // 
            // TypeAndParametersOverriderForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF (6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size (804, 555);
            this.Controls.Add (this.tlpBase);
            this.Font = new System.Drawing.Font ("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.MinimumSize = new System.Drawing.Size (820, 594);
            this.Name = "TypeAndParametersOverriderForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
            this.Text = "Familientyp/Parameter Tausch";
            ((System.ComponentModel.ISupportInitialize)(this.dgvOverridableParameters)).EndInit ();
            this.gbTargetElement.ResumeLayout (false);
            this.tlpTargetElement.ResumeLayout (false);
            this.gbMultipleElements.ResumeLayout (false);
            this.tlpOtherTargetElements.ResumeLayout (false);
            this.gbReferenceElement.ResumeLayout (false);
            this.tlpReferenceElement.ResumeLayout (false);
            this.gbParameters.ResumeLayout (false);
            this.gbParameters.PerformLayout ();
            this.gbFilterParameters.ResumeLayout (false);
            this.tlpFilterSettings.ResumeLayout (false);
            this.tlpFilterSettingsBottom.ResumeLayout (false);
            this.gbParameterType.ResumeLayout (false);
            this.gbParameterType.PerformLayout ();
            this.gbSharedParameters.ResumeLayout (false);
            this.gbSharedParameters.PerformLayout ();
            this.tlpFilterSettingsMiddle.ResumeLayout (false);
            this.tlpFilterSettingsMiddle.PerformLayout ();
            this.tlpFilterSettingsUp.ResumeLayout (false);
            this.tlpFilterSettingsUp.PerformLayout ();
            this.tlpBase.ResumeLayout (false);
            this.tlpLeftSide.ResumeLayout (false);
            this.ResumeLayout (false);
        }

        #endregion

        #endregion
    }
}
