/*
 * Payload-free request identified only by its GetServiceHostName type; GetAsString returns an
 * empty string.
 */
namespace FenroNor.Swp
{
    public class GetServiceHostNamePLSRequest : PLSRequest
    {
        public override PLSRequestType RequestType
        {
            get { return PLSRequestType.GetServiceHostName; }
        }

        public override string GetAsString()
        {
            string res = string.Empty;

            return res;
        }
    }
}
