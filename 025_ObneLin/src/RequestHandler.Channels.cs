using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;

namespace ObneLin {
    public partial class RequestHandler {
        /// <summary>
        /// Fills the DN list (Data.dnListe, shown in the form's combo box) with the diameters of
        /// the pipes in the model, in millimetres, smallest first.
        /// </summary>
        internal void getDN_list(UIApplication uiapp) {
            List<double> dnListe = new List<double>();
            foreach (Pipe pipe in new FilteredElementCollector(uiapp.ActiveUIDocument.Document).OfClass(typeof(Pipe))) {
                double dn = Math.Round(pipe.get_Parameter(BuiltInParameter.RBS_PIPE_DIAMETER_PARAM).AsDouble() * FT2MM, 1);
                if (!dnListe.Contains(dn)) {
                    dnListe.Add(dn);
                }
            }
            dnListe.Sort();
            Data.dnListe = dnListe;
            if (ResizeChannels_ModelessForm.ComboBox_DN != null) {
                ResizeChannels_ModelessForm.ComboBox_DN.DataSource = Data.dnListe;
            }
        }

        /// <summary>
        /// Gives the pipes the user picks the diameter chosen in the form (DnValue, millimetres).
        /// Fittings and accessories may be picked with them; Revit sizes those to their pipes.
        /// </summary>
        internal void ResizeChannels(UIApplication uiapp, ExchangeRequest payload) {
            UIDocument uidoc = uiapp.ActiveUIDocument;
            Document doc = uidoc.Document;
            IList<Reference> picked = uidoc.Selection.PickObjects(ObjectType.Element, new MEPElementsSelectionFilter(doc), Resources.VelvaTro.ResizeChannels);
            double diameter = payload.DnValue / FT2MM;
            using (Transaction t = new Transaction(doc, Resources.VelvaTro.ResizeChannels)) {
                t.Start();
                foreach (Pipe pipe in picked.Select(r => doc.GetElement(r)).OfType<Pipe>()) {
                    Parameter p = pipe.get_Parameter(BuiltInParameter.RBS_PIPE_DIAMETER_PARAM);
                    // Pipes that already have this size are left unchanged.
                    if (Math.Abs(p.AsDouble() - diameter) > EPS) {
                        p.Set(diameter);
                    }
                }
                t.Commit();
            }
        }
    }
}
