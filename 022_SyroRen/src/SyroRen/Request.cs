/*
 * Keeps one ExchangeRequest slot replaced atomically with Interlocked.Exchange; Take hands out the
 * current request and leaves a fresh empty one behind, so each stored request is consumed once.
 */
using System.Windows.Forms;
using System.Data.SqlClient;
using EvroTix;
using System.Threading;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Plumbing = Autodesk.Revit.DB.Plumbing;

namespace SyroRen
{
    public class Request
    {
        private ExchangeRequest m_request = new ExchangeRequest();

        public ExchangeRequest Take()
        {
            return Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }

        public void setDataValues(ExchangeRequest request = null)
        {
            // A null argument leaves the stored request unchanged.
            if (request != null)
                Interlocked.Exchange(ref m_request, request);
        }

        public ExchangeRequest getDataValues()
        {
            // Reads without swapping, so the request stays in place for the next Take.
            return m_request;
        }

        public void MakeXRequest(ExchangeRequest request)
        {
            Interlocked.Exchange(ref m_request, request);
        }
    }
}
