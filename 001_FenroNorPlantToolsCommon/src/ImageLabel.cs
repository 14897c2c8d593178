/*
 * Draws an optional image inside a label and moves the label's text right to make room for it. The
 * image is set directly through Image, or indirectly through ImageIndex picking an entry of
 * ImageList. Both routes end in the Image setter, which keeps the left padding matched to the
 * current image. OnPaint draws the image first, then the base label paints its text.
 */
using System.Drawing;
using System.Windows.Forms;

namespace FenroNor.PlantToolsCommon
{
    public class ImageLabel : Label
    {
        private Image _image;

        private ImageList _imageList;
        private int _imageIndex = -1;

        public ImageLabel()
        {
            ImageAlign = ContentAlignment.MiddleLeft;

        }

        public Image Image
        {
            get
            {
                return _image;
            }
            set
            {
                // The padding reserves the image width plus a 4-pixel gap. The old reservation is
                // removed before the new one is added: with Left 0, a 16-pixel image gives 20, and
                // swapping it for a 24-pixel image gives 20 − 20 + 28 = 28.
                if (_image != null)
                {

                    Padding = new Padding(Padding.Left - 4 - _image.Width,
                                           Padding.Top,
                                           Padding.Right,
                                           Padding.Bottom);
                }

                if (value != null)
                {
                    Padding = new Padding(Padding.Left + 4 + value.Width,
                                          Padding.Top,
                                          Padding.Right,
                                          Padding.Bottom);
                }

                //now set the image
                _image = value;

            }
        }

        public ImageList ImageList
        {
            get 
            { 
                return _imageList; 
            }
            set 
            { 
                _imageList = value; 
            }
        }

        public int ImageIndex
        {
            get 
            { 
                return _imageIndex; 
            }
            set 
            {
                _imageIndex = value;

                // The lookup happens only here, so ImageList must be assigned before ImageIndex,
                // and the index must lie within the list.
                if (_imageList != null)
                {
                    Image = _imageList.Images[_imageIndex];
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (Image != null)
            {
                // The image is placed within the client area according to ImageAlign, which the
                // constructor sets to middle-left.
                Rectangle ir = CalcImageRenderBounds(Image, ClientRectangle, ImageAlign);
                e.Graphics.DrawImage(Image, ir);
            }
            base.OnPaint(e);
        }
    }
}
