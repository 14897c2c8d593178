/*
 * Lets the user edit an ordered list of sort levels in a grid. Each level pairs a column key with
 * an ascending or descending order. SortColumnsForm edits a caller's SortInfo directly. Every add,
 * delete or move changes SortInfo first and then rebuilds all grid rows from it, while cell edits
 * are written back into the SortLevel with the same index. OK closes with DialogResult.OK only
 * after SortInfo.Validate passes. SortOrderTypeConverter maps SortOrderType values to and from
 * localized display strings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.Diagnostics.Contracts;

namespace FenroNor.PlantToolsCommon.Sort {
    using FenroNor.PlantToolsCommon.Resources;

    public class SortColumnsForm : Form {
        /// <summary>
        /// The caller's object, edited in place as the user works; the form keeps no copy of it.
        /// </summary>
        readonly SortInfo m_sortInfo;
        /// <summary>
        /// Set while UpdateGridView refills rows. The CellValueChanged and CurrentCellChanged
        /// handlers ignore events raised by those programmatic row changes, so the rebuild does not
        /// write back into SortLevels.
        /// </summary>
        bool m_populatingGridView;

        IContainer components;
        Button m_addLevelBtn;
        Button m_deleteLevelBtn;
        Button m_cancelBtn;
        Button m_okBtn;
        DBufferedTableLayoutPanel m_topTableLayoutPanel;
        Button m_upBtn;
        Button m_downBtn;
        DataGridView m_dataGridView;
        DBufferedTableLayoutPanel m_bottomTableLayoutPanel;

        /// <summary>
        /// Order matters. Controls must exist before InitDataGrid adds columns, and the two columns
        /// must exist before UpdateGridView adds two-value rows. UpdateUpDownButtons runs last
        /// because it reads the resulting current row.
        /// </summary>
        public SortColumnsForm(SortInfo sortInfo) {
            InitializeComponent();
            m_sortInfo = sortInfo;
            InitDataGrid();
            SetVisualStyle();
            Localize();
            UpdateGridView();
            UpdateUpDownButtons();
        }

        void InitDataGrid() {
            m_dataGridView.AutoGenerateColumns = false;

            // Column column
            var columnColumn = new DataGridViewComboBoxColumn();
            columnColumn.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox;
            columnColumn.Name = "Column";
            columnColumn.HeaderText = PlantToolsCommon.Column;

            // Cells store the dictionary key and show the dictionary value. For example, an entry
            // {"Tag", "Tag number"} stores "Tag" in the cell and displays "Tag number".
            var columnsDataTable = new DataTable();
            columnsDataTable.Columns.Add("Name");
            columnsDataTable.Columns.Add("DisplayName");
            foreach(var colPair in m_sortInfo.AvailableColumns) {
                columnsDataTable.Rows.Add(new object[] {colPair.Key, colPair.Value});
            }

            columnColumn.DataSource = columnsDataTable;
            columnColumn.ValueMember = "Name";
            columnColumn.DisplayMember = "DisplayName";

            m_dataGridView.Columns.Add(columnColumn);

            // Order column
            var orderColumn = new DataGridViewComboBoxColumn();
            orderColumn.DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox;
            orderColumn.Name = "SortOrder";
            orderColumn.HeaderText = PlantToolsCommon.Order;

            // Columns added by name alone are string-typed, so the Name column holds the enum's
            // name, e.g. "Ascending". This matches the ToString() values that UpdateGridView puts
            // in cells and that CellValueChanged parses back. None is not offered as a choice.
            var orderDataTable = new DataTable();
            orderDataTable.Columns.Add("Name");
            orderDataTable.Columns.Add("DisplayName");
            var converter = TypeDescriptor.GetConverter(typeof(SortOrderType));
            orderDataTable.Rows.Add(new object[] { SortOrderType.Ascending, converter.ConvertToString(SortOrderType.Ascending) });
            orderDataTable.Rows.Add(new object[] { SortOrderType.Descending, converter.ConvertToString(SortOrderType.Descending) });
            orderColumn.DataSource = orderDataTable;
            orderColumn.ValueMember = "Name";
            orderColumn.DisplayMember = "DisplayName";

            m_dataGridView.Columns.Add(orderColumn);
        }

        void Localize() {
            Text = PlantToolsCommon.ExtendedSorting;
            m_okBtn.Text = PlantToolsCommon.OK;
            m_cancelBtn.Text = PlantToolsCommon.Cancel;
            m_addLevelBtn.Text = PlantToolsCommon.AddLevel;
            m_deleteLevelBtn.Text = PlantToolsCommon.DeleteLevel;
        }

        void SetVisualStyle() {
            // Each button gets its own ImageList registered with components, so Dispose releases
            // it with the form.
            m_addLevelBtn.ImageList = new ImageList(components);
            m_addLevelBtn.ImageList.Images.Add(PlantToolsCommon.NewImage);
            m_addLevelBtn.ImageList.TransparentColor = System.Drawing.Color.White;
            m_addLevelBtn.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            m_addLevelBtn.ImageIndex = 0;
            m_addLevelBtn.ImageList.ImageSize = PlantToolsCommon.NewImage.Size;

            m_deleteLevelBtn.ImageList = new ImageList(components);
            m_deleteLevelBtn.ImageList.Images.Add(PlantToolsCommon.DeleteImage);
            m_deleteLevelBtn.ImageList.TransparentColor = System.Drawing.Color.White;
            m_deleteLevelBtn.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            m_deleteLevelBtn.ImageIndex = 0;
            m_deleteLevelBtn.ImageList.ImageSize = PlantToolsCommon.DeleteImage.Size;

            m_upBtn.ImageList = new ImageList(components);
            m_upBtn.ImageList.Images.Add(PlantToolsCommon.UpImage);
            m_upBtn.ImageList.TransparentColor = System.Drawing.Color.White;
            m_upBtn.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
            m_upBtn.ImageIndex = 0;
            m_upBtn.ImageList.ImageSize = PlantToolsCommon.UpImage.Size;

            m_downBtn.ImageList = new ImageList(components);
            m_downBtn.ImageList.Images.Add(PlantToolsCommon.DownImage);
            m_downBtn.ImageList.TransparentColor = System.Drawing.Color.White;
            m_downBtn.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter;
            m_downBtn.ImageIndex = 0;
            m_downBtn.ImageList.ImageSize = PlantToolsCommon.DownImage.Size;
        }

        /// <summary>
        /// Rebuilds every row from SortLevels, so grid row i always corresponds to SortLevels[i].
        /// The finally block clears the flag and resumes layout even if adding a row throws.
        /// </summary>
        void UpdateGridView() {
            try {
                m_dataGridView.SuspendLayout();
                m_populatingGridView = true;
                m_dataGridView.Rows.Clear();
                foreach(var sortLevel in m_sortInfo.SortLevels) {
                    object sortOrder = null;
                    // A None order becomes a null cell, so the combo shows blank rather than a
                    // value missing from the order table.
                    if(sortLevel.SortOrder != SortOrderType.None) {
                        sortOrder = sortLevel.SortOrder.ToString();
                    }
                    m_dataGridView.Rows.Add(new object[] {sortLevel.Column, sortOrder});
                }
            } finally {
                m_populatingGridView = false;
                m_dataGridView.ResumeLayout();
            }
        }

        /// <summary>
        /// Up is enabled only when the current row is not the first, and Down only when it is not
        /// the last. For example, with 3 rows and current index 2, Up is enabled and Down is
        /// disabled because 2 &lt; 2 is false.
        /// </summary>
        void UpdateUpDownButtons() {
            if(m_dataGridView.CurrentRow == null) {
                m_upBtn.Enabled = false;
                m_downBtn.Enabled = false;
                return;
            }

            m_upBtn.Enabled = m_dataGridView.CurrentRow.Index > 0;
            m_downBtn.Enabled = m_dataGridView.CurrentRow.Index < m_dataGridView.Rows.Count - 1;
        }

        /// <summary>
        /// A new level has no column and the Ascending order. After the rebuild, its last row is
        /// selected; setting CurrentCell with the flag already cleared also refreshes the Up/Down
        /// buttons.
        /// </summary>
        void OnAddLevelBtn_Click(object sender, EventArgs e) {
            m_sortInfo.AddLevel();
            UpdateGridView();
            if(m_dataGridView.Rows.Count > 0) {
                m_dataGridView.CurrentCell = m_dataGridView.Rows[m_dataGridView.Rows.Count - 1].Cells[0];
            }
        }

        void OnDeleteLevelBtn_Click(object sender, EventArgs e) {
            if(m_dataGridView.CurrentRow != null) {
                // Captured before the rebuild, because clearing the rows resets the current row.
                var index = m_dataGridView.CurrentRow.Index;
                m_sortInfo.DeleteLevel(m_dataGridView.CurrentRow.Index);
                UpdateGridView();
                // Selection stays at the same index, which now holds the following level, or falls
                // back to the new last row. For example, deleting index 2 of 3 leaves 2 rows;
                // since 2 < 2 fails, row 1 is selected.
                if(index < m_dataGridView.Rows.Count) {
                    m_dataGridView.CurrentCell = m_dataGridView.Rows[index].Cells[0];
                } else if(m_dataGridView.Rows.Count > 0) {
                    m_dataGridView.CurrentCell = m_dataGridView.Rows[m_dataGridView.Rows.Count - 1].Cells[0];
                }
            }
        }

        /// <summary>
        /// Handling the event stops the grid from showing its default error dialog, e.g. for a cell
        /// value not found in a combo column's data source.
        /// </summary>
        void OnDataGridView_DataError(object sender, DataGridViewDataErrorEventArgs e) {
            e.Cancel = true;
        }

        void OnDataGridView_CellValueChanged(object sender, DataGridViewCellEventArgs e) {
            if(m_populatingGridView) return;
            // The bounds checks exclude header events (row -1) and rows with no matching level.
            if(e.RowIndex > -1 && e.RowIndex < m_dataGridView.Rows.Count && e.RowIndex < m_sortInfo.SortLevels.Count) {
                var level = m_sortInfo.SortLevels[e.RowIndex];
                var cell = m_dataGridView.Rows[e.RowIndex].Cells[e.ColumnIndex];
                if(e.ColumnIndex == 0) {
                    // The cast yields null for a cleared or non-string value; IsValid later
                    // rejects such a level.
                    level.Column = cell.Value as string;
                } else if(e.ColumnIndex == 1) {
                    // The cell holds the order table's Name value, e.g. "Descending", which is
                    // parsed back into the enum.
                    var order = (SortOrderType) Enum.Parse(typeof(SortOrderType), (string) cell.Value);
                    level.SortOrder = order;
                }
            }
        }

        void OnOkBtn_Click(object sender, EventArgs e) {
            // Validate throws on the first problem it finds. The message is shown and the dialog
            // stays open for correction.
            try {
                m_sortInfo.Validate();
            } catch(ValidationException ex) {
                UserMessage.ShowError(this, PlantToolsCommon.Sort, ex.Message);
                return;
            }

            DialogResult = DialogResult.OK;
            Close();
        }

        void OnCancelBtn_Click(object sender, EventArgs e) {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        void OnDataGridView_CurrentCellChanged(object sender, EventArgs e) {
            // Skipped during rebuilds, when the current cell changes repeatedly. Callers that set
            // the selection afterwards refresh the buttons themselves.
            if(!m_populatingGridView) {
                UpdateUpDownButtons();
            }
        }

        void OnUpBtn_Click(object sender, EventArgs e) {
            // The moved level is reselected at its new index. For example, moving row 2 up swaps
            // list entries 1 and 2 and selects row 1.
            if(m_dataGridView.CurrentRow != null && m_dataGridView.CurrentRow.Index > 0) {
                var oldIndex = m_dataGridView.CurrentRow.Index;
                m_sortInfo.MoveLevelUp(oldIndex);
                UpdateGridView();
                m_dataGridView.CurrentCell = m_dataGridView.Rows[oldIndex - 1].Cells[0];
                UpdateUpDownButtons();
            }
        }

        void OnDownBtn_Click(object sender, EventArgs e) {
            // Mirrors OnUpBtn_Click. The guard excludes the last row, so oldIndex + 1 is always an
            // existing row after the rebuild.
            if(m_dataGridView.CurrentRow != null && m_dataGridView.CurrentRow.Index < m_dataGridView.Rows.Count - 1) {
                var oldIndex = m_dataGridView.CurrentRow.Index;
                m_sortInfo.MoveLevelDown(oldIndex);
                UpdateGridView();
                m_dataGridView.CurrentCell = m_dataGridView.Rows[oldIndex + 1].Cells[0];
                UpdateUpDownButtons();
            }
        }

        protected override void Dispose(bool disposing) {
            // components owns the ImageLists created in SetVisualStyle.
            if(disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the controls, lays them out and wires the event handlers. The rest of the
        /// constructor depends on these fields. CancelButton maps the Esc key to m_cancelBtn.
        /// </summary>
        void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.m_dataGridView = new DataGridView();
            this.m_bottomTableLayoutPanel = new DBufferedTableLayoutPanel();
            this.m_okBtn = new Button();
            this.m_cancelBtn = new Button();
            this.m_topTableLayoutPanel = new DBufferedTableLayoutPanel();
            this.m_addLevelBtn = new Button();
            this.m_deleteLevelBtn = new Button();
            this.m_upBtn = new Button();
            this.m_downBtn = new Button();
            ((ISupportInitialize)(this.m_dataGridView)).BeginInit();
            this.m_bottomTableLayoutPanel.SuspendLayout();
            this.m_topTableLayoutPanel.SuspendLayout();
            this.SuspendLayout();
            //
            // m_dataGridView
            //
            this.m_dataGridView.AllowUserToAddRows = false;
            this.m_dataGridView.AllowUserToDeleteRows = false;
            this.m_dataGridView.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.m_dataGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.m_dataGridView.BackgroundColor = System.Drawing.Color.White;
            this.m_dataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.m_dataGridView.GridColor = System.Drawing.Color.LightGray;
            this.m_dataGridView.Location = new System.Drawing.Point(12, 43);
            this.m_dataGridView.MultiSelect = false;
            this.m_dataGridView.Name = "m_dataGridView";
            this.m_dataGridView.RowHeadersWidth = 25;
            this.m_dataGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing;
            this.m_dataGridView.RowTemplate.Height = 24;
            this.m_dataGridView.Size = new System.Drawing.Size(372, 189);
            this.m_dataGridView.TabIndex = 0;
            this.m_dataGridView.CellValueChanged += new DataGridViewCellEventHandler(this.OnDataGridView_CellValueChanged);
            this.m_dataGridView.CurrentCellChanged += new EventHandler(this.OnDataGridView_CurrentCellChanged);
            this.m_dataGridView.DataError += new DataGridViewDataErrorEventHandler(this.OnDataGridView_DataError);
            //
            // m_bottomTableLayoutPanel
            //
            this.m_bottomTableLayoutPanel.Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.m_bottomTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_bottomTableLayoutPanel.ColumnCount = 3;
            this.m_bottomTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.m_bottomTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_bottomTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_bottomTableLayoutPanel.Controls.Add(this.m_okBtn, 1, 0);
            this.m_bottomTableLayoutPanel.Controls.Add(this.m_cancelBtn, 2, 0);
            this.m_bottomTableLayoutPanel.Location = new System.Drawing.Point(9, 238);
            this.m_bottomTableLayoutPanel.Name = "m_bottomTableLayoutPanel";
            this.m_bottomTableLayoutPanel.RowCount = 1;
            this.m_bottomTableLayoutPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            this.m_bottomTableLayoutPanel.Size = new System.Drawing.Size(375, 32);
            this.m_bottomTableLayoutPanel.TabIndex = 6;
            //
            // m_okBtn
            //
            this.m_okBtn.AutoSize = true;
            this.m_okBtn.Dock = DockStyle.Fill;
            this.m_okBtn.Location = new System.Drawing.Point(216, 3);
            this.m_okBtn.Name = "m_okBtn";
            this.m_okBtn.Size = new System.Drawing.Size(75, 26);
            this.m_okBtn.TabIndex = 4;
            this.m_okBtn.Text = "OK";
            this.m_okBtn.UseVisualStyleBackColor = true;
            this.m_okBtn.Click += new EventHandler(this.OnOkBtn_Click);
            //
            // m_cancelBtn
            //
            this.m_cancelBtn.AutoSize = true;
            this.m_cancelBtn.DialogResult = DialogResult.Cancel;
            this.m_cancelBtn.Dock = DockStyle.Fill;
            this.m_cancelBtn.Location = new System.Drawing.Point(297, 3);
            this.m_cancelBtn.Name = "m_cancelBtn";
            this.m_cancelBtn.Size = new System.Drawing.Size(75, 26);
            this.m_cancelBtn.TabIndex = 3;
            this.m_cancelBtn.Text = "Cancel";
            this.m_cancelBtn.UseVisualStyleBackColor = true;
            this.m_cancelBtn.Click += new EventHandler(this.OnCancelBtn_Click);
            //
            // m_topTableLayoutPanel
            //
            this.m_topTableLayoutPanel.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            this.m_topTableLayoutPanel.BackColor = System.Drawing.Color.Transparent;
            this.m_topTableLayoutPanel.ColumnCount = 5;
            this.m_topTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_topTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_topTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_topTableLayoutPanel.ColumnStyles.Add(new ColumnStyle());
            this.m_topTableLayoutPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            this.m_topTableLayoutPanel.Controls.Add(this.m_addLevelBtn, 0, 0);
            this.m_topTableLayoutPanel.Controls.Add(this.m_deleteLevelBtn, 1, 0);
            this.m_topTableLayoutPanel.Controls.Add(this.m_upBtn, 2, 0);
            this.m_topTableLayoutPanel.Controls.Add(this.m_downBtn, 3, 0);
            this.m_topTableLayoutPanel.Location = new System.Drawing.Point(9, 6);
            this.m_topTableLayoutPanel.Name = "m_topTableLayoutPanel";
            this.m_topTableLayoutPanel.RowCount = 1;
            this.m_topTableLayoutPanel.RowStyles.Add(new RowStyle());
            this.m_topTableLayoutPanel.Size = new System.Drawing.Size(372, 31);
            this.m_topTableLayoutPanel.TabIndex = 5;
            //
            // m_addLevelBtn
            //
            this.m_addLevelBtn.AutoSize = true;
            this.m_addLevelBtn.Dock = DockStyle.Fill;
            this.m_addLevelBtn.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.m_addLevelBtn.Location = new System.Drawing.Point(3, 3);
            this.m_addLevelBtn.Name = "m_addLevelBtn";
            this.m_addLevelBtn.Size = new System.Drawing.Size(117, 27);
            this.m_addLevelBtn.TabIndex = 1;
            this.m_addLevelBtn.Text = "Add level";
            this.m_addLevelBtn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.m_addLevelBtn.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.m_addLevelBtn.UseVisualStyleBackColor = true;
            this.m_addLevelBtn.Click += new EventHandler(this.OnAddLevelBtn_Click);
            //
            // m_deleteLevelBtn
            //
            this.m_deleteLevelBtn.AutoSize = true;
            this.m_deleteLevelBtn.Dock = DockStyle.Fill;
            this.m_deleteLevelBtn.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.m_deleteLevelBtn.Location = new System.Drawing.Point(126, 3);
            this.m_deleteLevelBtn.Name = "m_deleteLevelBtn";
            this.m_deleteLevelBtn.Size = new System.Drawing.Size(117, 27);
            this.m_deleteLevelBtn.TabIndex = 2;
            this.m_deleteLevelBtn.Text = "Delete level";
            this.m_deleteLevelBtn.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.m_deleteLevelBtn.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.m_deleteLevelBtn.UseVisualStyleBackColor = true;
            this.m_deleteLevelBtn.Click += new EventHandler(this.OnDeleteLevelBtn_Click);
            //
            // m_upBtn
            //
            this.m_upBtn.Location = new System.Drawing.Point(249, 3);
            this.m_upBtn.Name = "m_upBtn";
            this.m_upBtn.Size = new System.Drawing.Size(25, 25);
            this.m_upBtn.TabIndex = 3;
            this.m_upBtn.UseVisualStyleBackColor = true;
            this.m_upBtn.Click += new EventHandler(this.OnUpBtn_Click);
            //
            // m_downBtn
            //
            this.m_downBtn.Location = new System.Drawing.Point(280, 3);
            this.m_downBtn.Name = "m_downBtn";
            this.m_downBtn.Size = new System.Drawing.Size(25, 25);
            this.m_downBtn.TabIndex = 4;
            this.m_downBtn.UseVisualStyleBackColor = true;
            this.m_downBtn.Click += new EventHandler(this.OnDownBtn_Click);
            //
            // SortColumnsForm
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.m_cancelBtn;
            this.ClientSize = new System.Drawing.Size(396, 270);
            this.Controls.Add(this.m_bottomTableLayoutPanel);
            this.Controls.Add(this.m_topTableLayoutPanel);
            this.Controls.Add(this.m_dataGridView);
            this.DoubleBuffered = true;
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(400, 250);
            this.Name = "SortColumnsForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Sort";
            ((ISupportInitialize)(this.m_dataGridView)).EndInit();
            this.m_bottomTableLayoutPanel.ResumeLayout(false);
            this.m_bottomTableLayoutPanel.PerformLayout();
            this.m_topTableLayoutPanel.ResumeLayout(false);
            this.m_topTableLayoutPanel.PerformLayout();
            this.ResumeLayout(false);
        }
    }

    /// <summary>
    /// Holds the selectable columns (key to display name) and the ordered list of levels. Both are
    /// exposed as the live collections, so the form's edits act on them directly.
    /// </summary>
    public class SortInfo {
        readonly Dictionary<string, string> m_availableColumns;
        readonly List<SortLevel> m_sortLevels = new List<SortLevel>();

        public SortInfo(Dictionary<string, string> columns) {
            m_availableColumns = columns;
        }

        public Dictionary<string, string> AvailableColumns {
            get { return m_availableColumns; }
        }

        public List<SortLevel> SortLevels {
            get { return m_sortLevels; }
        }

        public SortLevel AddLevel() {
            var level = new SortLevel();
            SortLevels.Add(level);
            return level;
        }

        /// <summary>
        /// Out-of-range indexes are ignored rather than thrown.
        /// </summary>
        public void DeleteLevel(int levelIndex) {
            if(levelIndex >= 0 && levelIndex < SortLevels.Count) {
                SortLevels.RemoveAt(levelIndex);
            }
        }

        /// <summary>
        /// Returns the first level whose Column equals the argument, so with duplicates the earlier
        /// level wins; returns null when no level matches.
        /// </summary>
        public SortLevel GetLevelForColumn(string column) {
            foreach(var level in m_sortLevels) {
                if(level.Column == column) {
                    return level;
                }
            }
            return null;
        }

        /// <summary>
        /// Checks in this order: at least one level exists, every level is complete, and no column
        /// is used twice. The first failure throws ValidationException with a localized message.
        /// </summary>
        internal void Validate() {
            if(m_sortLevels.Count == 0) {
                throw new ValidationException(PlantToolsCommon.Msg_NoSortLevel);
            }

            foreach(var level in SortLevels) {
                if(!level.IsValid) {
                    throw new ValidationException(PlantToolsCommon.Msg_SortLevelsIncomplete);
                }
            }
            foreach(var level in SortLevels) {
                foreach(var otherLevel in SortLevels) {
                    // Every pair is compared by reference, so each level is checked against all
                    // others. The message uses the display name when the key is known. For
                    // example, two levels on "Tag" report "Tag number".
                    if(level != otherLevel && level.Column == otherLevel.Column) {
                        var columnName = level.Column;
                        if(m_availableColumns.ContainsKey(level.Column)) {
                            columnName = m_availableColumns[level.Column];
                        }

                        throw new ValidationException(string.Format(PlantToolsCommon.Msg_ColumnMultipleSort, columnName));
                    }
                }
            }
        }

        /// <summary>
        /// Move level up
        /// </summary>
        internal void MoveLevelUp(int index) {
            // Remove and insert at index - 1 swaps the level with its predecessor. For example,
            // [A, B, C] with index 2 becomes [A, C, B]. Index 0 and out-of-range indexes leave the
            // list unchanged.
            if(index > 0 && index < m_sortLevels.Count) {
                var level = m_sortLevels[index];
                m_sortLevels.RemoveAt(index);
                m_sortLevels.Insert(index - 1, level);
            }
        }

        /// <summary>
        /// Move level down
        /// </summary>
        internal void MoveLevelDown(int index) {
            // The last index is excluded because nothing lies below it. For example, [A, B, C]
            // with index 0 becomes [B, A, C].
            if(index >= 0 && index < m_sortLevels.Count - 1) {
                var level = m_sortLevels[index];
                m_sortLevels.RemoveAt(index);
                m_sortLevels.Insert(index + 1, level);
            }
        }
    }

    public class SortLevel {
        /// <summary>
        /// A new level starts as Ascending with a null column, so it stays invalid until a column
        /// is chosen.
        /// </summary>
        SortOrderType m_sortOrder = SortOrderType.Ascending;
        string m_column;

        public string Column {
            get { return m_column; }
            set { m_column = value; }
        }

        public SortOrderType SortOrder {
            get { return m_sortOrder; }
            set { m_sortOrder = value; }
        }

        public bool IsValid {
            // Complete only with a non-empty column and an explicit order.
            get { return !string.IsNullOrEmpty(m_column) && m_sortOrder != SortOrderType.None; }
        }
    }

    public class SortOrderTypeConverter : EnumConverter {
        public SortOrderTypeConverter(Type enumType) : base(enumType) { }

        /// <summary>
        /// Non-null values converted to string return the localized text for each of the three
        /// values; an unknown value asserts and yields an empty string. Other conversions fall
        /// through to EnumConverter.
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType) {
            if(null != value && destinationType == typeof(string)) {
                var orderType = (SortOrderType) value;
                switch(orderType) {
                    case SortOrderType.None:
                        return PlantToolsCommon.SortOrder_None;
                    case SortOrderType.Ascending:
                        return PlantToolsCommon.SortOrder_Ascending;
                    case SortOrderType.Descending:
                        return PlantToolsCommon.SortOrder_Descending;
                    default:
                        Contract.Assert(false);
                        return string.Empty;
                }
            }

            return base.ConvertTo(context, culture, value, destinationType);
        }

        public override Object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, Object value) {
            // Matches the localized ascending and descending texts exactly. Any other string,
            // including the None text, yields None.
            if(null != value && value.GetType() == typeof(string)) {
                var str = value as string;
                if(PlantToolsCommon.SortOrder_Ascending == str) {
                    return SortOrderType.Ascending;
                } else if(PlantToolsCommon.SortOrder_Descending == str) {
                    return SortOrderType.Descending;
                } else {
                    return SortOrderType.None;
                }
            }
            return base.ConvertFrom(context, culture, value);
        }
    }
}
