/*
 * Stores a distance together with a minimum face and a maximum face as one record.
 */
using Autodesk.Revit.DB;

namespace Transitions
{
    public class FaceListElement
    {
      private double m_distance;
      private Face m_face_min;
      
      private Face m_face_max;

      public Face face_min {get => m_face_min; set => m_face_min = value; }

      public Face face_max
        {
            get => m_face_max;
            set => m_face_max = value;
        }

      /// <summary>
      /// The constructor only accepts planar faces, while the two property setters accept any Face.
      /// </summary>
      public FaceListElement(double distance , PlanarFace face_min, PlanarFace face_max)
        {
            m_distance = distance;
            m_face_min = face_min;
            m_face_max = face_max;
        }



  
  }
}
