// Stand-in for Revit's ElementArray.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class ElementArray : List<Element>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
        public void Append(Element element) { Add(element); }
    }
}
