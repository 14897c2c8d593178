/*
 * RequestType is sent as a header, and a non-empty GetAsString becomes the POST body.
 */
namespace FenroNor.Swp
{
    public abstract class PLSRequest
    {
        public abstract PLSRequestType RequestType { get; }

        public abstract string GetAsString();
    }
}
