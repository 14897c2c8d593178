// Stand-in for Revit's Autodesk.Revit.DB.Plumbing.Pipe.
namespace Autodesk.Revit.DB.Plumbing
{
    public class Pipe : MEPCurve
    {
        protected Pipe() { }
        /// <summary>
        /// Always false here; in Revit, placeholder pipes report true.
        /// </summary>
        public bool IsPlaceholder { get { return false; } }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_PipeCurves; } }
    }
}
