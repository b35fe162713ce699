/*
 * Background worker that pings a license connection and checks server availability, retrying
 * failed attempts up to five times.
 */
using System;
using System.Threading;
namespace Galtarix.RENLETEC.ACLicClnt
{
	internal class LicPinger : Galtarix.RENLETEC.Threading.BackgroundWorker
	{
		LicClientConnection m_oLicConnection;
		string m_strParentName;
		internal LicPinger(LicClientConnection oLicConnection, TimeSpan oDelayTime, string strParentName) 
		: base(oDelayTime, ThreadPriority.Normal)
		{
			m_oLicConnection = oLicConnection;
			m_strParentName = strParentName;
			base.OnStart();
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
			// Post-decrement runs the body at most five times, for nTries 5 down to 1.
			int nTries=5;
			while(nTries-- > 0) try
			{
				m_oLicConnection.Ping();
				m_oLicConnection.CheckServerAvailability();
				// An exception from either call retries from Ping; success and running out of
				// tries both return false.
				return false;
			}
			catch(Exception)
			{
			}			
			return false;
		}
	}
}
