// Stand-in for Revit's ElementFilter: the base of the collector filters.
namespace Autodesk.Revit.DB
{
    public abstract class ElementFilter : System.IDisposable
    {
        internal bool inverted;

        internal abstract bool Match(Element e);
        internal bool Passes(Element e) { return Match(e) != inverted; }

        public bool PassesFilter(Element element) { return Passes(element); }
        /// <summary>
        /// Does nothing here; Revit's frees the native object.
        /// </summary>
        public void Dispose() { }
    }

    public abstract class ElementQuickFilter : ElementFilter { }
    public abstract class ElementSlowFilter : ElementFilter { }
}
