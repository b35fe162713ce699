/*
 * Exposes an expirable volume license record to COM clients as a read-only wrapper: each property
 * forwards to the ACLicInf.IExpirableVolume handed to the constructor.
 */
using System;

namespace Galtarix.RENLETEC.ACLicClnt
{
	#region Interface ILicClientExpirableVolume
	[System.Runtime.InteropServices.ComVisible(true)]
	[System.Runtime.InteropServices.Guid("C0AB23B8-9CCB-4f79-A0CF-99915C9CDDCF")]
	public interface ILicClientExpirableVolume
	{
		int				VolumeMax		{ get; }
		DateTime		Expires			{ get; }
		int				VolumeCurrent	{ get; }
	}
	#endregion

	#region Class LicClientExpirableVolume
	/// <summary>
	/// ClassInterfaceType.None gives no generated class interface, so COM callers reach the members
	/// through ILicClientExpirableVolume.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	[System.Runtime.InteropServices.Guid("FC68E48E-0F49-4f14-8180-EE6AF76CB234")]
	[System.Runtime.InteropServices.ProgId("ACLicClnt.LicClientExpirableVolume")]
	[System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)]
	public class LicClientExpirableVolume : ILicClientExpirableVolume
	{	
		private ACLicInf.IExpirableVolume	m_oImp = null;
		/// <summary>
		/// No null check is made; reading any property with a null oImp throws
		/// NullReferenceException.
		/// </summary>
		public LicClientExpirableVolume( ACLicInf.IExpirableVolume oImp )
		{
			m_oImp = oImp;
		}

		#region ILicClient Members
		/// <summary>
		/// Values are read from the wrapped object on every access, not cached here.
		/// </summary>
		public int					VolumeMax		{ get { return m_oImp.VolumeMax; } }
		public DateTime				Expires			{ get { return m_oImp.Expires; } }
		public int					VolumeCurrent	{ get { return m_oImp.VolumeCurrent; } }
		#endregion
	}
	#endregion
}
