/*
 * Holds a license server's name and port, plus two flags that default to false through the chained
 * constructors; instances are read-only after construction and matched by name alone.
 */
using System;
using Galtarix.Log;
using Galtarix.RENLETEC.Trace;
using Galtarix.RENLETEC.Config;
using Galtarix.RENLETEC.Licensing;

namespace Galtarix.RENLETEC.ACLicClnt
{
	internal class LicServerInfo
	{
		string m_strName;
		int m_nPortNumber;
		bool m_bHasEnterpriseInACConfig;
		bool m_bRemoteBackup;
		public string Name{get{return m_strName;}}
		public int PortNumber{get{return m_nPortNumber;}}
		public bool RemoteBackup{get{return m_bRemoteBackup;}}
		public LicServerInfo(string strName, int nPortNumber)
			:this(strName, nPortNumber, false)
		{
		}
		public LicServerInfo(string strName, int nPortNumber, bool bHasEnterpriseInACConfig)
			:this(strName, nPortNumber, bHasEnterpriseInACConfig, false)
		{
		}
		public LicServerInfo(string strName, int nPortNumber, bool bHasEnterpriseInACConfig, bool bRemoteBackup)
		{
			m_nPortNumber = nPortNumber;
			m_strName = strName;
			m_bHasEnterpriseInACConfig = bHasEnterpriseInACConfig;
			m_bRemoteBackup = bRemoteBackup;
		}
		public bool Matches(LicServerInfo oToMatch)
		{
			// Port and flags are ignored and a null argument gives false; CompareTo uses
			// culture-sensitive ordering, so names match under current-culture rules.
			return oToMatch != null && this.Name.CompareTo(oToMatch.Name) == 0;
		}
	}
}
