namespace FenroNor.Swp
{
    public class GetServiceHostNamePLSResponse : PLSResponse
    {
        /// <summary>
        /// The whole response is the host name, so one constructor serves the server and the client.
        /// </summary>
        public GetServiceHostNamePLSResponse(string hostName)
        {
            HostName = hostName;
        }

        public string HostName { get; private set; }

        public override string GetAsString()
        {
            var res = HostName;

            return res;
        }
    }
}
