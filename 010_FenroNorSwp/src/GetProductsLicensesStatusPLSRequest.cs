/*
 * Request with no payload: only its GetProductsLicensesStatus type identifies it, and GetAsString
 * returns an empty string.
 */
namespace FenroNor.Swp
{
    public class GetProductsLicensesStatusPLSRequest : PLSRequest
    {
        public override PLSRequestType RequestType
        {
            get { return PLSRequestType.GetProductsLicensesStatus; }
        }

        public override string GetAsString()
        {
            string res = string.Empty;

            return res;
        }

    }
}
