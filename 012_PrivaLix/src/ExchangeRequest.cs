/*
 * Carries one request as a plain value object: an id of type RequestId, an integer, five groups of
 * a length, a minimum length and an active flag, and one flag for the start point. The type is
 * split over several partial declarations that together declare its properties and two
 * constructors. One constructor leaves every value at its default and the other fills them all
 * from arguments. Request stores instances of it, hands them out through Take, and copies their
 * values into Data and the registry.
 */
using System.Windows.Forms;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.ApplicationServices;

namespace PrivaLix
{
    //===========================================================================

    public partial class ExchangeRequest
    {
        //
        //  Eine Anfrage besteht aus einer Id des anzustossenden Vorgangs, sowie dazugehörige Parameter. 
        //  Für ein Doppel und Bool-Wert gibt es im m_request-Container je eine Membervariable. 

        public RequestId ReqId { get; set; }
    }

    //===========================================================================

    public partial class ExchangeRequest
    {
        /// <summary>
        /// IntValue is set only through the constructors; Request.GetDataValues always passes 0 for
        /// it.
        /// </summary>
        public int  IntValue { get; set; }

        /// <summary>
        /// Each of the five groups below has the same shape: a length, its minimum and a flag.
        /// Request copies each group field by field into Data and to the registry under matching
        /// names.
        /// </summary>
        public double DoubleValueLk { get; set; }
        public double DoubleValueLk_min { get; set; }
        public bool BoolValueLk { get; set; }

        public double DoubleValueLr { get; set; }
        public double DoubleValueLr_min { get; set; }
        public bool BoolValueLr { get; set; }

        public double DoubleValueWr { get; set; }
        public double DoubleValueWr_min { get; set; }
        public bool BoolValueWr { get; set; }

        public double DoubleValueKk { get; set; }
        public double DoubleValueKk_min { get; set; }
        public bool BoolValueKk { get; set; }

        public double DoubleValueKd { get; set; }
        public double DoubleValueKd_min { get; set; }
        public bool BoolValueKd { get; set; }

        /// <summary>
        /// A single flag shared by all five groups rather than one per group; Request stores it as
        /// fromStartPoint.
        /// </summary>
        public bool FromStartPoint { get; set; }
    }

    //===========================================================================

    public partial class ExchangeRequest
    {
        /// <summary>
        /// Default request with ReqId None, zero numbers and false flags. Request.Take puts one of
        /// these in place of the request it hands out, so Take returns such a default when nothing
        /// was stored since the previous Take.
        /// </summary>
        public ExchangeRequest()
        {
            ReqId = RequestId.None;

            IntValue = 0;

            DoubleValueLk = 0.0d;
            DoubleValueLk_min = 0.0d;
            BoolValueLk = false;

            DoubleValueLr = 0.0d;
            DoubleValueLr_min = 0.0d;
            BoolValueLr = false;

            DoubleValueWr = 0.0d;
            DoubleValueWr_min = 0.0d;
            BoolValueWr = false;

            DoubleValueKk = 0.0d;
            DoubleValueKk_min = 0.0d;
            BoolValueKk = false;

            DoubleValueKd = 0.0d;
            DoubleValueKd_min = 0.0d;
            BoolValueKd = false;

            FromStartPoint = false;
        }
    }

    //===========================================================================

    public partial class ExchangeRequest
    {
        //  Hilfskonstruktor:
        //
        public ExchangeRequest(RequestId id, int i,
                               double doubleValueLk, double doubleValueLk_min, bool booleanValueLk_akt,
                               double doubleValueLr, double doubleValueLr_min, bool booleanValueLr_akt,
                               double doubleValueWr, double doubleValueWr_min, bool booleanValueWr_akt,
                               double doubleValueKk, double doubleValueKk_min, bool booleanValueKk_akt,
                               double doubleValueKd, double doubleValueKd_min, bool booleanValueKd_akt,
                               bool boolValueFromEnd)
        {
            // Arguments arrive in the same group order as the properties (length, minimum, flag
            // for each group), and the final bool goes to FromStartPoint. Swapping the two doubles
            // of a group still compiles but silently exchanges length and minimum.
            ReqId = id;

            IntValue = i;

            DoubleValueLk = doubleValueLk;
            DoubleValueLk_min = doubleValueLk_min;
            BoolValueLk = booleanValueLk_akt;

            DoubleValueLr = doubleValueLr;
            DoubleValueLr_min = doubleValueLr_min;
            BoolValueLr = booleanValueLr_akt;

            DoubleValueWr = doubleValueWr;
            DoubleValueWr_min = doubleValueWr_min;
            BoolValueWr = booleanValueWr_akt;

            DoubleValueKk = doubleValueKk;
            DoubleValueKk_min = doubleValueKk_min;
            BoolValueKk = booleanValueKk_akt;

            DoubleValueKd = doubleValueKd;
            DoubleValueKd_min = doubleValueKd_min;
            BoolValueKd = booleanValueKd_akt;

            FromStartPoint = boolValueFromEnd;
        }
    }
}
