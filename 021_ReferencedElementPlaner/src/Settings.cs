using System;
using System.Windows.Forms;

namespace Referenced_Element_Planer
{
    /// <summary>
    /// The settings of the copy and move commands: whether they align the element with the picked line
    /// (Data.Align).
    /// </summary>
    public class Settings : Form
    {
        internal readonly CheckBox cbAlign;

        public Settings()
        {
            Text = VelvaTro.ConfigureMagicCopy;
            Icon = Properties.Resources.Element_Planer_Icon_32x32;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ClientSize = new System.Drawing.Size(260, 80);
            cbAlign = new CheckBox { Text = VelvaTro.AlignWithLine, Checked = Data.Align, AutoSize = true, Left = 12, Top = 12 };
            cbAlign.CheckedChanged += (s, e) => Data.Align = cbAlign.Checked;
            var bClose = new Button { Text = VelvaTro.Close, DialogResult = DialogResult.OK, Left = 172, Top = 45 };
            Controls.Add(cbAlign);
            Controls.Add(bClose);
            AcceptButton = CancelButton = bClose;
        }
    }
}
