/*
 * Data holders with no behaviour: Intersection pairs a face with a point and is read-only outside
 * its constructor, ChannelData pairs a reference with its intersections, and WallCeilingData
 * groups channels under one reference, starting with an empty channel list while m_r stays null
 * until set.
 */
using Autodesk.Revit.DB;
using System.Collections.Generic;

namespace MivaRia
{
    public class Intersection
    {
        public Intersection(Face f, XYZ p)
        {
            IntersectionFace = f;
            IntersectionPoint = p;
        }

        public Face IntersectionFace { get; private set; }
        public XYZ IntersectionPoint { get; private set; }
    }

    public class ChannelData
    {
        public Reference m_r;
        public List<Intersection> m_intersectionList;

        public ChannelData(Reference r, List<Intersection> isList)
        {
            m_r = r;
            m_intersectionList = isList;
        }
    }

    public class WallCeilingData
    {
        public List<ChannelData> m_channels;
        public Reference m_r;

        public WallCeilingData()
        {
            m_channels = new List<ChannelData>();
        }
    }
}
