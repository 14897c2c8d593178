// Stand-in for OpenRevitOleStorage's Storage: opens a Revit file (.rfa/.rvt/.prb) as an OLE compound file with
// OpenMcdf; IsInitialized says whether that worked.
using System;
using System.IO;
using OpenMcdf;

namespace OpenRevitOleStorage.StructuredStorage
{
    public class Storage
    {
        public Storage(string fileName)
        {
            try
            {
                using (var root = RootStorage.OpenRead(fileName))
                using (var stream = root.OpenStream("RevitPreview4.0"))
                using (var copy = new MemoryStream())
                {
                    stream.CopyTo(copy);
                    ThumbnailImage = new ThumbnailImage(copy.ToArray());
                }
                IsInitialized = true;
            }
            catch (Exception) { IsInitialized = false; }
        }

        public bool IsInitialized { get; }
        public ThumbnailImage ThumbnailImage { get; }
    }
}
