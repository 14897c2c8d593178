// Stand-in for SharePoint's ClientContext: the site's web and its lists.
namespace Microsoft.SharePoint.Client
{
    public class ClientContext : ClientRuntimeContext
    {
        public ClientContext(string webFullUrl) : base(webFullUrl) { Web = new Web(); }

        public Web Web { get; }
    }
}
