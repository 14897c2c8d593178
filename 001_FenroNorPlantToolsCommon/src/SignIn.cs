/*
 * Shows a modal sign-in dialog prefilled with the given project, user and password and, when it
 * closes with OK, writes the entered values back through the ref parameters and returns true.
 */
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    public class SignIn
    {
        public bool Do(string projectName, ref string user, ref string password)
        {
            using (SignInForm signInForm = new SignInForm(projectName, user, password))
            {
                if (signInForm.Parent == null || signInForm.Owner == null)
                {
                    signInForm.StartPosition = FormStartPosition.CenterScreen;
                }

                if (signInForm.ShowDialog() == DialogResult.OK)
                {
                    user = signInForm.User;
                    password = signInForm.Password;
                    return true;
                }
                // On any other result the ref values stay unchanged.
                return false;
            }
        }
    }
}
