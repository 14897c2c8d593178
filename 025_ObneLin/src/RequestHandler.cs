/*
 * Runs the form's pending request inside Revit's API context. Revit calls Execute after the form
 * raises its external event. Execute atomically takes the queued ExchangeRequest from Request and
 * dispatches on its ReqId. In every case, the finally block re-enables the form through
 * App.ThisApp.WakeFormUp, because the form disabled its controls when it posted the request.
 */
using System;
using System.Linq;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Mechanical;
using Autodesk.Revit.DB.Plumbing;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using System.Windows.Forms;
using Autodesk.Revit.Attributes;

namespace ObneLin {
    using static RequestId;

    /// <summary>
    /// Request handler, safely executed by Revit API.
    /// </summary>
    public partial class RequestHandler : IExternalEventHandler {
        /// <summary>
        /// Millimetres per foot. Revit lengths are in feet, so for example 0.5 ft * 304.8 gives
        /// 152.4 mm.
        /// </summary>
        private const double FT2MM = 304.8;
        private const double EPS = 1.0e-7;

        private Data m_data = new Data();
        /// <summary>
        /// One-slot mailbox shared with the form: the form writes into it through MakeXRequest, and
        /// Execute empties it through Take.
        /// </summary>
        private Request m_request = new Request();
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(IExternalEventHandler));
        public Request Request
        {
            get { return m_request; }
        }

        public String GetName() {
            return Resources.VelvaTro.RequestHandlerName;
        }

        public void Execute(UIApplication uiapp) {
            try {
                // Take swaps in a fresh None request, so each posted request is handled at most
                // once, even if the event fires again.
                ExchangeRequest payload = this.Request.Take();

                switch (payload.ReqId) {
                    case RequestId.None: {
                            return; // no request at this time 
                        }
                    case RequestId.GetDNlist:
                        this.getDN_list(uiapp);
                        break;

                    case RequestId.ResizeChannels:
                        this.ResizeChannels(uiapp, payload);
                        break;
                }
            } catch (Exception ex) {
                // Exceptions are logged and not rethrown, so a failing request does not escape
                // Execute.
                log.Error("Error: ", ex);
            }
            finally {
                // Runs on every path, including the early return for None, so the form's controls
                // come back after each Execute call.
                App.ThisApp.WakeFormUp();
            }

        }
    }
}
