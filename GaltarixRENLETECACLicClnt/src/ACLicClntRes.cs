using Galtarix.RENLETEC.Error;

namespace Galtarix.RENLETEC.ACLicClnt
{
	/// <summary>
	/// Resource manager bound to the "Galtarix.RENLETEC.ACLicClnt.ACLicClntRes" resource base name;
	/// LicClientException looks up error text here by numeric code.
	/// </summary>
	internal class ACLicClntRes : KfxResourceManager
	{
		public ACLicClntRes()
			: base("Galtarix.RENLETEC.ACLicClnt.ACLicClntRes")
		{

		}
	}
}
