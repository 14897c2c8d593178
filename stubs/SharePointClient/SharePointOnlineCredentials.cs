// Stand-in for SharePoint's SharePointOnlineCredentials: holds the account; no sign-in service is reached.
using System;
using System.Net;
using System.Security;

namespace Microsoft.SharePoint.Client
{
    public class SharePointOnlineCredentials : ICredentials
    {
        public SharePointOnlineCredentials(string username, SecureString password) { UserName = username; }

        public string UserName { get; }

        public NetworkCredential GetCredential(Uri uri, string authType) { return null; }
    }
}
