/*
 * Turns on double buffering for any WinForms control by setting the non-public DoubleBuffered
 * property through reflection, looked up once in the static constructor.
 */
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    public static class ControlUtils
    {
        private readonly static System.Reflection.PropertyInfo m_doubleBufferProp;

        static ControlUtils(){
            m_doubleBufferProp = typeof (Control).GetProperty(
                "DoubleBuffered", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic);            
        }

        public static void SetControlDoubleBuffer(Control control)
        {
            try
            {
                if (m_doubleBufferProp != null)
                {
                    // Reflection errors are swallowed, so the control just stays unbuffered.
                    m_doubleBufferProp.SetValue(control, true, null);
                }
            }
            catch { }
        }
    }
}
