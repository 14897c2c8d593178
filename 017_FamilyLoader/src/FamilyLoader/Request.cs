using System.Collections.Generic;
using System.Threading;

namespace FamilyLoader
{
    /// <summary>
    /// What a dialog asks the RequestHandler to do: the kind of request and its values (for a
    /// family run StrValue holds the folder and the XML file; for a transfer ParameterNames holds
    /// the chosen parameters).
    /// </summary>
    public class ExchangeRequest
    {
        public RequestId ReqId { get; set; }
        public List<string> StrValue { get; set; }
        public bool BoolValue { get; set; }
        public object Dialog { get; set; }
        public IEnumerable<string> ParameterNames { get; set; }
    }

    /// <summary>
    /// The one pending request: a dialog stores it with MakeXRequest before it raises the external
    /// event, and the handler takes it (leaving None behind) when Revit runs the event.
    /// </summary>
    public class Request
    {
        private ExchangeRequest m_request = new ExchangeRequest();

        public ExchangeRequest Take()
        {
            return Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }

        public void MakeXRequest(ExchangeRequest request)
        {
            Interlocked.Exchange(ref m_request, request);
        }
    }
}
