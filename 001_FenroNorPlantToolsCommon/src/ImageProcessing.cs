using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Common image procession functions.
    /// </summary>
    public class ImageProcessing
    {
        /// <summary>
        /// Draw the specified image on the specified graphics.
        /// No exception will be thrown.
        /// </summary>
        /// <param name="graphics">Graphics to draw the image</param>
        /// <param name="image">Image to be drawn</param>
        /// <param name="x">Left coordinate</param>
        /// <param name="y">Top coordinate</param>
        public static void DrawImage(Graphics graphics, Image image, int x, int y)
        {
            // A null graphics or image makes this a no-op, so callers can pass an optional image
            // without checking it first.
            if (graphics == null || image == null)
            {
                return;
            }

            graphics.DrawImage(image, x, y);
        }

        /// <summary>
        /// Load the image without locking the file.
        /// </summary>
        /// <param name="path">full name of the image file</param>
        /// <returns>Instance of an unmodifiable Image object</returns>
        public static Image LoadImageSafeMode(string path)
        {
            Bitmap image = null;
            // The file handle is held only inside this using block. The pixels are copied to a new
            // bitmap so the file can be overwritten or deleted once this returns.
            using (Bitmap sourceImage = new Bitmap(path))
            {
                // The copy keeps the source size, resolution and pixel format, so drawing 1:1 at
                // Point.Empty reproduces every pixel. Indexed formats are copied as 32bpp ARGB,
                // because a graphics object cannot be created for them.
                PixelFormat format = (sourceImage.PixelFormat & PixelFormat.Indexed) != 0
                    ? PixelFormat.Format32bppArgb
                    : sourceImage.PixelFormat;
                image = new Bitmap(sourceImage.Width, sourceImage.Height, format);
                try
                {
                    image.SetResolution(sourceImage.HorizontalResolution, sourceImage.VerticalResolution);
                    using (Graphics graphics = Graphics.FromImage(image))
                    {
                        graphics.DrawImage(sourceImage, Point.Empty);
                        // Flush commits all pending drawing to the copy before the graphics is
                        // disposed.
                        graphics.Flush();
                    }
                }
                catch
                {
                    image.Dispose();
                    throw;
                }
            }

            // The caller owns the returned bitmap and must dispose it.
            return image;
        }

        /// <summary>
        /// Resize the specified image to the specified size.
        /// </summary>
        /// <param name="image">Image to be processed</param>
        /// <param name="size">New size</param>
        /// <returns>Resized image</returns>
        public static Image ResizeImage(Image image, Size size)
        {
            // A null image gives null rather than an exception.
            if (image == null) return null;

            int destWidth = size.Width;
            int destHeight = size.Height;

            Rectangle destRect = new Rectangle(0, 0, destWidth, destHeight);
            // The result always uses the default Bitmap pixel format. A width or height of zero or
            // less makes this constructor throw.
            Bitmap destImage = new Bitmap(destWidth, destHeight);
            // The result keeps the source DPI, so its physical size scales with the new pixel
            // size.
            destImage.SetResolution(image.HorizontalResolution, image.VerticalResolution);

            using (Graphics graphics = Graphics.FromImage(destImage))
            {
                // SourceCopy overwrites destination pixels, including alpha, instead of blending
                // them with the empty background.
                graphics.CompositingMode = CompositingMode.SourceCopy;
                graphics.CompositingQuality = CompositingQuality.HighQuality;
                graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
                graphics.SmoothingMode = SmoothingMode.HighQuality;
                graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;

                using (ImageAttributes wrapMode = new ImageAttributes())
                {
                    // TileFlipXY mirrors edge pixels when the bicubic filter samples past the
                    // border. This avoids a faint transparent frame around the result.
                    wrapMode.SetWrapMode(WrapMode.TileFlipXY);
                    // The whole source is stretched to the target without keeping the aspect
                    // ratio. For example, 200x100 resized to 50x50 is squashed horizontally.
                    graphics.DrawImage(image, destRect, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, wrapMode);
                }
            }

            return destImage;
        }

        /// <summary>
        /// Merge 2 images into a new image.
        /// </summary>
        /// <param name="image1">
        /// First image placed to the left (if LeftToRight) or the upper (if TopToBottom) of the 2 images
        /// </param>
        /// <param name="image2">
        /// Second image placed to the right (if LeftToRight) or the lower (if TopToBottom) of the 2 images
        /// </param>
        /// <param name="leftToRight"><c>true</c> - Show the 2 images from left to right; <c>false</c> - Show the 2 images from top to bottom</param>
        /// <param name="spaceBetween">Space (pixel) between the 2 images, 0 if spaceBetween is negative.</param>
        /// <returns>new image</returns>
        public static Image MergeImages(Image image1, Image image2, bool leftToRight, int spaceBetween)
        {
            // When one image is null the other one itself is returned, not a copy. When both are
            // null the result is null.
            if (image1 == null) return image2;
            if (image2 == null) return image1;
            if (spaceBetween < 0) spaceBetween = 0;

            Bitmap image = null;
            if (leftToRight)
            {
                // Example: 32x16 and 16x24 with a space of 4 give 52x24. The first image is drawn
                // at y=4 and the second at x=36, y=0.
                int width = image1.Width + image2.Width + spaceBetween;
                int height = System.Math.Max(image1.Height, image2.Height);
                image = new Bitmap(width, height);
                using (Graphics graphics = Graphics.FromImage(image))
                {
                    // Integer division centers the smaller image. An odd difference rounds down,
                    // so that image sits one pixel nearer the top.
                    graphics.DrawImage(image1, 0, (height - image1.Height) / 2);
                    graphics.DrawImage(image2, image1.Width + spaceBetween, (height - image2.Height) / 2);
                }
            }
            else
            {
                int width = System.Math.Max(image1.Width, image2.Width);
                // Example: 32x16 over 16x24 with a space of 4 gives 32x44. The second image is
                // drawn at x=8, y=20.
                int height = image1.Height + image2.Height + spaceBetween;
                image = new Bitmap(width, height);
                using (Graphics graphics = Graphics.FromImage(image))
                {
                    graphics.DrawImage(image1, (width - image1.Width) / 2, 0);
                    // The second image starts below the first image's full height plus the space.
                    graphics.DrawImage(image2, (width - image2.Width) / 2, image1.Height + spaceBetween);
                }
            }

            return image;
        }
    }
}
