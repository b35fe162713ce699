/*
 * Holds one client connection to a license server over .NET Remoting. Connect creates the proxy
 * and obtains a server key and boot GUID through GetLicSrvKey. For a positive instance ID it also
 * checks the ACInst server license. The key and GUID are then sent with every Execute call. Server
 * errors come back as SOAP-serialized LicSrvException bytes, which DeserializeObject rebuilds so
 * they can be rethrown. Ping compares boot GUIDs to detect a server restart, and Dispose clears
 * the state that IsInvalid tests.
 */
using System;
using System.Runtime.Serialization;
using System.Net;
using Galtarix.RENLETEC.Log;

namespace Galtarix.RENLETEC.ACLicClnt
{
	internal class LicClientRemotingConn : IDisposable
	{
		/// <summary>
		/// Marks that no server key is held; Dispose and IsInvalid compare against it.
		/// </summary>
		private const int	mc_nInvalidKey = -1;
		/// <summary>
		/// This error code and the next are the server errors that CheckLicense maps to false
		/// instead of rethrowing.
		/// </summary>
		private const int	mc_nErrCantConnectToACInst = 8010;
		private const int	mc_nErrUnknownACInstServer = 8034;

		private ACLicInf.ILicInterface	m_oImp;
		private LicServerInfo	m_oServerInfo;
		private System.Guid	m_oServerBootGuid = System.Guid.Empty;
		private long		m_lSrvKey = mc_nInvalidKey;
		private string		m_strName;
        private string      m_strHostName;          // computer name + license manager source indicator
		private int			m_nInstanceID;
		/// <summary>
		/// The default -1 is copied into the channel sink "timeout" property by ConnectToRemoting.
		/// </summary>
		private int			m_nConnectionTimeoutMilliSeconds = -1;

		private bool m_bUseDefaultWebProxy = true;

		public LicClientRemotingConn( LicServerInfo oServer, string strName, int nInstanceID )
		{
			m_oServerInfo = oServer;
			m_strName = strName;
			m_nInstanceID = nInstanceID;
            string strHostComputerName = System.Net.Dns.GetHostName();

            // get the session ID in a separate thread so that the main thread does not believe it is impersonating
            // and will not revert prematurely
            System.Threading.EventWaitHandle oWaitHandle = new System.Threading.EventWaitHandle(false, System.Threading.EventResetMode.ManualReset);
            // Captured by the delegate and written on the pool thread; it is read only after
            // WaitOne returns, which happens after Set.
            int nSessionID = 0;
            System.Threading.ThreadPool.QueueUserWorkItem(delegate(object oDummy)
            {
                nSessionID = System.Diagnostics.Process.GetCurrentProcess().SessionId;
                oWaitHandle.Set();  // signal that the work is done
            });
            oWaitHandle.WaitOne();  // wait for the work to be done
            oWaitHandle.Close();

            // Example: host "PC1" in session 2 gives "PC1:2:0", which becomes "PC1:2:0:Merge" on
            // Windows NT 6 or later.
            m_strHostName = string.Format("{0}:{1}:{2}", strHostComputerName, nSessionID, 0); // this instance of LicenseManager was created remotely
            
            if (IsWindowsVistaOrAbove())
			{
                m_strHostName += ":Merge"; // this instance of LicenseManager was created remotely, and from a Vista or above client
			}
		}

        public void Dispose()
        {
            // The server is asked to delete the instance only if a key was obtained. Failures are
            // swallowed because the local state is cleared either way.
            if (m_lSrvKey != mc_nInvalidKey)
            {
                try
                { 
                    Execute(ACLicInf.LicOperationEnum.ACDeleteInstanceByZeroClient);
                }
                catch
                {
                }
            }
            // After this reset IsInvalid returns true, and Ping will recreate the proxy because
            // m_oImp is null.
            m_lSrvKey = mc_nInvalidKey;
            m_oServerBootGuid = System.Guid.Empty;
            m_oImp = null;
        }

        /// <summary>
        /// Virtual so a subclass can send a different key to GetLicSrvKey.
        /// </summary>
        protected virtual string HostKey
        {
            get
            {
                return m_strHostName;
            }
        }

		static internal object DeserializeObject( Byte [] byArr )
		{
			object oExc = null;
			IFormatter formatter = new System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
            // The binder limits which types the formatter may build from the server's bytes.
            formatter.Binder = new AscentDeserializationBinder();
			System.IO.MemoryStream stream = new System.IO.MemoryStream( byArr );
			try { 
				oExc = formatter.Deserialize( stream ); 
			}
			catch ( System.Exception e )
			{
				// The failure is logged and then rethrown unchanged; the finally block closes the
				// stream in both cases.
				CaptureLog log = new CaptureLog();
				log.LogError( "", 0, 0, 0, 0, 0, e.Message, e.StackTrace, "" );
				throw;		// no point trying to go on
			}
			finally
			{
				stream.Close();
			}
			return oExc;
		}

		public bool IsInvalid()
		{
			// The proxy, the server key and the boot GUID must all be set for the connection to
			// count as valid.
			return m_oImp == null || m_lSrvKey == mc_nInvalidKey || m_oServerBootGuid.CompareTo(System.Guid.Empty) == 0;
		}

		public string ServerBootGuid
		{
			get	{ return m_oServerBootGuid.ToString(); }
		}

		public int ConnectionTimeoutMilliSeconds
		{
			get	{ return m_nConnectionTimeoutMilliSeconds; }
			set { m_nConnectionTimeoutMilliSeconds = value; }
		}

		public bool UseDefaultWebProxy
		{
			get	{ return m_bUseDefaultWebProxy; }
			set { m_bUseDefaultWebProxy = value; }
		}

		public System.Guid Ping()
		{
			// Only the proxy is created here; no server key is requested, so IsInvalid can still
			// be true after a successful Ping.
			if ( m_oImp == null )
			{
				ConnectToRemoting();
			}
			System.DateTime dtPing = System.DateTime.Now;
			try
			{
				System.Guid oBootGuid = m_oImp.Ping();
				// An empty stored GUID (never connected, or disposed) accepts any reply. Otherwise
				// a mismatch, such as stored A and returned B, means the server restarted.
				if ( m_oServerBootGuid.CompareTo(System.Guid.Empty) != 0 && m_oServerBootGuid.CompareTo(oBootGuid) != 0 )
				{
					throw new LicClientException( this, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.ACLIC_ERROR_SERVER_HAS_REBOOTED );
				}
				return oBootGuid;
			}
			catch ( System.Exception )
			{
				System.TimeSpan elapsedTime = System.DateTime.Now - dtPing;
				throw;
			}
		}		

		public void Connect()
		{
			// Releases any earlier server instance first, so a reconnect starts from empty state.
			Dispose();

			ConnectToRemoting();

			try
			{
				this.GetLicServerConnHandle();

				// Only positive instance IDs trigger the ACInst license check; zero or negative
				// IDs skip it.
				if ( m_nInstanceID > 0 )
				{
					// check that we can connect to ACInst

					if ( ! CheckLicense(Galtarix.ACLicDefsLib.ACLicTypeEnumTag.LT_ACINST_SERVER) )
					{
						throw new LicClientException( this, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.ACLIC_ERROR_NOT_ENOUGH_LICENSES );
					}
				}
			}
			catch
			{
				// Any failure clears the state again, so a partly opened connection is not left
				// looking valid.
				Dispose();
				throw;
			}
		}		

		public string ServerName
		{
			get	{ return m_oServerInfo.Name;	}
		}

		public object Execute( ACLicInf.LicOperationEnum eOperation )
		{
			return Execute( eOperation, null );
		}

		public object Execute( ACLicInf.LicOperationEnum eOperation, object [] oArgArray )
		{
			object [] oTempArray = null;
			return Execute( eOperation, oArgArray, ref oTempArray );
		}

		public object Execute( ACLicInf.LicOperationEnum eOperation, object [] oArgArray, ref object [] oRefArgArray )
		{
			using ( KdbLog oLog = new KdbLog() )
			{
				oLog.Log( "Execute " + eOperation + " on server " + m_oServerInfo.Name );
				System.DateTime dtExec = System.DateTime.Now;
				try
				{
					object oObjRet = null;
					// A null return means success, with the result in oObjRet and oRefArgArray
					// possibly updated. Non-null bytes hold a serialized server exception.
					Byte [] byExc = m_oImp.Execute( m_lSrvKey, m_oServerBootGuid, eOperation, oArgArray, ref oObjRet, ref oRefArgArray );
					if ( byExc != null )
					{
						Galtarix.RENLETEC.ACLicSrv.LicSrvException oExc = (Galtarix.RENLETEC.ACLicSrv.LicSrvException) DeserializeObject( byExc );
						throw oExc;
					}
					return oObjRet;
				}
				catch ( System.Exception e )
				{
					System.TimeSpan elapsedTime = System.DateTime.Now - dtExec;
					// Every failure is logged and rethrown, including exceptions rebuilt from the
					// server's reply.
					oLog.Log( "Connection to " + m_oServerInfo.Name + " failed. " + e.Message );
					throw;
				}
			}
		}

		private void ConnectToRemoting()
		{
			// WebRequest.DefaultWebProxy is process-wide, so clearing it affects every web request
			// in the process, not just this connection.
			if ( ! UseDefaultWebProxy )
			{
				WebRequest.DefaultWebProxy = null;
			}

			string strNameTCP = string.Format("http://{0}:{1}/LicInterface", m_oServerInfo.Name, m_oServerInfo.PortNumber);		//GMCE0040464
			m_oImp = (ACLicInf.ILicInterface) System.Runtime.Remoting.RemotingServices.Connect ( typeof( ACLicInf.ILicInterface ), strNameTCP);
			try
			{
				System.Collections.IDictionary clientSinkProperties = System.Runtime.Remoting.Channels.ChannelServices.GetChannelSinkProperties ( m_oImp );
				// The timeout is set on this proxy's channel sink properties. Any failure is
				// passed to ThrowLicClientException.
				clientSinkProperties["timeout"] = ConnectionTimeoutMilliSeconds;
			}
			catch ( System.Exception e )
			{
				LicClientException.ThrowLicClientException( this, e );
			}
		}

		private void GetLicServerConnHandle()
		{
			using ( KdbLog oLog = new KdbLog() )
			{
				Byte [] byExc = null;
				System.DateTime dtConnect = System.DateTime.Now;
				try
				{
					oLog.Log( "Connecting to " + m_oServerInfo.Name + " with timeout=" + m_nConnectionTimeoutMilliSeconds + " ms" );
					// The key and boot GUID arrive through ref parameters. They are logged before
					// the error check, so the log shows what came back even when the server
					// reports an error.
					byExc = m_oImp.GetLicSrvKey( HostKey, m_strName, ref m_lSrvKey, ref m_oServerBootGuid ); 
					oLog.Log( "Connected to " + m_oServerInfo.Name + ", " + m_oServerBootGuid.ToString() + "[" + m_lSrvKey + "]" );
					if ( byExc != null )
					{
						Galtarix.RENLETEC.ACLicSrv.LicSrvException oExc = (Galtarix.RENLETEC.ACLicSrv.LicSrvException) DeserializeObject( byExc );
						throw oExc;
					}
				}
				catch ( System.Exception e )
				{
					System.TimeSpan elapsedTime = System.DateTime.Now - dtConnect;
					oLog.Log( "Connection to " + m_oServerInfo.Name + " failed. " + e.Message );
					throw;
				}
			}
		}

		private bool CheckLicense( Galtarix.ACLicDefsLib.ACLicTypeEnumTag eLicense )
		{
			try
			{
				int nCount = 0; // reserved on server for future use.
                int nLicense = (int)eLicense;
				object[] oExecuteArgArray = new object[] { nLicense, nCount };
				object[] oExecuteRefArgArray = null;
				// The result is ignored: returning without an exception is what counts as the
				// license being present.
				Execute( ACLicInf.LicOperationEnum.ACExpirableVolume, oExecuteArgArray, ref oExecuteRefArgArray );
				return true;
			}
			catch( Galtarix.RENLETEC.ACLicSrv.LicSrvException e )
			{
				int nError = e.Error;
				// Only these two server codes mean ACInst is unavailable; any other server error,
				// and any non-server exception, propagates.
				if ( nError == mc_nErrCantConnectToACInst
					|| nError == mc_nErrUnknownACInstServer )
				{
					// we know they are invalid, but is it possible they are not installed?
					return false;
				}

				throw;
			}
		}

		private bool IsWindowsVistaOrAbove()
		{
            System.OperatingSystem osVersion = Environment.OSVersion;
            // Vista is NT version 6.0, so for example Windows 7 (6.1) returns true and XP (5.1)
            // returns false.
            return osVersion.Platform == PlatformID.Win32NT
                && !(osVersion.Version.Major < 6); // that we're vista or above
		}

	}
}
