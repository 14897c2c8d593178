// Stand-in for Revit's AddInId.
using System;

namespace Autodesk.Revit.DB
{
    public class AddInId
    {
        public AddInId(Guid val) { GUID = val; }
        public Guid GUID { get; private set; }
        public Guid GetGUID() { return GUID; }
    }
}
