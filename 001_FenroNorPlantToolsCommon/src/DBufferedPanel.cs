using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
   public class DBufferedPanel : Panel
   {
      public DBufferedPanel()
      {
         // Paints only in WM_PAINT through an off-screen buffer, to reduce flicker.
         this.DoubleBuffered = true;
         SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
      }
   }
}
