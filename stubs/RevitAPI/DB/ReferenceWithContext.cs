// Stand-in for Revit's ReferenceWithContext: a ray hit and its distance from the ray's origin.
namespace Autodesk.Revit.DB
{
    public class ReferenceWithContext
    {
        private readonly Reference reference;

        internal ReferenceWithContext(Reference reference, double proximity) { this.reference = reference; Proximity = proximity; }

        public double Proximity { get; private set; }
        public Reference GetReference() { return reference; }
    }
}
