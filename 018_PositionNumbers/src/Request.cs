namespace PositionNumbers
{
    using System.Collections.Generic;
    using System.Threading;

    public class ExchangeRequest
    {

        protected RequestId m_reqId;

        /// <summary>
        /// Gets or sets the request id
        /// </summary>
        public RequestId ReqId { get; set; }

        /// <summary>
        /// Gets or sets the list of selected elements
        /// </summary>
        public IList<object> SelListe { get; set; }

        /// <summary>
        /// Gets or sets the value of the DN-Parameter.
        /// </summary>
        public string DnValue { get; set; }

        /// <summary>
        /// Gets or sets the value of the EN parameter
        /// </summary>
        public string EnValue { get; set; }

        /// <summary>
        /// Gets or sets the value of the FN parameter
        /// </summary>
        public string FnValue { get; set; }

        public RefreshDialog Refresh { get; set; }
        public delegate void RefreshDialog();

        /// <summary>
        /// Initializes a new instance of the ExchangeRequest class.
        /// </summary>
        public ExchangeRequest()
        {
            m_reqId = RequestId.None;
        }

        /// <summary>
        /// Initializes a new instance of the ExchangeRequest class.
        /// </summary>
        public ExchangeRequest(RequestId id, int i, List<string> dnListe)
        {
            // Only the id is stored; the other arguments are not used.
            m_reqId = id;
            ReqId = id;
        }

    }

    public class Request
    {
        ExchangeRequest m_request = new ExchangeRequest();

        /// <summary>
        /// returns the current exchange-request and replaces it with a new one
        /// </summary>
        public ExchangeRequest Take()
        {
            // Atomically hands the pending request to the caller and leaves an empty request in
            // its place, so the same request is never taken twice.
            return Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }

        public void setDataValues(ExchangeRequest request = null)
        {
            // in case that a data object was given it is stored as the current request
            if (request != null)
            {
                // A null argument leaves the current request unchanged.
                Interlocked.Exchange(ref m_request, request);
            }
        }

        /// <summary>
        /// method returns the current exchange-request
        /// </summary>
        public ExchangeRequest getDataValues()
        {
            // The current request is returned without being replaced, so a later Take will return
            // it again.
            return m_request;
        }

        /// <summary>
        /// writes a new request
        /// </summary>
        public void MakeXRequest(ExchangeRequest request)
        {
            Interlocked.Exchange(ref m_request, request);
        }

    }

}
