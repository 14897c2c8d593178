/*
 * Pairs a distance with a list of face pairs; the constructor stores the caller's own list,
 * replacing the empty default list.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace MivaRia
{
    public class FaceListElement
    {
        private double m_distance;
        public List<Tuple<PlanarFace, PlanarFace>> faces =new List<Tuple<PlanarFace, PlanarFace>>();
        

        public FaceListElement(double distance, List<Tuple<PlanarFace, PlanarFace>> pFace)
        {
            m_distance = distance;
            faces = pFace;
        }
    }
}
