// Stand-in for Revit's Autodesk.Revit.Creation.Document: places family instances (copies of their symbol's parameters, at a point, on a level, in a host: on a wall's location line), takeoffs, fittings between two runs' connectors, openings and model curves.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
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

        /// <summary>Places on the plane of the reference's element (a level), the family's X axis along referenceDirection.</summary>
        public FamilyInstance NewFamilyInstance(Reference reference, XYZ location, XYZ referenceDirection, FamilySymbol symbol)
        {
            var host = doc.GetElement(reference);
            var fi = Place(location, symbol, host, host as Level, StructuralType.NonStructural);
            ((LocationPoint)fi.location).Rotate(Line.CreateBound(location, location + XYZ.BasisZ), System.Math.Atan2(referenceDirection.Y, referenceDirection.X));
            return fi;
        }

        /// <summary>A takeoff (the first Junctions rule of the curve's type) at the branch connector, connected to it and to a new tap connector on the curve.</summary>
        public FamilyInstance NewTakeoffFitting(Connector connector, MEPCurve curve)
        {
            var rules = (doc.GetElement(curve.GetTypeId()) as MEPCurveType)?.RoutingPreferenceManager;
            if (rules == null || rules.GetNumberOfRules(RoutingPreferenceRuleGroupType.Junctions) == 0)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The curve's type has no takeoff fitting in its routing preferences.");
            var fitting = Place(connector.Origin, (FamilySymbol)doc.GetElement(rules.GetRule(RoutingPreferenceRuleGroupType.Junctions, 0).MEPPartId), null, null, StructuralType.NonStructural);
            var ends = fitting.MEPModel.ConnectorManager.Connectors.Cast<Connector>().ToList();
            fitting.Location.Move(connector.Origin - ends.Last().Origin);
            ends.Last().ConnectTo(connector);
            curve.ConnectorManager.NewCurveConnector().ConnectTo(ends.First());
            return fitting;
        }

        public FamilyInstance NewTransitionFitting(Connector connector1, Connector connector2) { return Fitting(connector1, connector2, RoutingPreferenceRuleGroupType.Transitions); }
        public FamilyInstance NewElbowFitting(Connector connector1, Connector connector2) { return Fitting(connector1, connector2, RoutingPreferenceRuleGroupType.Elbows); }

        /// <summary>
        /// Places the fitting that the first run's type names first in the group of its routing preferences, half-way
        /// between the two connectors, and connects it to both. A transition needs two runs on one axis, an elbow two
        /// runs that meet at an angle.
        /// </summary>
        private FamilyInstance Fitting(Connector a, Connector b, RoutingPreferenceRuleGroupType group)
        {
            var runA = a.Owner as MEPCurve;
            var runB = b.Owner as MEPCurve;
            if (runA == null || runB == null || a.IsConnected || b.IsConnected)
                throw new Autodesk.Revit.Exceptions.ArgumentException("The connectors must be free ends of two runs.");
            var rules = (doc.GetElement(runA.GetTypeId()) as MEPCurveType)?.RoutingPreferenceManager;
            var symbol = rules == null || rules.GetNumberOfRules(group) == 0 ? null : doc.GetElement(rules.GetRule(group, 0).MEPPartId) as FamilySymbol;
            if (symbol == null)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("The routing preferences name no fitting for " + group + ".");
            XYZ dirA = a.CoordinateSystem.BasisZ, dirB = b.CoordinateSystem.BasisZ;
            bool parallel = dirA.CrossProduct(dirB).GetLength() < 1e-9;
            if (group == RoutingPreferenceRuleGroupType.Transitions ? !parallel || (b.Origin - a.Origin).CrossProduct(dirA).GetLength() > 1e-6 : parallel || !a.Origin.IsAlmostEqualTo(b.Origin))
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("No fitting for " + group + " can be placed between these runs.");
            if (!symbol.IsActive) symbol.Activate();
            var fitting = NewFamilyInstance((a.Origin + b.Origin) / 2, symbol, runA.ReferenceLevel, StructuralType.NonStructural);
            Connector.Of(fitting, 0).ConnectTo(a);
            Connector.Of(fitting, 1).ConnectTo(b);
            return fitting;
        }

        /// <summary>A rectangular opening in a wall between two corner points.</summary>
        public Opening NewOpening(Wall wall, XYZ pntStart, XYZ pntEnd) { return doc.Add(new Opening(wall, new List<XYZ> { pntStart, pntEnd })); }

        /// <summary>An opening cut by a closed profile through a floor, ceiling or roof.</summary>
        public Opening NewOpening(Element hostElement, CurveArray profile, bool bPerpendicularFace)
        {
            var pts = new List<XYZ>();
            foreach (Curve c in profile) pts.Add(c.GetEndPoint(0));
            return doc.Add(new Opening(hostElement, pts));
        }

        public ModelCurve NewModelCurve(Curve geometryCurve, SketchPlane sketchPlane)
        {
            var mc = doc.Add(new ModelCurve { SketchPlane = sketchPlane });
            mc.location = new LocationCurve(mc, geometryCurve);
            return mc;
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
                // on the wall: the point moved square onto its location line, at its own height
                var q = ((LocationCurve)w.location).Curve.Project(point).XYZPoint;
                point = new XYZ(q.X, q.Y, point.Z);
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
