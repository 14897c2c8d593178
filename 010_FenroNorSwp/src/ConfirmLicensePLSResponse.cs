/*
 * Carries a license string and a master network license string and serializes them as
 * License|MasterNetworkLicense, using the Separator from PLSResponse; a null value appends
 * nothing, leaving only the other value and the '|'.
 */
using System.Text;

namespace FenroNor.Swp
{
    public class ConfirmLicensePLSResponse : PLSResponse
    {
        public ConfirmLicensePLSResponse(string license, string masterNetworkLicense)
        {
            License = license;
            MasterNetworkLicense = masterNetworkLicense;
        }

        public string MasterNetworkLicense { get; private set; }
        public string License { get; private set; }

        public override string GetAsString()
        {
            var builder = new StringBuilder();
            builder.Append(License);
            builder.Append(Separator);
            builder.Append(MasterNetworkLicense);
            var res = builder.ToString();

            return res;
        }
    }
}
