/*
 * Describes a license server by name, port and two flags, all set only by the constructors and
 * never changed afterwards. The shorter constructors chain to the full one with false for the
 * omitted flags. Matches identifies servers by name alone.
 */
using System;

namespace Galtarix.RENLETEC.ACLicClnt
{
	// used both by localsrv_defined connections and the LicServerConnection object during reconciliation
	internal class LicServerInfo
	{
		private string	m_strName;
		private bool	m_bHasEnterpriseInACConfig;
		private int		m_nPortNumber;
		private bool	m_bRemoteBackup;

		public string Name
		{
			get { return m_strName; }
		}

		public int PortNumber
		{
			get { return m_nPortNumber; }
		}

		public bool RemoteBackup
		{
			get { return m_bRemoteBackup; }
		}

		public LicServerInfo( string strName, int nPortNumber )
			: this( strName, nPortNumber, false )
		{
		}

		public LicServerInfo( string strName, int nPortNumber, bool bHasEnterpriseInACConfig )
			: this( strName, nPortNumber, bHasEnterpriseInACConfig, false )
		{
		}
		
		public LicServerInfo( string strName, int nPortNumber, bool bHasEnterpriseInACConfig, bool bRemoteBackup )
		{
			m_nPortNumber = nPortNumber;
			m_strName = strName;
			m_bHasEnterpriseInACConfig = bHasEnterpriseInACConfig;
			m_bRemoteBackup = bRemoteBackup;
		}

		/// <summary>
		/// A null argument gives false. The port and flags are ignored, so the same name on
		/// different ports matches. String.CompareTo is case-sensitive, so "lic1" and "LIC1" do not
		/// match.
		/// </summary>
		public bool Matches( LicServerInfo oToMatch )
		{
			return oToMatch != null && Name.CompareTo(oToMatch.Name) == 0;
		}
	}
}
