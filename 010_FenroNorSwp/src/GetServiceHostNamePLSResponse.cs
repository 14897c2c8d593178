namespace FenroNor.Swp
{
    public class GetServiceHostNamePLSResponse : PLSResponse
    {
        public string HostName { get; private set; }

        public override string GetAsString()
        {
            var res = HostName;

            return res;
        }
    }
}
