using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
   public class DBufferedTableLayoutPanel : TableLayoutPanel
   {
      public DBufferedTableLayoutPanel()
      {
         // Paints only in WM_PAINT through an off-screen buffer, to reduce flicker.
         this.DoubleBuffered = true;
         SetStyle(ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer, true);
      }
   }
}
