// Stand-in for OpenRevitOleStorage's ThumbnailImage: the preview stream holds a header and then a PNG image;
// the image starts at the PNG signature.
using System;
using System.Drawing;
using System.IO;

namespace OpenRevitOleStorage.StructuredStorage
{
    public class ThumbnailImage
    {
        static readonly byte[] PngSignature = { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A };
        readonly byte[] data;

        public ThumbnailImage(byte[] previewStream) { data = previewStream; }

        public Image GetPreviewAsImage()
        {
            for (int i = 0; i + PngSignature.Length <= data.Length; i++)
            {
                int k = 0;
                while (k < PngSignature.Length && data[i + k] == PngSignature[k]) k++;
                if (k == PngSignature.Length)
                    return new Bitmap(new MemoryStream(data, i, data.Length - i));
            }
            throw new InvalidDataException("No PNG preview in the storage.");
        }
    }
}
