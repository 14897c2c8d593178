// Stand-in for SharePoint's ClientRuntimeContext: queues loads and runs them with ExecuteQuery. No server can be
// reached and no sign-in is accepted, so ExecuteQuery always refuses, as a licence server's stand-in must.
using System;
using System.Collections.Generic;
using System.Net;

namespace Microsoft.SharePoint.Client
{
    public class ClientRuntimeContext : IDisposable
    {
        readonly List<object> pending = new List<object>();

        public ClientRuntimeContext(string webFullUrl) { Url = webFullUrl; }

        public string Url { get; }
        public ICredentials Credentials { get; set; }

        public void Load<T>(T clientObject) { pending.Add(clientObject); }

        public void ExecuteQuery()
        {
            pending.Clear();
            throw new WebException("Sign-in to " + Url + " refused (stand-in: no SharePoint server here).", WebExceptionStatus.ProtocolError);
        }

        public void Dispose() { }
    }
}
