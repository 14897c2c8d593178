/*
 * Carries one request between callers, together with the settings that go with it. It holds a
 * request id, an integer, and for each of five element kinds (Lk, Lr, Wr, Kk, Kd) a split length,
 * a minimum length and an on/off flag, plus the FromStartPoint choice. The parameterless
 * constructor gives an empty request with ReqId None and every value zero or false, which is what
 * a consumer sees after the pending request has been taken. The full constructor fills every
 * property in parameter order, so a caller that snapshots session values must pass them in the
 * same Lk, Lr, Wr, Kk, Kd grouping.
 */
using Autodesk.Revit.DB;

namespace SplitMEPElements
{
    public class ExchangeRequest
    {
        public RequestId ReqId { get; set; }
        public int IntValue { get; set; }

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

        // the length is measured from the end (false) or the start of the Mepelement (true)
        public bool FromStartPoint { get; set; }

        /// <summary>
        /// The defaults here are not the session defaults held in Data (1500, 200, true); a
        /// default-constructed request carries zeros and false for every kind.
        /// </summary>
        public ExchangeRequest()
        {
            ReqId = RequestId.None;
            IntValue = 0;

            DoubleValueLk = 0;
            DoubleValueLk_min = 0;
            BoolValueLk = false;

            DoubleValueLr = 0;
            DoubleValueLr_min = 0;
            BoolValueLr = false;

            DoubleValueWr = 0;
            DoubleValueWr_min = 0;
            BoolValueWr = false;

            DoubleValueKk = 0;
            DoubleValueKk_min = 0;
            BoolValueKk = false;

            DoubleValueKd = 0;
            DoubleValueKd_min = 0;
            BoolValueKd = false;

            FromStartPoint = false;
        }

        public ExchangeRequest(
            RequestId id,
            int i,
            double doubleValueLk,
            double doubleValueLk_min,
            bool booleanValueLk_akt,
            double doubleValueLr,
            double doubleValueLr_min,
            bool booleanValueLr_akt,
            double doubleValueWr,
            double doubleValueWr_min,
            bool booleanValueWr_akt,
            double doubleValueKk,
            double doubleValueKk_min,
            bool booleanValueKk_akt,
            double doubleValueKd,
            double doubleValueKd_min,
            bool booleanValueKd_akt,
            bool boolValueFromEnd
            )
        {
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

            // The last argument, whatever its name, becomes FromStartPoint, so passing true means
            // the length is measured from the start of the element.
            FromStartPoint = boolValueFromEnd;
        }

    }
}
