// Stand-in for Revit's Autodesk.Revit.Creation.Document: places family instances (copies of their symbol's parameters, at a point, on a level, in a host) and fittings between two runs' connectors.
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Structure;

namespace Autodesk.Revit.Creation
{
    public class Document : ItemFactoryBase
    {
        private readonly Autodesk.Revit.DB.Document doc;

        internal Document(Autodesk.Revit.DB.Document doc) { this.doc = doc; }

        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, StructuralType structuralType) { return Place(location, symbol, null, null, structuralType); }
        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, Level level, StructuralType structuralType) { return Place(location, symbol, null, level, structuralType); }
        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, Element host, StructuralType structuralType) { return Place(location, symbol, host, null, structuralType); }
        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, Element host, Level level, StructuralType structuralType) { return Place(location, symbol, host, level, structuralType); }
        public FamilyInstance NewFamilyInstance(XYZ location, FamilySymbol symbol, XYZ referenceDirection, Element host, StructuralType structuralType) { return Place(location, symbol, host, null, structuralType); }

        public FamilyInstance NewTransitionFitting(Connector connector1, Connector connector2) { return Fitting(connector1, connector2, true); }
        public FamilyInstance NewElbowFitting(Connector connector1, Connector connector2) { return Fitting(connector1, connector2, false); }

        /// <summary>
        /// Places the fitting that the first run's duct type names (its routing preferences), half-way between the two
        /// connectors, and connects it to both. A transition needs two runs on one axis, an elbow two runs meeting at an angle.
        /// </summary>
        private FamilyInstance Fitting(Connector a, Connector b, bool transition)
        {
            var runA = a.Owner as MEPCurve;
            var runB = b.Owner as MEPCurve;
            if (runA == null || runB == null || a.IsConnected || b.IsConnected)
                throw new Autodesk.Revit.Exceptions.ArgumentException("The connectors must be free ends of two runs.");
            var type = doc.GetElement(runA.GetTypeId()) as DuctType;
            var symbol = type == null ? null : doc.GetElement(new ElementId(transition ? type.transitionId : type.elbowId)) as FamilySymbol;
            if (symbol == null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The routing preferences name no " + (transition ? "transition" : "elbow") + " fitting.");
            XYZ dirA = Direction(runA), dirB = Direction(runB);
            bool parallel = dirA.CrossProduct(dirB).GetLength() < 1e-9;
            if (transition ? !parallel || (b.Origin - a.Origin).CrossProduct(dirA).GetLength() > 1e-6 : parallel || !a.Origin.IsAlmostEqualTo(b.Origin))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The " + (transition ? "transition" : "elbow") + " fitting cannot be placed between these runs.");
            if (!symbol.IsActive) symbol.Activate();
            var fitting = NewFamilyInstance((a.Origin + b.Origin) / 2, symbol, runA.ReferenceLevel, StructuralType.NonStructural);
            fitting.connectorManager = new ConnectorManager(fitting, a.Origin, b.Origin);
            fitting.connectorManager.connectors[0].ConnectTo(a);
            fitting.connectorManager.connectors[1].ConnectTo(b);
            return fitting;
        }

        private static XYZ Direction(MEPCurve run)
        {
            var c = ((LocationCurve)run.Location).Curve;
            return (c.GetEndPoint(1) - c.GetEndPoint(0)).Normalize();
        }

        private FamilyInstance Place(XYZ point, FamilySymbol symbol, Element host, Level level, StructuralType structuralType)
        {
            if (symbol == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("symbol");
            if (!symbol.IsActive) throw new Autodesk.Revit.Exceptions.ArgumentException("The symbol is not active.", "symbol");
            var fi = new FamilyInstance();
            fi.typeId = symbol.id;
            fi.categoryId = symbol.categoryId;
            fi.hostId = host == null ? -1 : host.id;
            fi.levelId = level != null ? level.id : host != null ? host.levelId : -1;
            fi.structuralType = structuralType;
            fi.name = symbol.Name;
            doc.Add(fi);
            double rotation = 0;
            if (host is Wall w)
            {
                var o = w.Orientation;
                rotation = System.Math.Atan2(o.Y, o.X) - System.Math.PI / 2;
            }
            fi.location = new LocationPoint(fi, point, rotation);
            foreach (var p in symbol.parameters)
                fi.parameters.Add(new Parameter(fi, p.definition, p.storage, p.value) { guid = p.guid, readOnly = p.readOnly });
            fi.AddBuiltIn(BuiltInParameter.ALL_MODEL_MARK, "Mark", StorageType.String, "");
            if (level != null) fi.AddBuiltIn(BuiltInParameter.FAMILY_LEVEL_PARAM, "Level", StorageType.ElementId, level.Id);
            return fi;
        }
    }
}
