using System;
using System.Threading;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Threading;

namespace Galtarix.RENLETEC.ACLicClnt
{
	// periodically, the LicPinger wakes up, pings the server, and lets the LicClientConnection know whether the connection is still valid
	// this works because once the LicClientConnection connects to the license server, it cannot disconnect by itself.
	// so, either it is connected or the server is not available.
	internal class LicPinger : BackgroundWorker
	{
		private LicClientConnection m_oLicConnection;
		private string m_strParentName;
		internal LicPinger( LicClientConnection oLicConnection, TimeSpan oDelayTime, string strParentName )
			: base( oDelayTime, ThreadPriority.Normal )
		{
			m_oLicConnection = oLicConnection;
			m_strParentName = strParentName;
			OnStart();
		}

		protected override void HandleException(Exception oException)
		{
		}
		
		protected override string GetBackgroundThreadName() 
		{
			return "License Server Pinger " + m_strParentName;
		}

		protected override bool DoWork()
		{
			int nPingCount = 5;
			while ( nPingCount-- > 0 )
			{
				try
				{
					// try at most 5 times per wake-up
					m_oLicConnection.Ping();	
					m_oLicConnection.CheckServerAvailability();
				}
				catch ( Exception )
				{
					continue;
				}
				break;
			}
			return false;
		}
	}
}
