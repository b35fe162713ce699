/*
 * COM-visible wrapper that exposes a volume license's limit, current usage and expiry by
 * forwarding each property read to an IExpirableVolume given at construction.
 */
namespace Galtarix.RENLETEC.ACLicClnt
{
	using System;
	using System.Runtime.InteropServices;

	/// <summary>
	/// ILicClientExpirableVolume interface implementation
	/// </summary>
	[Guid("FC68E48E-0F49-4f14-8180-EE6AF76CB234")]
	[ProgId("ACLicClnt.LicClientExpirableVolume")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	public class LicClientExpirableVolume : ILicClientExpirableVolume
	{
		ACLicInf.IExpirableVolume m_oImp;
		/// <summary>
		/// Wraps an existing expirable volume.
		/// </summary>
		/// <param name="oImp">previously constructed IExpirableVolume that we have to implement</param>
		public LicClientExpirableVolume(ACLicInf.IExpirableVolume oImp) 
		{
			// The reference is stored unchecked, so a null one makes every property getter throw
			// NullReferenceException.
			m_oImp = oImp;
		}
		/// <summary>
		/// Implementation of ILicClientExpirableVolume.VolumeMax
		/// </summary>
		public int VolumeMax
		{
			// Nothing is cached, so each read returns the wrapped object's value at that moment.
			get { return m_oImp.VolumeMax; }
		}
		/// <summary>
		/// Implementation of ILicClientExpirableVolume.Expires
		/// </summary>
		public DateTime Expires 
		{ 
			get { return m_oImp.Expires; }
		}
		/// <summary>
		/// Implementation of ILicClientExpirableVolume.VolumeCurrent
		/// </summary>
		public int VolumeCurrent 
		{
			get { return m_oImp.VolumeCurrent; }
		}
	}
}
