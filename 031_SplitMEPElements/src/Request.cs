/*
 * Holds the single pending ExchangeRequest and moves settings between it, the static session
 * values in Data and the current user's registry. Every swap of the pending request goes through
 * Interlocked.Exchange, so readers and writers on different threads each see a whole request
 * object. Take hands out the pending request and leaves an empty one behind. GetDataValues
 * snapshots Data into a new pending request, and SetDataValues, also reached through MakeXRequest,
 * copies a request into Data and then writes it to the registry.
 */
using Microsoft.Win32;

namespace SplitMEPElements
{
    public class Request
    {
        private ExchangeRequest m_request = new ExchangeRequest();

        /// <summary>
        /// Returns the request stored so far and replaces it with a default one whose ReqId is
        /// None, so a second Take with no new request in between gets that empty request.
        /// </summary>
        public ExchangeRequest Take()
        {
            return System.Threading.Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }
        public void SetDataValues(ExchangeRequest request = null)
        {
            // With null, Data is left unchanged and only the registry write below runs, using
            // whatever request is currently pending.
            if (request != null)
            {
                System.Threading.Interlocked.Exchange(ref m_request, request);
                Data.LuftKanalSlaenge = m_request.DoubleValueLk;
                Data.LuftKanalSlaengeMin = m_request.DoubleValueLk_min;
                Data.LuftKanalActive = m_request.BoolValueLk;
                Data.LuftRohrSlaenge = m_request.DoubleValueLr;
                Data.LuftRohrSlaengeMin = m_request.DoubleValueLr_min;
                Data.LuftRohrActive = m_request.BoolValueLr;
                Data.WasserRohrSlaenge = m_request.DoubleValueWr;
                Data.WasserRohrSlaengeMin = m_request.DoubleValueWr_min;
                Data.WasserRohrActive = m_request.BoolValueWr;
                Data.KabelKanalSlaenge = m_request.DoubleValueKk;
                Data.KabelKanalSlaengeMin = m_request.DoubleValueKk_min;
                Data.KabelKanalActive = m_request.BoolValueKk;
                Data.KabelDurchfSlaenge = m_request.DoubleValueKd;
                Data.KabelDurchfSlaengeMin = m_request.DoubleValueKd_min;
                Data.KabelDurchfActive = m_request.BoolValueKd;
                Data.FromStartPoint = m_request.FromStartPoint;
            }

            var _AddinEntry = @"SOFTWARE\RALDERIO\REVIT\2020\SplitMEPElements\Parameter";
            // CreateSubKey opens the key under HKEY_CURRENT_USER, creating it if it is absent, and
            // the using block closes it after all values are written.
            using (RegistryKey _AddinKey = Registry.CurrentUser.CreateSubKey(_AddinEntry))
            if (_AddinKey != null)
            {
                // Lengths are stored as strings through ToString, which formats with the current
                // culture, so 1500.5 may be written as 1500,5; flags are stored as DWord values 1
                // or 0.
                _AddinKey.SetValue(@"luftKanalSlaenge", m_request.DoubleValueLk.ToString());
                _AddinKey.SetValue(@"luftKanalSlaengeMin", m_request.DoubleValueLk_min.ToString());
                _AddinKey.SetValue(@"luftKanalActive", m_request.BoolValueLk, RegistryValueKind.DWord);
                _AddinKey.SetValue(@"luftRohrSlaenge", m_request.DoubleValueLr.ToString());
                _AddinKey.SetValue(@"luftRohrSlaengeMin", m_request.DoubleValueLr_min.ToString());
                _AddinKey.SetValue(@"luftRohrActive", m_request.BoolValueLr, RegistryValueKind.DWord);
                _AddinKey.SetValue(@"wasserRohrSlaenge", m_request.DoubleValueWr.ToString());
                _AddinKey.SetValue(@"wasserRohrSlaengeMin", m_request.DoubleValueWr_min.ToString());
                _AddinKey.SetValue(@"wasserRohrActive", m_request.BoolValueWr, RegistryValueKind.DWord);
                _AddinKey.SetValue(@"kabelKanalSlaenge", m_request.DoubleValueKk.ToString());
                _AddinKey.SetValue(@"kabelKanalSlaengeMin", m_request.DoubleValueKk_min.ToString());
                _AddinKey.SetValue(@"kabelKanalActive", m_request.BoolValueKk, RegistryValueKind.DWord);
                _AddinKey.SetValue(@"kabelDurchfSlaenge", m_request.DoubleValueKd.ToString());
                _AddinKey.SetValue(@"kabelDurchfSlaengeMin", m_request.DoubleValueKd_min.ToString());
                _AddinKey.SetValue(@"kabelDurchfActive", m_request.BoolValueKd, RegistryValueKind.DWord);
                _AddinKey.SetValue(@"fromStartPoint", m_request.FromStartPoint, RegistryValueKind.DWord);
            }
        }
        public ExchangeRequest GetDataValues()
        {
            // The id is set to GetDataValues and the integer to 0; all other fields come from Data
            // in constructor order.
            ExchangeRequest returnRequest =
                new ExchangeRequest(
                   RequestId.GetDataValues,
                   0,
                   Data.LuftKanalSlaenge,
                   Data.LuftKanalSlaengeMin,
                   Data.LuftKanalActive,
                   Data.LuftRohrSlaenge,
                   Data.LuftRohrSlaengeMin,
                   Data.LuftRohrActive,
                   Data.WasserRohrSlaenge,
                   Data.WasserRohrSlaengeMin,
                   Data.WasserRohrActive,
                   Data.KabelKanalSlaenge,
                   Data.KabelKanalSlaengeMin,
                   Data.KabelKanalActive,
                   Data.KabelDurchfSlaenge,
                   Data.KabelDurchfSlaengeMin,
                   Data.KabelDurchfActive,
                   Data.FromStartPoint);

            System.Threading.Interlocked.Exchange(ref m_request, returnRequest);
            return m_request;
        }

        /// <summary>
        /// Replaces the pending request but updates only the Lk length in Data; all other session
        /// values stay as they were.
        /// </summary>
        public void MakeDouble(ExchangeRequest request)
        {
            System.Threading.Interlocked.Exchange(ref m_request, request);
            Data.LuftKanalSlaenge = m_request.DoubleValueLk;
        }

        /// <summary>
        /// Works like MakeDouble but copies only the Lk active flag into Data.
        /// </summary>
        public void MakeBoolean(ExchangeRequest request)
        {
            System.Threading.Interlocked.Exchange(ref m_request, request);
            Data.LuftKanalActive = m_request.BoolValueLk;
        }

        public void MakeXRequest(ExchangeRequest request)
        {
            SetDataValues(request);
        }
    }
}
