/*
 * A Windows Forms dialog that describes three Revit family instances: the template's reference,
 * the template element and the new copy's reference. The parameterless constructor builds the
 * controls and then swaps the designer's placeholder texts for resource strings. The
 * three-argument constructor chains to it before filling each group box with the instance name and
 * its level or host work plane. No result is returned; the form only shows text.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Referenced_Element_Planer.Properties;

namespace Referenced_Element_Planer.Forms


{
    /// <summary>Ein <see cref="Form"/> um einen Infoscreen an den Benutzer auszugeben.</summary>
    public class ErrorMessageForm : Form
    {
        private System.ComponentModel.IContainer components;
        private PictureBox pictureBox1;
        private System.Windows.Forms.Label lErrorMessage1;
        private System.Windows.Forms.GroupBox gbRef;
        private System.Windows.Forms.Label lRefLevel;
        private System.Windows.Forms.Label lRefElem;
        private System.Windows.Forms.GroupBox gbDep;
        private System.Windows.Forms.Label lDepLevel;
        private System.Windows.Forms.Label lDepElem;
        private System.Windows.Forms.GroupBox gbTar;
        private System.Windows.Forms.Label lTarLevel;
        private System.Windows.Forms.Label lTarElem;
        private System.Windows.Forms.Label lErrorMessage2;
        private System.Windows.Forms.Label label1;

        /// <summary>Konstruktor der <see cref="ErrorMessageForm"/>-Klasse.</summary>
        public ErrorMessageForm()
        {
            InitializeComponent();

            // Must run after InitializeComponent, because the controls it writes to are null until
            // created there.
            SetControlsTextes();
        }

        /// <summary>Konstruktor der <see cref="ErrorMessageForm"/>-Klasse.</summary>
        /// <param name="reference">Die Referenz-Vorlage.</param>
        /// <param name="dependent">Das gemessene Vorlage-Element.</param>
        /// <param name="target">Die Referenz des neuen Exemplars.</param>
        public ErrorMessageForm(FamilyInstance reference, FamilyInstance dependent, FamilyInstance target)
            : this()
        {
            // All three arguments must be non-null, since their Name and Symbol are read without
            // checks.
            lRefElem.Text = reference.Name;
            // Work-plane-based families show their host's name through WorkPlaneText, and all
            // others show their level's name through LevelText. For example, a work-plane-based
            // instance with no host shows WorkPlaneText formatted with "-".
            if (reference.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
            {
                lRefLevel.Text = String.Format(Resources.VelvaTro.WorkPlaneText, (reference.Host != null ? reference.Host.Name : "-"));
            }
            else
            {
                // GetLevel is called once for the null test and again for the name, so a null
                // result falls back to "-".
                lRefLevel.Text = String.Format(Resources.VelvaTro.LevelText, (reference.GetLevel() != null ? reference.GetLevel().Name : "-"));
            }

            // The template element uses the same name and level-or-host rule as the reference
            // above.
            lDepElem.Text = dependent.Name;
            if (dependent.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
            {
                lDepLevel.Text = String.Format(Resources.VelvaTro.WorkPlaneText, (dependent.Host != null ? dependent.Host.Name : "-"));
            }
            else
            {
                lDepLevel.Text = String.Format(Resources.VelvaTro.LevelText, (dependent.GetLevel() != null ? dependent.GetLevel().Name : "-"));
            }

            // The new copy's reference uses the same rule, filling the third group box.
            lTarElem.Text = target.Name;
            if (target.Symbol.Family.FamilyPlacementType.Equals(FamilyPlacementType.WorkPlaneBased))
            {
                lTarLevel.Text = String.Format(Resources.VelvaTro.WorkPlaneText, (target.Host != null ? target.Host.Name : "-"));
            }
            else
            {
                lTarLevel.Text = String.Format(Resources.VelvaTro.LevelText, (target.GetLevel() != null ? target.GetLevel().Name : "-"));
            }
        }

        /// <summary>Metod zur Initialisierung der Textinhalte.</summary>
        private void SetControlsTextes()
        {
            // These resource strings replace the designer defaults such as "Fehler" and "Referenz
            // der Vorlage".
            Text = Resources.VelvaTro.ErrorTitle;
            gbRef.Text = Resources.VelvaTro.TemplatesReference;
            gbDep.Text = Resources.VelvaTro.TemplateElement;
            gbTar.Text = Resources.VelvaTro.ReferencesOfNewCopy;
            lErrorMessage2.Text = Resources.VelvaTro.TheAssociatedLevelConNotBeFound;
            // Unlike the other texts, this one is fixed German text rather than a resource, and
            // the string has no placeholders, so Format returns it unchanged.
            label1.Text = String.Format("- Bitte stellen Sie sicher, dass sowohl die Referenz der Vorlage als auch die Referenz der neuen Exemplare gültige Ebenen haben.\n\n" +
                "-Bitte prüfen Sie, ob das Referenzelement der neuen Exemplare den gleichen Abstand von seiner zugehörigen Ebene hat wie die Referenz der Vorlagenelemente.\n\n" +
                "-Wenn die Referenz der neuen Exemplare mit einer anderen Ebene als der Ebene der Referenz des Vorlagenelements verbunden ist, stellen Sie bitte sicher, dass alle Sekundärebenen um die zugehörige Ebene der Referenz des Vorlagenelements auch um die zugehörige Ebene der Referenz der neuen Kopien vorhanden sind.");
        }

        /// <summary>Überschreibt die <see cref="Dispose(bool)"/> Methode, um die Komponenten zu  bereinigen.</summary>
        /// <param name="disposing">true, wenn verwaltete Ressourcen gelöscht werden sollen, andernfalls false.</param>
        protected override void Dispose(bool disposing)
        {
            // Managed components are released only on an explicit Dispose, not during
            // finalization.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // The base Form call disposes the child controls added in InitializeComponent and
            // releases the window handle.
            base.Dispose(disposing);
        }

        /// <summary>Initialisiert die Komponenten.</summary>
        private void InitializeComponent()
        {
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.lErrorMessage1 = new System.Windows.Forms.Label();
            this.gbRef = new System.Windows.Forms.GroupBox();
            this.lRefLevel = new System.Windows.Forms.Label();
            this.lRefElem = new System.Windows.Forms.Label();
            this.gbDep = new System.Windows.Forms.GroupBox();
            this.lDepLevel = new System.Windows.Forms.Label();
            this.lDepElem = new System.Windows.Forms.Label();
            this.gbTar = new System.Windows.Forms.GroupBox();
            this.lTarLevel = new System.Windows.Forms.Label();
            this.lTarElem = new System.Windows.Forms.Label();
            this.lErrorMessage2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.gbRef.SuspendLayout();
            this.gbDep.SuspendLayout();
            this.gbTar.SuspendLayout();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.ErrorImage = null;
            this.pictureBox1.Image = global::Referenced_Element_Planer.Properties.Resources.ErrorSign;
            this.pictureBox1.Location = new System.Drawing.Point(21, 23);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(32, 32);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // lErrorMessage1
            // 
            this.lErrorMessage1.Location = new System.Drawing.Point(59, 23);
            this.lErrorMessage1.Name = "lErrorMessage1";
            this.lErrorMessage1.Size = new System.Drawing.Size(338, 32);
            this.lErrorMessage1.TabIndex = 1;
            this.lErrorMessage1.Text = "Die zugehörige Ebene des neuen Exemplar konnte in diesem Projekt nicht gefunden w" +
    "erden.";
            // 
            // gbRef
            // 
            this.gbRef.Controls.Add(this.lRefLevel);
            this.gbRef.Controls.Add(this.lRefElem);
            this.gbRef.Location = new System.Drawing.Point(62, 58);
            this.gbRef.Name = "gbRef";
            this.gbRef.Size = new System.Drawing.Size(335, 60);
            this.gbRef.TabIndex = 2;
            this.gbRef.TabStop = false;
            this.gbRef.Text = "Referenz der Vorlage";
            // 
            // lRefLevel
            // 
            this.lRefLevel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefLevel.Location = new System.Drawing.Point(6, 37);
            this.lRefLevel.Name = "lRefLevel";
            this.lRefLevel.Size = new System.Drawing.Size(323, 13);
            this.lRefLevel.TabIndex = 1;
            this.lRefLevel.Text = "Ebene: - mit der Höhe - m";
            // 
            // lRefElem
            // 
            this.lRefElem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lRefElem.Location = new System.Drawing.Point(6, 18);
            this.lRefElem.Name = "lRefElem";
            this.lRefElem.Size = new System.Drawing.Size(323, 13);
            this.lRefElem.TabIndex = 0;
            this.lRefElem.Text = "Element: -";
            // 
            // gbDep
            // 
            this.gbDep.Controls.Add(this.lDepLevel);
            this.gbDep.Controls.Add(this.lDepElem);
            this.gbDep.Location = new System.Drawing.Point(62, 124);
            this.gbDep.Name = "gbDep";
            this.gbDep.Size = new System.Drawing.Size(335, 60);
            this.gbDep.TabIndex = 2;
            this.gbDep.TabStop = false;
            this.gbDep.Text = "Vorlageelement";
            // 
            // lDepLevel
            // 
            this.lDepLevel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lDepLevel.Location = new System.Drawing.Point(6, 37);
            this.lDepLevel.Name = "lDepLevel";
            this.lDepLevel.Size = new System.Drawing.Size(323, 13);
            this.lDepLevel.TabIndex = 1;
            this.lDepLevel.Text = "Ebene: - mit der Höhe - m";
            // 
            // lDepElem
            // 
            this.lDepElem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lDepElem.Location = new System.Drawing.Point(6, 18);
            this.lDepElem.Name = "lDepElem";
            this.lDepElem.Size = new System.Drawing.Size(323, 13);
            this.lDepElem.TabIndex = 0;
            this.lDepElem.Text = "Element: -";
            // 
            // gbTar
            // 
            this.gbTar.Controls.Add(this.lTarLevel);
            this.gbTar.Controls.Add(this.lTarElem);
            this.gbTar.Location = new System.Drawing.Point(62, 190);
            this.gbTar.Name = "gbTar";
            this.gbTar.Size = new System.Drawing.Size(335, 60);
            this.gbTar.TabIndex = 2;
            this.gbTar.TabStop = false;
            this.gbTar.Text = "Referenz des neue Exemplars";
            // 
            // lTarLevel
            // 
            this.lTarLevel.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lTarLevel.Location = new System.Drawing.Point(6, 37);
            this.lTarLevel.Name = "lTarLevel";
            this.lTarLevel.Size = new System.Drawing.Size(323, 13);
            this.lTarLevel.TabIndex = 1;
            this.lTarLevel.Text = "Ebene: - mit der Höhe - m";
            // 
            // lTarElem
            // 
            this.lTarElem.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lTarElem.Location = new System.Drawing.Point(6, 18);
            this.lTarElem.Name = "lTarElem";
            this.lTarElem.Size = new System.Drawing.Size(323, 13);
            this.lTarElem.TabIndex = 0;
            this.lTarElem.Text = "Element: -";
            // 
            // lErrorMessage2
            // 
            this.lErrorMessage2.Location = new System.Drawing.Point(62, 257);
            this.lErrorMessage2.Name = "lErrorMessage2";
            this.lErrorMessage2.Size = new System.Drawing.Size(335, 45);
            this.lErrorMessage2.TabIndex = 3;
            this.lErrorMessage2.Text = "A similar level as XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX" +
    "XXXX could not be found in 0123456789 m elevation.";
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(62, 315);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(335, 175);
            this.label1.TabIndex = 4;
            this.label1.Text = "BlahBlah";
            // 
            // ErrorMessageForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(410, 575);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.lErrorMessage2);
            this.Controls.Add(this.gbTar);
            this.Controls.Add(this.gbDep);
            this.Controls.Add(this.gbRef);
            this.Controls.Add(this.lErrorMessage1);
            this.Controls.Add(this.pictureBox1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ErrorMessageForm";
            this.ShowIcon = false;
            this.Text = "Fehler";
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.gbRef.ResumeLayout(false);
            this.gbDep.ResumeLayout(false);
            this.gbTar.ResumeLayout(false);
            this.ResumeLayout(false);

        }
    }
}
