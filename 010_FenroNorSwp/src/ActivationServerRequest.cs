/*
 * Builds the activation request that is sent to the license server. It wraps a RequestCode,
 * reports RequestType.Activation, and serializes to the request code string followed by optional
 * '#'-separated fields.
 */
using System.Text;
using log4net;

namespace FenroNor.Swp
{
	public class ActivationServerRequest : ServerRequest
	{
		private static readonly ILog Logger = LogManager.GetLogger(typeof (ActivationServerRequest));

		protected RequestCode m_requestCode;
		protected double? m_customerUtcTimezoneOffset;
		protected string p_pcName;

		public ActivationServerRequest(RequestCode requestCode)
		{
			m_requestCode = requestCode;
		}

		public RequestCode RequestCode
		{
			get { return m_requestCode; }
		}

		public override RequestType RequestType
		{
			get { return RequestType.Activation; }
		}

		public double? CustomerUtcTimezoneOffset
		{
			get { return m_customerUtcTimezoneOffset; }
		}

		public string PCName
		{
			get { return p_pcName; }
		}

		public override string GetAsString()
		{
			StringBuilder result = new StringBuilder();

			result.Append(m_requestCode.GetAsString());

			// Optional fields follow in a fixed order, each prefixed by '#'. With only an offset
			// set the result is "<code>#<offset>"; with both set it is "<code>#<offset>#<pc>".
			if (m_customerUtcTimezoneOffset != null)
			{
				result.Append('#');

				result.Append(CustomerUtcTimezoneOffsetToString((double) m_customerUtcTimezoneOffset));
			}

			if (!string.IsNullOrEmpty(p_pcName))
			{
				result.Append('#');

				result.Append(PCNameToString(p_pcName));
			}

			return result.ToString();
		}
	}
}
