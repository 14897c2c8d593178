// Stand-in for Revit's DocumentSet.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class DocumentSet : List<Document>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
    }
}
