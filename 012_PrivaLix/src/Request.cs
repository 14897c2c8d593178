/*
 * Keeps one pending ExchangeRequest in a field that every method swaps with Interlocked.Exchange.
 * SetDataValues, MakeXRequest, MakeDouble and MakeBoolean store a request and copy some or all of
 * its values into the static fields of Data. SetDataValues also writes the pending values to the
 * current user's registry. GetDataValues builds a request from Data instead, and Take removes the
 * pending request, leaving a fresh default.
 */
using System;
using System.Threading;

namespace PrivaLix
{
    public class Request
    {
        private ExchangeRequest m_request = new ExchangeRequest();

        //===========================================================================

        public ExchangeRequest Take()
        {
            // Returns the previous request and installs a new default in one atomic step, so two
            // callers racing on Take never both receive the same stored request.
            return Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }

        //===========================================================================

        public void SetDataValues(ExchangeRequest request = null)
        {
            // With null, nothing is swapped or copied into Data, yet the registry block below
            // still runs. It writes whatever request is pending, which after a Take is a default
            // of zeros and false flags.
            if (request != null)
            {
                Interlocked.Exchange(ref m_request, request);
                Data.luftKanalSlaenge = m_request.DoubleValueLk;
                Data.luftKanalSlaengeMin = m_request.DoubleValueLk_min;
                Data.luftKanalActive = m_request.BoolValueLk;

                Data.luftRohrSlaenge = m_request.DoubleValueLr;
                Data.luftRohrSlaengeMin = m_request.DoubleValueLr_min;
                Data.luftRohrActive = m_request.BoolValueLr;

                Data.wasserRohrSlaenge = m_request.DoubleValueWr;
                Data.wasserRohrSlaengeMin = m_request.DoubleValueWr_min;
                Data.wasserRohrActive = m_request.BoolValueWr;

                Data.kabelKanalSlaenge = m_request.DoubleValueKk;
                Data.kabelKanalSlaengeMin = m_request.DoubleValueKk_min;
                Data.kabelKanalActive = m_request.BoolValueKk;

                Data.kabelDurchfSlaenge = m_request.DoubleValueKd;
                Data.kabelDurchfSlaengeMin = m_request.DoubleValueKd_min;
                Data.kabelDurchfActive = m_request.BoolValueKd;

                Data.fromStartPoint = m_request.FromStartPoint;
            }

            // CreateSubKey opens the key under the current user's hive or creates it along with
            // any missing parents. The using disposes it once all values are written, and the if
            // is the using's only statement.
            String keyLocation = "SOFTWARE\\RALDERIO\\REVIT\\2019\\SplitMEPElements\\Parameter";
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyLocation))
            if (key != null)
            {
                // Doubles are stored as strings through ToString, which formats with the current
                // culture, so 1.5 may be written as 1,5. Anything reading them back has to parse
                // with that same culture.
                key.SetValue("luftKanalSlaenge", m_request.DoubleValueLk.ToString());
                key.SetValue("luftKanalSlaengeMin", m_request.DoubleValueLk_min.ToString());
                // With DWord kind the bool is converted to an integer, so true is stored as 1 and
                // false as 0.
                key.SetValue("luftKanalActive", m_request.BoolValueLk, Microsoft.Win32.RegistryValueKind.DWord);

                key.SetValue("luftRohrSlaenge", m_request.DoubleValueLr.ToString());
                key.SetValue("luftRohrSlaengeMin", m_request.DoubleValueLr_min.ToString());
                key.SetValue("luftRohrActive", m_request.BoolValueLr, Microsoft.Win32.RegistryValueKind.DWord);

                key.SetValue("wasserRohrSlaenge", m_request.DoubleValueWr.ToString());
                key.SetValue("wasserRohrSlaengeMin", m_request.DoubleValueWr_min.ToString());
                key.SetValue("wasserRohrActive", m_request.BoolValueWr, Microsoft.Win32.RegistryValueKind.DWord);

                key.SetValue("kabelKanalSlaenge", m_request.DoubleValueKk.ToString());
                key.SetValue("kabelKanalSlaengeMin", m_request.DoubleValueKk_min.ToString());
                key.SetValue("kabelKanalActive", m_request.BoolValueKk, Microsoft.Win32.RegistryValueKind.DWord);

                key.SetValue("kabelDurchfSlaenge", m_request.DoubleValueKd.ToString());
                key.SetValue("kabelDurchfSlaengeMin", m_request.DoubleValueKd_min.ToString());
                key.SetValue("kabelDurchfActive", m_request.BoolValueKd, Microsoft.Win32.RegistryValueKind.DWord);

                key.SetValue("fromStartPoint", m_request.FromStartPoint, Microsoft.Win32.RegistryValueKind.DWord);
            }
        }

        //===========================================================================

        public ExchangeRequest GetDataValues()
        {
            // Reads all sixteen Data values into a new request tagged GetDataValues with IntValue
            // 0. It also makes that request the pending one, so a following Take returns it.
            var request = new ExchangeRequest(RequestId.GetDataValues, 0,
                                              Data.luftKanalSlaenge, Data.luftKanalSlaengeMin, Data.luftKanalActive,
                                              Data.luftRohrSlaenge, Data.luftRohrSlaengeMin, Data.luftRohrActive,
                                              Data.wasserRohrSlaenge, Data.wasserRohrSlaengeMin, Data.wasserRohrActive,
                                              Data.kabelKanalSlaenge, Data.kabelKanalSlaengeMin, Data.kabelKanalActive,
                                              Data.kabelDurchfSlaenge, Data.kabelDurchfSlaengeMin, Data.kabelDurchfActive,
                                              Data.fromStartPoint);
            Interlocked.Exchange(ref m_request, request);
            return m_request;
        }

        //===========================================================================

        public void MakeDouble(ExchangeRequest request)
        {
            // Replaces the whole pending request but copies only DoubleValueLk into Data. The
            // other values stay only in the pending request, and nothing reaches the registry.
            Interlocked.Exchange(ref m_request, request);
            Data.luftKanalSlaenge = m_request.DoubleValueLk;
        }

        //===========================================================================

        public void MakeBoolean(ExchangeRequest request)
        {
            // Same as MakeDouble, but copies only BoolValueLk.
            Interlocked.Exchange(ref m_request, request);
            Data.luftKanalActive = m_request.BoolValueLk;
        }

        //===========================================================================

        public void MakeXRequest(ExchangeRequest request)
        {
            // Delegates entirely, so a null request here also writes the pending request to the
            // registry without touching Data.
            SetDataValues(request);
        }

        //===========================================================================
    }
}
