/*
 * Lays out a fixed dialog in a two-column table: the project name, then user and password text
 * boxes prefilled from the arguments, then OK and Cancel in the last row. Both buttons carry a
 * DialogResult, so clicking either closes the modal form. The User and Password properties read
 * the boxes afterwards.
 */
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Asks for user name and password of a project; SignIn reads them after OK.
    /// </summary>
    public class SignInForm : Form
    {
        private readonly TextBox m_userTextBox;
        private readonly TextBox m_passwordTextBox;

        public SignInForm(string projectName, string user, string password)
        {
            Text = Resources.PlantToolsCommon.SingIn;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;

            DBufferedTableLayoutPanel layout = new DBufferedTableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            m_userTextBox = new TextBox { Text = user, Width = 200 };
            // The password may come prefilled; it is masked with the system password character.
            m_passwordTextBox = new TextBox { Text = password, Width = 200, UseSystemPasswordChar = true };
            Button okBtn = new Button { Text = Resources.PlantToolsCommon.OKBtn, Name = "OKBtn", DialogResult = DialogResult.OK };
            Button cancelBtn = new Button { Text = Resources.PlantToolsCommon.CancelBtn, Name = "CancelBtn", DialogResult = DialogResult.Cancel };
            layout.Controls.Add(new Label { Text = Resources.PlantToolsCommon.Project_dotted, AutoSize = true }, 0, 0);
            layout.Controls.Add(new Label { Text = projectName, AutoSize = true }, 1, 0);
            layout.Controls.Add(new Label { Text = Resources.PlantToolsCommon.UserNameDotted, AutoSize = true }, 0, 1);
            layout.Controls.Add(m_userTextBox, 1, 1);
            layout.Controls.Add(new Label { Text = Resources.PlantToolsCommon.PasswordDotted, AutoSize = true }, 0, 2);
            layout.Controls.Add(m_passwordTextBox, 1, 2);
            layout.Controls.Add(okBtn, 0, 3);
            layout.Controls.Add(cancelBtn, 1, 3);
            Controls.Add(layout);
            // Enter confirms through OK and Escape cancels through Cancel.
            AcceptButton = okBtn;
            CancelButton = cancelBtn;
        }

        public string User
        {
            // Returns whatever the box holds when read, including the prefilled value if the user
            // left it unchanged.
            get { return m_userTextBox.Text; }
        }

        public string Password
        {
            get { return m_passwordTextBox.Text; }
        }
    }
}
