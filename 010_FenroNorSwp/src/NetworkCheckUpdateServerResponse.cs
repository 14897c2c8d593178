using System;
using System.Text;
using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	// This class represents one server response to Web Service Check Update function.
	public class NetworkCheckUpdateServerResponse : ServerResponse
	{
		// Constructor.
		public NetworkCheckUpdateServerResponse(string serverResponseAsString)
		{
			// The reply is fields joined by the shared delimiter, status code first; a non-numeric
			// first field makes int.Parse throw.
			string[] splittedResponseStatus = serverResponseAsString.Split(PlantToolsCommon.PlantToolsCommon.SERIALIZED_OBJECT_DELIMITER);
			m_responseStatus = (CheckUpdateResponseStatus)int.Parse(splittedResponseStatus[0]);

			// Any other status leaves both versions null.
			switch (ResponseStatus)
			{
				case CheckUpdateResponseStatus.NewVersionLicenseSupport:
					{
						// Only this status carries versions; field 1 is required and a reply with
						// just the status throws here.
						m_plmLastVersion = PlantToolsCommon.PlantToolsCommon.ParsePartVersion(splittedResponseStatus[1]);

						// Update may not be available.
						if (splittedResponseStatus.Length > 2)
						{
							m_serviceLastVersion = PlantToolsCommon.PlantToolsCommon.ParsePartVersion(splittedResponseStatus[2]);
						}

						break;
					}
			}
		}

		public CheckUpdateResponseStatus ResponseStatus
		{
			get
			{
				return m_responseStatus;
			}
		}

		public Version PlmLastVersion
		{
			get
			{
				return m_plmLastVersion;
			}
			set
			{
				m_plmLastVersion = value;
			}
		}

		public Version ServiceLastVersion
		{
			get
			{
				return m_serviceLastVersion;
			}
			set
			{
				m_serviceLastVersion = value;
			}
		}

		public override string GetAsString()
		{
			StringBuilder stringBuilder = new StringBuilder();
			// Status was already set at construction.
			stringBuilder.Append((int)m_responseStatus);

			switch (this.m_responseStatus)
			{
				case CheckUpdateResponseStatus.NewVersionLicenseSupport:
					// Writes status#plm#service, e.g. "2#1.4.0#1.4.1" (2 standing for whatever
					// NewVersionLicenseSupport is); the second '#' is written even when the
					// service version is null, giving "2#1.4.0#".
					stringBuilder.Append('#');
					stringBuilder.Append(m_plmLastVersion);

					// Last service version may not exist.
					stringBuilder.Append('#');

					// A null service version leaves an empty trailing field, so this relies on the
					// delimiter being '#' and on ParsePartVersion accepting that empty field when
					// the string is read back.
					if (m_serviceLastVersion != null)
					{
						stringBuilder.Append(m_serviceLastVersion.ToString());
					}

					break;

				default:
					break;
			}
			return stringBuilder.ToString();
		}

		// Status of the check update response.
		private readonly CheckUpdateResponseStatus m_responseStatus;

		// Last available version of PlantTools.
		private Version m_plmLastVersion;

		// Last available version of PlantToolsService.
		private Version m_serviceLastVersion;
	}
}
