using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// PictureBox that show the animated image of the file.
    /// </summary>
    public class AnimatedPictureBox : PictureBox
    {
        private Image m_animatedGif;
        private int m_currentFrameIndex;
        private Timer m_timer;
        private bool m_showAnimatedImage;

        public AnimatedPictureBox()
        {
        }

        /// <summary>
        /// Set up the animation image and which is the first frame
        /// to show.
        /// </summary>
        /// <param name="animationImage">
        /// The animation Image to use.
        /// </param>
        public void SetAnimationImage(Image animationImage)
        {
            // The timer is created once and reused for later images. It shows one frame per
            // second, whatever delays the image itself holds.
            if (m_timer == null)
            {
                m_timer = new Timer();
                m_timer.Interval = 1000;
                m_timer.Tick += new EventHandler(OnTimer_Tick);
            }

            m_animatedGif = animationImage;
            m_currentFrameIndex = 0;
        }

        /// <summary>
        /// Starts showing the animation of the image.
        /// </summary>
        public void StartAnimation()
        {
            // SetAnimationImage must be called first, or the image and timer are null here.
            m_showAnimatedImage = true;
            m_animatedGif.SelectActiveFrame(FrameDimension.Time, m_currentFrameIndex);
            m_timer.Start();
        }

        /// <summary>
        /// Stops showing the animation and show the first frame.
        /// </summary>
        public void StopAnimation()
        {
            m_showAnimatedImage = false;
            m_timer.Stop();
            m_currentFrameIndex = 0;
            // This resets to the first frame so the next StartAnimation begins there.
            m_animatedGif.SelectActiveFrame(FrameDimension.Time, m_currentFrameIndex);
        }

        private void OnTimer_Tick(object sender, EventArgs e)
        {
            m_currentFrameIndex++;
            // After the last frame the index wraps to 0: with 4 frames it runs 0,1,2,3,0.
            if (m_currentFrameIndex == m_animatedGif.GetFrameCount(FrameDimension.Time))
                m_currentFrameIndex = 0;
            m_animatedGif.SelectActiveFrame(FrameDimension.Time, m_currentFrameIndex);
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (m_showAnimatedImage)
            {
                // While animating, the image is drawn at its native size from the top-left corner,
                // ignoring SizeMode and the Image property.
                e.Graphics.DrawImage(m_animatedGif, new Point(0, 0));
                return;
            }
            base.OnPaint(e);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && m_timer != null)
            {
                m_timer.Stop();
                m_timer.Dispose();
                m_timer = null;
            }
            base.Dispose(disposing);
        }
    }
}
