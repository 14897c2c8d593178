// Stand-in for nothing in Revit: this stand-in's helpers for the plain XML model file (numbers, points, categories, curves).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    internal static class ModelXml
    {
        internal static string Num(double d) { return d.ToString("R", CultureInfo.InvariantCulture); }
        internal static double Num(string s) { return double.Parse(s, CultureInfo.InvariantCulture); }
        internal static double Num(XElement x, string attr, double dflt) { var a = x.Attribute(attr); return a == null ? dflt : Num(a.Value); }
        internal static string Xyz(XYZ p) { return Num(p.X) + "," + Num(p.Y) + "," + Num(p.Z); }

        /// <summary>The rotation whose X and Y axes are the ones given.</summary>
        internal static Transform Frame(XYZ basisX, XYZ basisY)
        {
            var t = Transform.Identity;
            t.BasisX = basisX.Normalize(); t.BasisY = basisY.Normalize(); t.BasisZ = t.BasisX.CrossProduct(t.BasisY);
            return t;
        }

        internal static XYZ ParseXyz(string s)
        {
            var v = s.Split(',').Select(Num).ToArray();
            return new XYZ(v[0], v[1], v.Length > 2 ? v[2] : 0);
        }

        internal static string CategoryName(int id)
        {
            return Enum.IsDefined(typeof(BuiltInCategory), id) ? ((BuiltInCategory)id).ToString() : id.ToString(CultureInfo.InvariantCulture);
        }

        internal static int CategoryId(string s)
        {
            int i;
            if (int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out i)) return i;
            return (int)(BuiltInCategory)Enum.Parse(typeof(BuiltInCategory), s, true);
        }

        internal static int ParameterId(string s)
        {
            int i;
            if (int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out i)) return i;
            return (int)(BuiltInParameter)Enum.Parse(typeof(BuiltInParameter), s, true);
        }

        internal static XElement SaveGeometry(GeometryObject g)
        {
            if (g is Line l)
                return l.IsBound ? new XElement("Line", new XAttribute("p0", Xyz(l.GetEndPoint(0))), new XAttribute("p1", Xyz(l.GetEndPoint(1))))
                                 : new XElement("Line", new XAttribute("origin", Xyz(l.Origin)), new XAttribute("direction", Xyz(l.Direction)));
            if (g is Arc a)
                return new XElement("Arc", new XAttribute("center", Xyz(a.Center)), new XAttribute("radius", Num(a.Radius)),
                    new XAttribute("start", Num(a.GetEndParameter(0))), new XAttribute("end", Num(a.GetEndParameter(1))),
                    new XAttribute("xAxis", Xyz(a.XDirection)), new XAttribute("yAxis", Xyz(a.YDirection)));
            if (g is NurbSpline n) return new XElement("NurbSpline", new XAttribute("points", string.Join(";", n.CtrlPoints.Select(Xyz))));
            if (g is PolyLine p) return new XElement("PolyLine", new XAttribute("points", string.Join(";", p.GetCoordinates().Select(Xyz))));
            if (g is GeometryInstance gi)
                return new XElement("Instance", new XAttribute("origin", Xyz(gi.Transform.Origin)), new XAttribute("basisX", Xyz(gi.Transform.BasisX)),
                    new XAttribute("basisY", Xyz(gi.Transform.BasisY)), new XAttribute("basisZ", Xyz(gi.Transform.BasisZ)),
                    gi.SymbolGeometry.Select(SaveGeometry));
            throw new NotSupportedException("The model file holds no " + g.GetType().Name);
        }

        internal static GeometryObject LoadGeometry(XElement x)
        {
            Func<string, XYZ> P = n => ParseXyz((string)x.Attribute(n));
            switch (x.Name.LocalName)
            {
                case "Line":
                    return x.Attribute("p0") != null ? (GeometryObject)Line.CreateBound(P("p0"), P("p1")) : Line.CreateUnbound(P("origin"), P("direction"));
                case "Arc":
                    return Arc.Create(P("center"), Num((string)x.Attribute("radius")), Num(x, "start", 0), Num(x, "end", 2 * Math.PI),
                        x.Attribute("xAxis") == null ? XYZ.BasisX : P("xAxis"), x.Attribute("yAxis") == null ? XYZ.BasisY : P("yAxis"));
                case "NurbSpline":
                    return NurbSpline.CreateCurve(Points(x), null);
                case "PolyLine":
                    return PolyLine.Create(Points(x));
                case "Instance":
                    var t = Transform.CreateTranslation(x.Attribute("origin") == null ? XYZ.Zero : P("origin"));
                    if (x.Attribute("rotation") != null) t = t.Multiply(Transform.CreateRotation(XYZ.BasisZ, Num((string)x.Attribute("rotation")) * Math.PI / 180));
                    if (x.Attribute("basisX") != null) { t.BasisX = P("basisX"); t.BasisY = P("basisY"); t.BasisZ = P("basisZ"); }
                    return new GeometryInstance(t, new GeometryElement(x.Elements().Select(LoadGeometry)));
            }
            throw new NotSupportedException("Unknown geometry in the model file: " + x.Name);
        }

        private static List<XYZ> Points(XElement x) { return ((string)x.Attribute("points")).Split(';').Select(ParseXyz).ToList(); }
    }
}
