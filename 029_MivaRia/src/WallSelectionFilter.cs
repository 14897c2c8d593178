/*
 * Selection filters for Revit picking. AllowElement decides which elements the cursor may take,
 * and AllowReference decides which references on them pass. The link filters share state between
 * the two calls: AllowElement remembers the hovered link instance, and AllowReference looks the
 * referenced element up inside that link's document. If AllowElement has not accepted a link
 * instance first, AllowReference refuses. The remaining filters work on host-model elements only,
 * and most of them refuse every reference, so only whole elements can be picked.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI.Selection;

namespace MivaRia
{
    /// wall only selection filter
    public class WallSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public WallSelectionFilter(Document document)
        {
            doc = document;
        }

        /// <summary>
        /// Only elements that are walls pass; a face or edge of a wall is then subject to
        /// AllowReference below.
        /// </summary>
        public bool AllowElement(Element elem)
        {
            if (elem is Wall)
            {
                return true;
            }

            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            // Checks the kind of geometry the reference points to, so references to surfaces
            // (faces) are refused.
            if (refer.ElementReferenceType != ElementReferenceType.REFERENCE_TYPE_SURFACE)
            {
                return true;
            }

            return false;
        }
    }


    /// wall floor only selection filter
    public class WallFloorSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public WallFloorSelectionFilter(Document document)
        {
            doc = document;
        }

        /// <summary>
        /// Accepts walls, floors and ceilings (both CeilingAndFloor), and roofs (RoofBase).
        /// </summary>
        public bool AllowElement(Element elem)
        {
            if (elem is Wall || elem is CeilingAndFloor || elem is RoofBase)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Every reference on an accepted element passes, so faces, edges and points of walls,
        /// floors and roofs can all be picked.
        /// </summary>
        public bool AllowReference(Reference refer, XYZ pos)
        {
            return true;
        }
    }


    class WallInLinkSelectionFilter : ISelectionFilter
    {
        /// <summary>
        /// Written by AllowElement and read by AllowReference, so it holds whichever link instance
        /// was checked most recently.
        /// </summary>
        private RevitLinkInstance currentInstance;

        /// <summary>
        /// Only link instances pass at element level; the real test of the linked element happens
        /// in AllowReference.
        /// </summary>
        public bool AllowElement(Element e)
        {
            currentInstance = e as RevitLinkInstance;
            return currentInstance != null;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {
            if (currentInstance == null)
                return false;

            // LinkedElementId identifies the element inside the linked document, not in the host
            // document.
            Element element = currentInstance.GetLinkDocument().GetElement(refer.LinkedElementId);

            // Accepts linked walls, floors, ceilings, roofs and direct shapes, and refuses
            // references that resolve to no element.
            return element != null && (element is Wall || element is CeilingAndFloor ||
                                       element is RoofBase || element is DirectShape);
        }
    }

    class DirectShapeInLinkSelectionFilter : ISelectionFilter
    {
        private RevitLinkInstance currentInstance;

        public bool AllowElement(Element e)
        {
            // Same pattern as WallInLinkSelectionFilter: remember the link instance, then check
            // the linked element.
            currentInstance = e as RevitLinkInstance;
            return currentInstance != null;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {
            if (currentInstance == null)
                return false;

            Element element = currentInstance.GetLinkDocument().GetElement(refer.LinkedElementId);

            return element != null && element is DirectShape;
        }
    }


    public class ChannelSelectionFilter : ISelectionFilter
    {
        private Document doc;

        public ChannelSelectionFilter(Document document)
        {
            doc = document;
        }

        public bool AllowElement(Element elem)
        {
            if (elem is Duct)
            {
                return true;
            }

            if (elem is Pipe)
            {
                return true;
            }

            if (elem is CableTray)
            {
                return true;
            }

            if (elem is Conduit)
            {
                return true;
            }

            // Fittings and accessories are family instances rather than MEPCurves, so they are
            // matched by category id instead; for example, a duct elbow passes through
            // OST_DuctFitting.
            if ((elem.Category.Id.IntegerValue == (int) BuiltInCategory.OST_DuctAccessory) ||
                (elem.Category.Id.IntegerValue == (int) BuiltInCategory.OST_DuctFitting) ||
                (elem.Category.Id.IntegerValue == (int) BuiltInCategory.OST_PipeAccessory) ||
                (elem.Category.Id.IntegerValue == (int) BuiltInCategory.OST_PipeFitting))
            {
                return true;
            }

            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            // Refusing every reference limits picking to whole channel elements.
            return false;
        }
    }


    public class AlignChannelSelectionFilter : ISelectionFilter
    {
        private readonly Document doc;
        private readonly List<ElementId> channelIds;

        public AlignChannelSelectionFilter(Document document, List<ElementId> chIds)
        {
            doc = document;
            channelIds = chIds;
        }

        public bool AllowElement(Element elem)
        {
            // Passes only elements whose ids are in the supplied list, so the user can choose
            // among channels found earlier.
            if (channelIds.Contains(elem.Id))
            {
                return true;
            }

            return false;
        }

        public bool AllowReference(Reference refer, XYZ pos)
        {
            return false;
        }
    }


    public class OpeningSelectionFilter : ISelectionFilter
    {
        private Document doc;
        private string typeParameterName;
        private string typeParameterValue;

        public OpeningSelectionFilter(Document document, string tpName, string tpValue)
        {
            doc = document;
            typeParameterName = tpName;
            typeParameterValue = tpValue;
        }

        public bool AllowElement(Element elem)
        {
            if ((elem is FamilyInstance) && (elem.Category.Id.IntegerValue == (int) BuiltInCategory.OST_MechanicalEquipment))
			{
				// The parameter is read from the element's type, not from the instance.
				Element e = doc.GetElement(elem.GetTypeId());

				// A missing or empty parameter rejects the element. Otherwise the match is an
				// exact, case-sensitive string comparison, so "Sleeve" does not match "sleeve".
				if (e.LookupParameter(typeParameterName) != null && !String.IsNullOrEmpty(e.LookupParameter(typeParameterName).AsString()) &&
				    e.LookupParameter(typeParameterName).AsString().Equals(typeParameterValue))
				{
					return true;
				}
			}
            
            return false;
        }


        public bool AllowReference(Reference refer, XYZ pos)
        {
            return false;
        }
    }

    class ChannelInLinkSelectionFilter : ISelectionFilter

    {
        private RevitLinkInstance currentInstance;

        public bool AllowElement(Element e)
        {
            currentInstance = e as RevitLinkInstance;
            return currentInstance != null;
        }

        public bool AllowReference(Reference refer, XYZ point)
        {
            if (currentInstance == null)
                return false;

            Element element = currentInstance.GetLinkDocument().GetElement(refer.LinkedElementId);

            if (element != null)
            {
                FamilyInstance element2 = element as FamilyInstance;

                if (element2 != null)
                {
                    // Category id converted to BuiltInCategory. Only duct and pipe accessories are
                    // accepted among linked family instances; fittings are not, unlike in
                    // ChannelSelectionFilter.
                    BuiltInCategory curent = (BuiltInCategory) element.Category.Id.IntegerValue;

                    if (curent == BuiltInCategory.OST_DuctAccessory || curent == BuiltInCategory.OST_PipeAccessory)
                    {
                        return true;
                    }
                }
                else
                {
                    // Any linked element that is not a family instance passes only if it is an
                    // MEPCurve, such as a duct, pipe, cable tray or conduit.
                    return element is MEPCurve;
                }
            }

            return false;
        }
    }
}
