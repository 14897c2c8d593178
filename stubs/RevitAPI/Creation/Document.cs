// Stand-in for Revit's Autodesk.Revit.Creation.Document: places family instances (copies of their symbol's parameters, at a point, on a level, in a host).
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
