using System.Drawing;
using System.Windows.Forms;

namespace PositionNumbers
{
    /// <summary>
    /// Small borderless window that follows the cursor and shows the description of the element
    /// under it (App.IdlingHandler places it at the cursor position plus Offset).
    /// </summary>
    public class JtTooltipForm : Form
    {
        private readonly Label label = new Label { AutoSize = true, Padding = new Padding(3) };

        public JtTooltipForm()
        {
            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            TopMost = true;
            StartPosition = FormStartPosition.Manual;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            BackColor = SystemColors.Info;
            Controls.Add(label);
        }

        /// <summary>
        /// Distance of the window from the cursor, so that it does not cover the hovered element.
        /// </summary>
        public Point Offset { get; set; } = new Point(16, 16);

        public void SetText(string text)
        {
            label.Text = text;
        }
    }
}
