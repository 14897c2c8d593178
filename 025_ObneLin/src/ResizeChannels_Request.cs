/*
 * Carries requests from the form to the Revit-side handler. ExchangeRequest holds the request kind
 * plus an optional diameter list or value. Request is a one-slot mailbox that MakeXRequest
 * overwrites and Take resets to a None request, both through Interlocked.Exchange. This keeps the
 * reference swap atomic between the UI thread and Revit's thread.
 */
using System.Collections.Generic;
using System.Threading;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;


namespace ObneLin {
    using static RequestId;

    public class ExchangeRequest {

        public RequestId ReqId { get; set; } = RequestId.None;
        public List<double> DnListe { get; set; }
        public double DnValue { get; set; }



        public ExchangeRequest() {
            this.ReqId = RequestId.None;
        }

       

        public ExchangeRequest(RequestId id, int i, List<double> dnListe) {
            this.ReqId = id;            
            this.DnListe = dnListe;
        }


    }
    /// <summary>
    /// Request implementation, safely executed by Revit API.
    /// </summary>
    public class Request {
        private ExchangeRequest m_request = new ExchangeRequest();

        public ExchangeRequest Take() {
            return Interlocked.Exchange(ref m_request, new ExchangeRequest());
        }
        public void MakeXRequest(ExchangeRequest request) {
            // A request posted before the previous one is taken replaces it.
            Interlocked.Exchange(ref m_request, request);
        }
    } //eo class


}
