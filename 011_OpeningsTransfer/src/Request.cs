using System;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace OpeningsTransfer
{
    public class ExchangeRequest
    {
        protected RequestId m_reqId;

        public RequestId ReqId { get; set; }

        /// <summary>
        /// Liste de DataItem (Grid 1)
        /// </summary>
        public IList<DataItem> SelListe { get; set; }
        public string DnValue { get; set; }
        public int IntValue { get; set; }
        public bool boolValue { get; set; }
        public Stack<Tuple<Stack<object>, object>> SelStack { get; set; }

        public ExchangeRequest()
        {
            m_reqId = RequestId.None;
        }

        /// <summary>
        /// Only the id is stored. The int and list arguments are ignored.
        /// </summary>
        public ExchangeRequest(RequestId id, int i, List<string> dnListe)
        {
            m_reqId = id;
            ReqId = id;
        }
    }

    /// <summary>
    /// Holds the single pending request shared between the UI and the host external event. Reads
    /// and swaps of the reference are atomic.
    /// </summary>
    public class Request
    {
        ExchangeRequest m_request = new ExchangeRequest();

        /// <summary>
        /// Take the current request for processing,
        /// replacing it with an empty dummy no-op request.
        /// Without this low copy thread locking, I encountered
        /// some rare but serious problems when e.g. selecting
        /// an element resulting in closing the window and
        /// raising an external event for the next request.
        /// </summary>
        public ExchangeRequest Take()
        {
            // Swaps in a fresh request atomically, so a request is consumed only once even if the
            // UI posts a new one at the same moment.
            return Interlocked.Exchange(ref m_request,
              new ExchangeRequest());
        }

        public void SetDataValues(ExchangeRequest request = null)
        {
            // A null argument leaves the current request in place instead of clearing it.
            if (request != null)
            {
                Interlocked.Exchange(ref m_request, request);
            }
        }

        /// <summary>
        /// Returns the live instance without consuming it, so changes the caller makes to it are
        /// seen by the next Take.
        /// </summary>
        public ExchangeRequest GetDataValues()
        {
            //return request value
            return m_request;
        }

        public void MakeXRequest(ExchangeRequest request)
        {
            Interlocked.Exchange(ref m_request, request);
        }
    }
}
