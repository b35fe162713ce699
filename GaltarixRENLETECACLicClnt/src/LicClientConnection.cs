/*
 * Forwards licensing operations to a remote license server over .NET Remoting on HTTP, and
 * recovers from failures by reconnecting or by moving to another server in the configured list.
 * Almost every public operation packs its arguments into an object array and goes through the
 * private Execute overload. That overload holds the per-instance lock, opens a connection on
 * demand through InitConnection, and loops until the call succeeds or DetermineClientErrResponse
 * decides to throw. InitConnection tears down the old connection and pinger, takes a reference on
 * a process-wide HTTP channel, connects, and re-requests every feature recorded in
 * m_oUsedFeatureHash, so held features follow the client to a new server. Volume calls round-trip
 * a cached string that is persisted to a file under the local scripts folder. The name of the
 * server last connected to is stored through AscentInfo, so a later instance starts there.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Messaging;
using System.Threading;

using ACLicInf;

using Galtarix.ACLicDefsLib;

using Galtarix.RENLETEC.ACLicSrv;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Error;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.Remoting;

namespace Galtarix.RENLETEC.ACLicClnt
{
	/// <summary>
	/// ClassInterfaceType.None exposes no generated class interface, so COM clients reach the
	/// members only through ILicClientConnection; the ProgId allows late-bound creation by name.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("C172FB96-0A50-4B79-A3DE-525AD3EF2FAE")]
	[ProgId("ACLicClnt.LicClientConnection")]
	[ComVisible(true)]
	public class LicClientConnection : ILicClientConnection, IDisposable
	{

		#region Private Constants

		/// <summary>
		/// Default cap on failed attempts within one Execute call; RetriesExpired gives up once the
		/// count goes past it, or earlier if TotalTimeoutSeconds elapses first.
		/// </summary>
		const int mc_nDefaultMaxRetries = 300;
		/// <summary>
		/// Once more than this many attempts on the current server have ended with an Unknown
		/// response, DetermineClientErrResponse turns the response into Retry, so a fresh
		/// connection is built.
		/// </summary>
		const int mc_nGetNewConnectionAfterRetries = 10;

		/// <summary>
		/// Setting name under which the server last connected to is read and written through
		/// AscentInfo; GetNextServer starts from it when no server has been chosen yet.
		/// </summary>
		const string cm_strRegLastServerKeyName = "LastLicServer";

		/// <summary>
		/// File in the local scripts folder that holds the cached volume string between runs.
		/// </summary>
		const string cm_strSavedVolumeFile = "recogn.sbx";

		/// <summary>
		/// Readonly rather than const because it depends on AscentInfo.LocalPath and is built in
		/// the constructor.
		/// </summary>
		readonly string cm_strLocalScriptsFolder;

		#endregion Private Constants

		#region Private Variables

		/// <summary>
		/// Null until the first InitConnection and again after each DisposeConnection; Execute
		/// treats null or IsInvalid() as a reason to reconnect.
		/// </summary>
		private LicClientRemotingConn m_oLicConn = null;
		/// <summary>
		/// Recreated on each InitConnection with a nine-minute period and disposed in
		/// DisposeConnection.
		/// </summary>
		private LicPinger m_oPinger = null;
		/// <summary>
		/// Client name sent with every new connection; defaults to the hash code until
		/// Init(strName) replaces it.
		/// </summary>
		private string m_strName = null;
		/// <summary>
		/// Counts InitConnection calls and wraps to 0 after 16777215; it is appended to the
		/// pinger's name to tell successive connections apart.
		/// </summary>
		private int m_nRestarts = 0;
		/// <summary>
		/// Non-null while this instance holds one count in ms_nChannelUsage, so ReleaseChannel
		/// decrements at most once per InitChannel.
		/// </summary>
		private IChannel m_oChannelInstance = null;
		private int m_nTransactionID = 0;
		private LicServerInfo m_oCurrentServer = null;
		/// <summary>
		/// Set by CheckServerAvailability when an earlier server in the list answers; the next
		/// Execute then reconnects, and GetNextServer returns the first server and clears the flag.
		/// </summary>
		private bool m_bRetryFirstServer = false;
		/// <summary>
		/// When set, GetNextServer always returns this server, CheckServerAvailability does
		/// nothing, and RetriesExpired can lower the cap when Retry is false.
		/// </summary>
		private LicServerInfo m_oExplicitServer = null;
		/// <summary>
		/// Monitor locks are re-entrant on one thread, which matters because InitConnection,
		/// RequestAllFeatures, RequestFeatureLicense and Execute take this lock while it is already
		/// held.
		/// </summary>
		private object m_oThreadLock = new object();
		/// <summary>
		/// Keys are the license IDs this client currently holds; the value is always 1 and is never
		/// read.
		/// </summary>
		private Hashtable m_oUsedFeatureHash = new Hashtable(53);

		/// <summary>
		/// While true, Execute throws on the first error instead of retrying, so Dispose does not
		/// loop against a dead server.
		/// </summary>
		private bool m_bDisposing = false;
		#pragma warning disable 0414
		/// <summary>
		/// Read only by RetriesExpired.
		/// </summary>
		private bool m_bRetry = true;
		#pragma warning restore 0414
		private int m_nMaxRetries = mc_nDefaultMaxRetries;

		private LicServerInfoList m_oLicServerInfoList = new LicServerInfoList();

		/// <summary>
		/// The static fields below are shared by every instance in the process and are only touched
		/// under this lock.
		/// </summary>
		private static object ms_oChannelLock = new Object();
		/// <summary>
		/// Number of instances currently holding the shared channel.
		/// </summary>
		private static int ms_nChannelUsage = 0;
		/// <summary>
		/// True when an "http" channel was already registered by other code, in which case this
		/// class never unregisters it.
		/// </summary>
		private static bool ms_bSharedChannel = false;
		private static IChannel ms_oChannel = null;

		/// <summary>
		/// Sent with each volume call and replaced by whatever string the server returns; starts
		/// empty until Init loads the saved file.
		/// </summary>
		private string m_strCachedVolumeData = "";

		#endregion Private Variables

		#region Public Types

        /// <summary>
        /// Payload of RetryEvent, carrying the failed attempt's exception and the response chosen
        /// for it.
        /// </summary>
        public class RetryEventArgs : EventArgs
        {
            private Exception m_oException;
            private LicClientErrResponseEnum m_eResponse;

            public RetryEventArgs( Exception oException, LicClientErrResponseEnum eResponse )
            {
                m_oException = oException;
                m_eResponse = eResponse;
            }

            public Exception RetryException
            {
                get
                { 
                    return m_oException; 
                }
            }

            public LicClientErrResponseEnum ExpectedResponse
            {
                get 
                {
                    return m_eResponse;
                }
            }
        }

		#endregion Public Types

		#region Public Events

        /// <summary>
        /// Raised by Execute on the calling thread after each failed attempt that is not thrown,
        /// while ThreadLock is still held; handlers receive a RetryEventArgs typed as EventArgs.
        /// </summary>
        public event EventHandler RetryEvent;

		#endregion Public Events

		#region Public Properties

		public string ServerName
		{
			// Reads m_oCurrentServer directly, so it needs a server to have been chosen by a
			// connection attempt or by HasLicenseInACConfig.
			get { return m_oCurrentServer.Name; }
		}

		public string ServerBootGuid
		{
			// Reports an all-zero GUID string while no connection exists, rather than connecting.
			get
			{
				if ( m_oLicConn == null )
				{
					return Guid.Empty.ToString();
				}
				return m_oLicConn.ServerBootGuid;
			}
		}

		public int InstanceID
		{
			// Kept in AscentInfo rather than on this instance; its value is passed to every new
			// remoting connection.
			get { return AscentInfo.InstanceID; }
			set { AscentInfo.InstanceID = value; }
		}

		#endregion Public Properties

		#region Constructors

		public LicClientConnection()
		{
			// The hash code gives each instance a default name until Init(strName) supplies one.
			m_strName = GetHashCode().ToString();

			cm_strLocalScriptsFolder = Path.Combine( AscentInfo.LocalPath, "scripts" );
		}

		#endregion Constructors

		#region ILicenseClientConnection Members

		/// <summary>
		/// Sets the name before Init() connects, so the first connection already carries it.
		/// </summary>
		public void Init( string strName )
		{
			m_strName = strName;
			Init();
		}

		public void InitWithName( string strName )
		{
			Init(strName);
		}

        public void SetExplicitServerName( string strServerName )
        {
            // The assignment happens before the null check, so an unknown name also clears any
            // server pinned by an earlier call.
            m_oExplicitServer = m_oLicServerInfoList.GetServerByName( strServerName );
            if ( null == m_oExplicitServer )
            {
                ACLicImpErrEnumTag nError = ACLicImpErrEnumTag.ACLEC_GENERIC_SERVER_NotFound;
                string strMessage = new ACLicClntRes().GetFormattedString( (int)nError, strServerName );

                throw new LicClientException( this, nError, strMessage, "" );
            }
        }

		/// <summary>
		/// The first Execute opens the connection, so this is normally where the first server is
		/// chosen and the features re-requested. Only calendar dates are compared, with no
		/// time-zone conversion: a server date of the 10th and a local date of the 13th differ by 3
		/// days, which exceeds the 2 grace days and throws, while a 2-day gap passes.
		/// </summary>
		public void Init()
		{
			// Cleared so that an instance whose Dispose ran earlier gets retries again.
			m_bDisposing = false;

			System.DateTime dtmCheckTime = (System.DateTime)Execute( LicOperationEnum.eLicOperationEnum_GetLicenseServerTime, null );
			System.DateTime dtmCurrentTime = System.DateTime.Now;

			DateTime dtmServerUtc = new System.DateTime( dtmCheckTime.Year, dtmCheckTime.Month, dtmCheckTime.Day );
			DateTime dtmCurrentUtc = new System.DateTime( dtmCurrentTime.Year, dtmCurrentTime.Month, dtmCurrentTime.Day );

			TimeSpan tsTimeSpan = dtmServerUtc - dtmCurrentUtc;

			int nDayDiff = System.Math.Abs( tsTimeSpan.Days );
			int nGraceDays = 2;

			if ( nDayDiff > nGraceDays )
				throw new LicClientException( this,
					ACLicImpErrEnumTag.ACLEC_GENERIC_TIME_NotSynchronized,
					dtmCheckTime.ToShortDateString() + " " + dtmCurrentTime.ToShortDateString() );

			// Loaded only after the date check passes; a missing or unreadable file yields an
			// empty string.
			m_strCachedVolumeData = LoadCachedVolumeData();
		}

		/// <summary>
		/// Picks the target server, replaces any existing connection and pinger, connects, and
		/// restores held features; every failure propagates to Execute's catch, which decides what
		/// to do next.
		/// </summary>
		private void InitConnection(bool bNextServer, LicServerInfo oSpecificServerInfo)
		{
			using (KdbLog oLog = new KdbLog())
			{
				lock (ThreadLock)
				{
					bool bNewLicenseServer = false;

					// A specific server wins over the normal rotation, but is not recorded as the
					// last server, because bNewLicenseServer stays false.
					if (oSpecificServerInfo != null && !oSpecificServerInfo.Matches(m_oCurrentServer))
					{
						m_oCurrentServer = oSpecificServerInfo;
					}
					else if (bNextServer || m_bRetryFirstServer || m_oCurrentServer == null)
					{
						// GetNextServer also consumes m_bRetryFirstServer, so a pending switch
						// back to the first server happens exactly once.
						m_oCurrentServer = GetNextServer();
						oLog.Log("Next server is " + m_oCurrentServer.Name);
						bNewLicenseServer = true;
					}

					try
					{
						// The counter wraps to keep the pinger name bounded.
						m_nRestarts++;
						if (m_nRestarts > 16777215)
							m_nRestarts = 0;

						// DisposeConnection releases this instance's channel count, and
						// InitChannel below takes it again, keeping ms_nChannelUsage balanced
						// across reconnects.
						DisposeConnection();
					}
					catch (Exception e)
					{
						LicClientException.ThrowLicClientException(this, e);
					}

					InitChannel();

					// Going through the virtual factory lets a derived class supply the connection
					// object.
					m_oLicConn = CreateRemotingConnection(m_oCurrentServer, m_strName, InstanceID);

					// The per-server delay doubles as the connect timeout: a
					// DelaySecondsOnCurrentServer of 30 gives 30000 ms.
					m_oLicConn.ConnectionTimeoutMilliSeconds = 1000 * m_oLicServerInfoList.DelaySecondsOnCurrentServer;
					m_oLicConn.UseDefaultWebProxy = m_oLicServerInfoList.UseDefaultWebProxy;
					m_oLicConn.Connect();

					oLog.Log("Connected to " + m_oCurrentServer.Name);

					if (bNewLicenseServer)
					{
						((CTextLog)LicLog.Logger).UpdateLog(String.Format("Last known License Server is: {0}", ReadLastServerName()));
						
						// Remembered only when the rotation chose the server, so the next instance
						// starts from the server that last worked.
						WriteLastServerName(m_oCurrentServer.Name);
					}

					// Each re-request is its own Execute call on this thread, with its own retry
					// loop; if one throws, the IDs after it are no longer in the table, because
					// RequestAllFeatures cleared it first.
					RequestAllFeatures();

					try
					{
						// The pinger is created only after the connection and the features are in
						// place.
						m_oPinger = new LicPinger(this, TimeSpan.FromMinutes(9), m_strName + " " + m_nRestarts.ToString());
					}
					catch (Exception e)
					{
						LicClientException.ThrowLicClientException(this, e);
					}

				    ((CTextLog)LicLog.Logger).UpdateLog(String.Format("License Server now is: {0}", m_oCurrentServer.Name));
					((CTextLog)LicLog.Logger).UpdateLog(String.Format("{0} has connected to license server: {1}", m_strName, m_oCurrentServer.Name));
				}
			}
		}

		/// <summary>
		/// Errors from the pinger's Dispose are ignored, but errors from the connection's Dispose
		/// propagate, and InitConnection converts them through ThrowLicClientException.
		/// </summary>
		protected void DisposeConnection()
		{
			if (m_oPinger != null)
			{
				try
				{
					m_oPinger.Dispose();
				}
				catch (Exception) { }
				m_oPinger = null;
			}

			if (m_oLicConn != null)
			{
				m_oLicConn.Dispose();
				m_oLicConn = null;
			}
        
			// Does nothing unless this instance holds a channel count, so calling
			// DisposeConnection twice is harmless.
			ReleaseChannel();
		}

		/// <summary>
		/// Makes Dispose run its body only once per instance.
		/// </summary>
		private bool disposed = false;
		#region IDisposable Members

		public void Dispose()
		{
			if (!disposed)
			{
				// Set first so that the release calls below fail fast instead of entering
				// Execute's retry loop; any error during teardown is swallowed.
				m_bDisposing = true;
				try
				{
					ReleaseAllFeatures();
					DisposeConnection();
				}
				catch { }
				disposed = true;
			}
		}

		#endregion

		/// <summary>
		/// Only the first holder in the process looks up or creates the channel; later holders just
		/// reuse ms_oChannel. An existing "http" channel is reused and marked shared, and otherwise
		/// a new HttpChannel with the CaptureClientFormatterSinkProvider client sink is registered.
		/// </summary>
		protected void InitChannel()
		{
			lock ( ms_oChannelLock )
			{
				// The post-increment compares the count as it was before this call, so only the
				// holder that moves it from 0 to 1 sets the channel up.
				if ( ms_nChannelUsage++ == 0 )
				{
					ms_oChannel = (HttpChannel)ChannelServices.GetChannel( "http" ); 

					ms_bSharedChannel = (ms_oChannel != null);

					if ( ms_oChannel == null )
					{
						ms_oChannel = new 
							HttpChannel(  null, new CaptureClientFormatterSinkProvider(), null );

						// Registered without requiring channel security.
						ChannelServices.RegisterChannel( ms_oChannel, false );
					}
				}

				m_oChannelInstance = ms_oChannel;
			}
		}

		/// <summary>
		/// With two instances the count goes from 2 to 1 and the channel stays; going from 1 to 0
		/// unregisters it, unless it was found already registered. The count is reset to 0 so that
		/// it never goes negative.
		/// </summary>
		protected void ReleaseChannel()
		{
			lock ( ms_oChannelLock )
			{
				if ( m_oChannelInstance != null )
				{
					if ( --ms_nChannelUsage <= 0 && ms_bSharedChannel == false )
					{
						ChannelServices.UnregisterChannel( ms_oChannel );

						ms_oChannel = null;
						ms_nChannelUsage = 0;
					}
					
					m_oChannelInstance = null;
				}
			}
		}

		public int MaxRetries
		{
			get{ return m_nMaxRetries; }
			// Negative values are clamped to 0, which makes RetriesExpired give up after the first
			// failure, because 1 > 0.
			set{ m_nMaxRetries = value < 0 ? 0 : value; }
		}

		public bool Retry
		{
			// Setting this to false only matters when a server is pinned or the list holds one
			// server; then the cap drops to 2 tries.
			get{ return m_bRetry; }
			set{ m_bRetry = value; }
		}

		public DateTime GetServerDate()
		{
			return (DateTime)Execute( LicOperationEnum.eLicOperationEnum_GetLicenseServerTime, null );
		}

		public void Ping()
		{
			Execute( LicOperationEnum.eLicOperationEnum_Ping, null );
		}

		public int GetVersion()
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetVersion, null );
		}

		public int GetActivationChecksum()
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetActivationChecksum, null );
		}

		public int GetAscentSerialNumber()
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetAscentSerialNumber, null );
		}

		public string GetDisplayAscentSerialNumber()
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetDisplayAscentSerialNumber, null );
		}

		public string GetRealDisplayAscentSerialNumber()
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetRealDisplayAscentSerialNumber, null );
		}

		public bool IsEvaluationMode()
		{
			return (bool)Execute( LicOperationEnum.eLicOperationEnum_IsEvaluationMode, null );
		}

		/// <summary>
		/// Records the ID only after the server request succeeds, so a failed request leaves it out
		/// of the table. If the ID was already held, it is released and removed first, so the Add
		/// below cannot hit a duplicate key.
		/// </summary>
		public void RequestFeatureLicense( int nLicenseID, ref int nChallenge )
		{
			lock ( ThreadLock )
			{
				if ( m_oUsedFeatureHash.Contains( nLicenseID ) )
				{
					//If the feature has already been requeseted return this client's current state of the feature.
					//This opperation will prevent resetting a locked license back to Unused.
					InternalReleaseFeatureLicense( nLicenseID );
					m_oUsedFeatureHash.Remove( nLicenseID );
				}
			
				InternalRequestFeatureLicense( nLicenseID, ref nChallenge );
				m_oUsedFeatureHash.Add( nLicenseID, 1 );
			}
		}

		public void CheckFeatureLicense( int nLicenseID, ref int nChallenge )
		{
			// Only asks the server; the local feature table is not touched. The challenge goes in
			// as an argument and comes back in oRefs[0].
			object[] oArgArray = { nLicenseID, nChallenge };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_CheckFeatureLicense, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];
		}

		public void ReleaseFeatureLicense( int nLicenseID )
		{
			lock ( ThreadLock )
			{
				// Any negative ID releases every held feature.
				if ( nLicenseID >= 0 )
				{
					// Don't release if it wasn't requested first!
					if ( m_oUsedFeatureHash.Contains( nLicenseID ) )
					{
						// Remove it first in case an exception is thrown.
						m_oUsedFeatureHash.Remove( nLicenseID );
						InternalReleaseFeatureLicense( nLicenseID );
					}
				}
				else
				{
					ReleaseAllFeatures();
				}
			}
		}

		/// <summary>
		/// Sends the cached volume string and a fresh transaction ID. The server returns the
		/// updated string in oRefs[0] and the challenge in oRefs[1], and the file is rewritten only
		/// when the string changed.
		/// </summary>
		public int UseVolumeLicense( int nLicenseID, int nUnits, ref int nChallenge )
		{
			string strCachedVolumeData = m_strCachedVolumeData;

			object[] oArgArray = { nLicenseID, nUnits, strCachedVolumeData, nChallenge, GetTransactionID() };
			object[] oRefs = null;

			int nResult = (int)Execute( LicOperationEnum.eLicOperationEnum_UseVolumeLicense, oArgArray, ref oRefs );

			strCachedVolumeData = (string)oRefs[0];
			nChallenge = (int)oRefs[1];

			if ( strCachedVolumeData.Equals( m_strCachedVolumeData ) )
			{
				// Do nothing, no update.
			}
			else
			{
				m_strCachedVolumeData = strCachedVolumeData;
				SaveCachedVolumeData( m_strCachedVolumeData );
			}

			return nResult;
		}

		/// <summary>
		/// The reference results come back in the order: rollover ID, rollover units, cached
		/// string, then challenge.
		/// </summary>
		public int UseVolumeLicenseWithRollover( int nLicenseID, int nUnits, ref int nRolloverID,
			ref int nRolloverUnits, ref int nChallenge )
		{
			string strCachedVolumeData = m_strCachedVolumeData;

			object[] oArgArray = { nLicenseID, nUnits, nRolloverID, nRolloverUnits,
				strCachedVolumeData, nChallenge, GetTransactionID() };
			object[] oRefs = null;

			int nResult = (int)Execute( LicOperationEnum.eLicOperationEnum_UseVolumeLicenseWithRollover, oArgArray, ref oRefs );

			nRolloverID = (int)oRefs[0];
			nRolloverUnits = (int)oRefs[1];
			strCachedVolumeData = (string)oRefs[2];
			nChallenge = (int)oRefs[3];

			if ( strCachedVolumeData.Equals( m_strCachedVolumeData ) )
			{
				// Do nothing, no update.
			}
			else
			{
				m_strCachedVolumeData = strCachedVolumeData;
				SaveCachedVolumeData( m_strCachedVolumeData );
			}

			return nResult;
		}

		public void Activate( string strCode )
		{
			Execute( LicOperationEnum.eLicOperationEnum_Activate, new object[]{ strCode } );

			// The enterprise flag is stored per server name in the server list, so
			// HasLicenseInACConfig can later answer without connecting.
			bool bEnterprise = HasLicense( 15 ); // enterprise license
			m_oLicServerInfoList.SetEnterpriseAttribute( m_oCurrentServer.Name, bEnterprise );
		}

		public int GetLicenseCount()
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetLicenseCount, null );
		}

		public LicClientInfo GetLicenseInfoFromID( int nLicenseID )
		{
			// The server sends the license info as serialized bytes. The cast to ILicenseInfoExt
			// happens outside Execute, so a wrong type raises InvalidCastException here, without
			// the ErrorSerializing mapping.
			byte[] oBytes = (byte[])Execute( LicOperationEnum.eLicOperationEnum_GetLicenseInfoFromID, new object[] { nLicenseID } );
			ILicenseInfoExt oLicInf = (ILicenseInfoExt)LicClientRemotingConn.DeserializeObject( oBytes );
			return new LicClientInfo( oLicInf );
		}

		public LicClientInfo GetLicenseInfoFromIndex( int nIndex )
		{
			byte[] oBytes = (byte[])Execute( LicOperationEnum.eLicOperationEnum_GetLicenseInfoFromIndex, new object[] { nIndex } );
			ILicenseInfoExt oLicInf = (ILicenseInfoExt)LicClientRemotingConn.DeserializeObject( oBytes );
			return new LicClientInfo( oLicInf );
		}

		public void SetLicenseName( int nLicenseID, string strName )
		{
			Execute( LicOperationEnum.eLicOperationEnum_SetLicenseName, new object[] { nLicenseID, strName } );
		}

		public void CheckForBackgroundException()
		{
			Execute( LicOperationEnum.eLicOperationEnum_CheckForBackgroundException, null );
		}

		public string GetExpireSoonWarning()
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetExpireSoonWarning, null );
		}

		public void ClientDispose()
		{
			// Same teardown as Dispose, reachable under a separate name.
			Dispose();
		}

		public void RemoteCheckOutFeature( string strClientSiteGuid, string strCentralSiteGuid, int nLicenseID, int nUnits, ref int nChallenge )
		{
			object[] oArgArray = { strClientSiteGuid, strCentralSiteGuid, nLicenseID, nUnits, nChallenge };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_RemoteCheckOutFeature, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];
		}

		public void RemoteCheckInFeatures( string strClientSiteGuid, string strCentralSiteGuid )
		{
			Execute( LicOperationEnum.eLicOperationEnum_RemoteCheckInFeatures, new object[] { strClientSiteGuid, strCentralSiteGuid } );
		}

		public string GetRemoteActivationCode( string strClientSiteGuid, string strCentralSiteGuid, ref int nChallenge )
		{
			object[] oArgArray = { strClientSiteGuid, strCentralSiteGuid, nChallenge };
			object[] oRefs = null;

			string strResponse = (string)Execute( LicOperationEnum.eLicOperationEnum_GetRemoteActivationCode, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];

			return strResponse;
		}

		public void SetRemoteActivationCode( string strCode, int nClientChallenge, int nClientResponse )
		{
			object[] oArgArray = { strCode, nClientChallenge, nClientResponse };

			// The code goes to the first server in the list; the HasLicense call that follows then
			// also runs there, because the primary call left m_oCurrentServer on that server.
			ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_SetRemoteActivationCode, oArgArray );
			bool bEnterprise = HasLicense( 15 ); // enterprise license
			m_oLicServerInfoList.SetEnterpriseAttribute( m_oCurrentServer.Name, bEnterprise );

			// The backup copy is sent only for a non-empty code, and only when license 531 is
			// absent.
			if( false == string.IsNullOrEmpty( strCode ) )
			{
				bool bPBA = HasLicense( 531 );
				if ( ! bPBA )
				{
					ExecuteOnRemotebackup( LicOperationEnum.eLicOperationEnum_SetRemoteActivationCodeOnBackup, oArgArray );
				}
			}
		}

		public void SetRemoteClientInfo( string strClientSiteGuid, string strClientSiteName, string strCentralSiteGuid )
		{
			Execute( LicOperationEnum.eLicOperationEnum_SetRemoteClientInfo, new object[] { strClientSiteGuid, strClientSiteName, strCentralSiteGuid } );
		}

		public int GetRemoteClientCount()
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetRemoteClientCount, null );
		}

		public void GetRemoteClientInfo( int nClientIndex, ref string strClientSiteGuid, ref string strClientSiteName, ref string strCentralSiteGuid )
		{
			object[] oArgArray = { nClientIndex, strClientSiteGuid, strClientSiteName, strCentralSiteGuid };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_GetRemoteClientInfo, oArgArray, ref oRefs );

			strClientSiteGuid = (string)oRefs[0];
			strClientSiteName = (string)oRefs[1];
			strCentralSiteGuid = (string)oRefs[2];
		}

		public int GetRemoteClientVersion( string strClientSiteGuid, string strCentralSiteGuid )
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetRemoteClientVersion, new object[] { strClientSiteGuid, strCentralSiteGuid } );
		}

		public int GetRemoteClientFeatureCount( string strClientSiteGuid, string strCentralSiteGuid )
		{
			return (int)Execute( LicOperationEnum.eLicOperationEnum_GetRemoteClientFeatureCount, new object[] { strClientSiteGuid, strCentralSiteGuid } );
		}

		public void GetRemoteClientFeature( string strClientSiteGuid, string strCentralSiteGuid, int nFeatureIndex, ref int nLicenseID, ref int nUnits )
		{
			object[] oArgArray = { strClientSiteGuid, strCentralSiteGuid, nFeatureIndex, nLicenseID, nUnits };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_GetRemoteClientFeature, oArgArray, ref oRefs );

			nLicenseID = (int)oRefs[0];
			nUnits = (int)oRefs[1];
		}

		public string GetCurrentVolumeActivation( ref int nChallenge )
		{
			object[] oArgArray = { nChallenge };
			object[] oRefs = null;

			// Always runs against the first server in the list, whichever server the client was
			// using.
			string strResult = (string)ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_GetCurrentVolumeActivation, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];

			return strResult;
		}

		public void SetVolumeActivation( string strCode, int nClientChallenge, int nClientResponse )
		{
			ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_SetVolumeActivation, new object[]{ strCode, nClientChallenge, nClientResponse} );

			// The backup receives only the challenge and response, not the code.
			ExecuteOnRemotebackup( LicOperationEnum.eLicOperationEnum_SetVolumeActivationOnBackup, new object[]{ nClientChallenge, nClientResponse} );
		}

		private object ExecuteOnRemotePrimary( LicOperationEnum eOperation, object[] objArgs )
		{
			object[] oRefArgArray = null;
			return ExecuteOnRemotePrimary( eOperation, objArgs, ref oRefArgArray );
		}

		/// <summary>
		/// Passing FirstServer as the specific server makes Execute switch m_oCurrentServer to it
		/// and stay there. In that mode a NextServer response does not move to another server, and
		/// NetworkIssues throws at once.
		/// </summary>
		private object ExecuteOnRemotePrimary( LicOperationEnum eOperation, object[] objArgs, ref object[] oRefArgArray )
		{
			return Execute( m_oLicServerInfoList.FirstServer(), eOperation, objArgs, ref oRefArgArray );
		}

		/// <summary>
		/// Does nothing when no remote backup is configured. Otherwise EnterpriseCheck on the
		/// primary must pass first, and the call uses a short-lived separate connection with no
		/// retry loop. A failure is rewrapped with the server name in a plain Exception, so
		/// ThrowExpectedException falls through to its last branch even when the original was a
		/// LicClientException.
		/// </summary>
		private void ExecuteOnRemotebackup(LicOperationEnum eOperation, object[] objArgs)
		{
			LicServerInfo oRemoteBackUp = m_oLicServerInfoList.GetRemoteBackupServer();
			if (oRemoteBackUp != null)
			{
				EnterpriseCheck();
				using (LicClientRemotingConn oAPIConn = new LicClientRemotingConn(oRemoteBackUp, m_strName, InstanceID))
				{
					try
					{
						oAPIConn.ConnectionTimeoutMilliSeconds = m_oLicServerInfoList.DelaySecondsOnCurrentServer * 1000;
						oAPIConn.Connect();

						oAPIConn.Execute(eOperation, objArgs);
					}
					catch (Exception e)
					{
						string strMessage = string.Format("{0} ({1})", e.Message, oAPIConn.ServerName);
						ThrowExpectedException(new Exception(strMessage, e));
					}
				}
			}
		}

		public string GetLastVolumeActivation()
		{
			return (string)ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_GetLastVolumeActivation, null );
		}

		public string UseVolumeActivations( string strOldCode, string strNewCode, ref int nChallenge )
		{
			// Each call takes a new transaction ID from the wrapping counter.
			object[] oArgArray = { strOldCode, strNewCode, nChallenge, GetTransactionID() };
			object[] oRefs = null;

			string strResult = (string)Execute(LicOperationEnum.eLicOperationEnum_UseVolumeActivations, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];

			return strResult;
		}

		public string GetCurrentRemoteSiteGuid( ref int nChallenge )
		{
			object[] oArgArray = { nChallenge };
			object[] oRefs = null;

			string strResult = (string)ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_GetCurrentRemoteSiteGuid, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];

			return strResult;
		}

		public string GetCurrentCentralSiteGuid( ref int nChallenge )
		{
			object[] oArgArray = { nChallenge };
			object[] oRefs = null;

			string strResult = (string)Execute( LicOperationEnum.eLicOperationEnum_GetCurrentCentralSiteGuid, oArgArray, ref oRefs );

			nChallenge = (int)oRefs[0];

			return strResult;
		}

		public void SetVolumeLimits( string strCentralSiteGuid, string strRemoteSiteGuid, string strLimits )
		{ 
			object[] oArgArray = { strCentralSiteGuid, strRemoteSiteGuid, strLimits };

			Execute( LicOperationEnum.eLicOperationEnum_SetVolumeLimits, oArgArray );
		}

		/// <summary>
		/// Used both for the main connection and for the probes in CheckServerAvailability.
		/// </summary>
		internal virtual LicClientRemotingConn CreateRemotingConnection(LicServerInfo serverInfo, string name, int instanceID)
		{
			return new LicClientRemotingConn(serverInfo, name, instanceID);
		}

		/// <summary>
		/// Exposed internally so that collaborators in the assembly can serialize with the same
		/// lock as Execute.
		/// </summary>
		internal object ThreadLock
		{
			get { return m_oThreadLock; }
		}


		internal object Execute( LicOperationEnum nOperation, object[] oArgArray )
		{
			// A null server means any server from the rotation.
			return Execute( null, nOperation, oArgArray );
		}

		private object Execute( LicServerInfo oSpecificServerInfo, LicOperationEnum nOperation, object[] oArgArray )
		{
			object[] oRefArgArray = null;
			return Execute( oSpecificServerInfo, nOperation, oArgArray, ref oRefArgArray );
		}

		internal object Execute( LicOperationEnum nOperation, object[] oArgArray, ref object[] oRefArgArray )
		{
			return Execute( null, nOperation, oArgArray, ref oRefArgArray );
		}

		/// <summary>
		/// Serializes all remote calls of this instance and loops until the call returns or an
		/// exception escapes. Each pass either reuses the connection, rebuilds it to the same
		/// server, or advances to the next server, depending on the flags set by the previous
		/// failure. Two clocks drive the decision: dtmStart for the whole call, and
		/// dtmStartCurrentServer for time spent on one server.
		/// </summary>
		private object Execute( LicServerInfo oSpecificServerInfo, LicOperationEnum nOperation, object[] oArgArray, ref object[] oRefArgArray )
		{
			using (KdbLog oLog = new KdbLog())
			{
				oLog.LogVariable("nOperation", nOperation);
				lock (ThreadLock)
				{
					bool bNextServer = false;
					bool bNewConnection = false;

					// We may need a new connection. See if an exception has
					// closed our connection.
					if (m_bRetryFirstServer || m_oCurrentServer == null)
					{
						bNewConnection = true;
					}
					else if (m_oLicConn == null || m_oLicConn.IsInvalid())
					{
						bNewConnection = true;
					}
					else if (oSpecificServerInfo != null && !oSpecificServerInfo.Matches(m_oCurrentServer))
					{
						// A request pinned to a different server than the current one forces
						// InitConnection to switch to it.
						bNewConnection = true;
					}

					// The first server that failed during this call; getting back to it means the
					// whole list has been tried.
					LicServerInfo oFirstServerReturnedAttempted = null;

					DateTime dtmStart = DateTime.Now;
					DateTime dtmStartCurrentServer = dtmStart;

					int nTries = 0;
					int nCurrentServerTries = 0;

					// Retry if:
					// -Retry is true and less than MaxRetries and less than TotalTimeoutSeconds
					// -Retry is false and the list has only one one server name but not those two conditions

					while (true)
					{
						try
						{
							if (bNextServer)
							{
								// The per-server time and try budget starts over on each new
								// server.
								dtmStartCurrentServer = DateTime.Now;  // reset because we are on a new server
								nCurrentServerTries = 0; // reset because we are on a new server

								InitConnection(bNextServer, oSpecificServerInfo);
							}
							else if (bNewConnection)
							{
								InitConnection(bNextServer, oSpecificServerInfo);
							}

							// The only normal exit from the loop.
							return m_oLicConn.Execute(nOperation, oArgArray, ref oRefArgArray);
						}
						catch (Exception e)
						{
							((CTextLog)LicLog.Logger).UpdateLog(String.Format("Unable to connect to license sever {0}.", ReadLastServerName()));
							
							if (m_bDisposing) // No retry for dispose calls.
							{
								// While disposing, the first error is converted and thrown with no
								// retry.
								ThrowExpectedException(e);
							}

							if (oFirstServerReturnedAttempted == null)
							{
								oFirstServerReturnedAttempted = m_oCurrentServer;
							}

							bNextServer = false;
							bNewConnection = false;

							++nTries;
							++nCurrentServerTries;

							bool bSleep = true;

							// For example, after 31 s of network errors on a server whose delay is
							// 30 s, the response becomes NextServer.
							LicClientErrResponseEnum eResponse = DetermineClientErrResponse(e, dtmStart, nTries, dtmStartCurrentServer, nCurrentServerTries);

							oLog.Log(DateTime.Now.ToLongTimeString() + " Error executing " + nOperation + " on server " + m_oCurrentServer.Name + ". Response = " + eResponse.ToString() + ". " + e.Message);

							// Unknown, or any value not listed, sets no flags, so the next pass
							// simply re-executes on the existing connection after the sleep.
							switch (eResponse)
							{
								case LicClientErrResponseEnum.ErrResp_Retry:
									{
										// Rebuilds the connection; with bNextServer false,
										// InitConnection keeps the same server unless
										// m_bRetryFirstServer is set.
										bNewConnection = true;
										break;
									}

								case LicClientErrResponseEnum.ErrResp_NextServer:
									{
										// When a server is pinned, this response is ignored and
										// the next pass stays on the same connection.
										if (oSpecificServerInfo == null)
										{
											bNextServer = true;
											// Moving to a server not yet tried in this call
											// happens at once; the sleep applies only when the
											// rotation wraps back to the first server that failed.
											bSleep = GetNextServer().Matches(oFirstServerReturnedAttempted);
										}
										break;
									}
								case LicClientErrResponseEnum.ErrResp_NetworkIssues:
									{
										bNextServer = true;
										// NetworkIssues can only come from a LicSrvException's
										// ClientResponse. With servers A, B and C and failures
										// starting on B, the client goes to C, then A, and throws
										// when the next server would be B again.
										if (oSpecificServerInfo != null || GetNextServer().Matches(oFirstServerReturnedAttempted))
										{
											oLog.Log("Tried all servers, just throw.");
											throw new LicClientException(e as LicSrvException);
										}
										break;
									}
								case LicClientErrResponseEnum.ErrResp_Throw:
									{
										ThrowExpectedException(e);
										break;
									}
							}

							if (RetryEvent != null)
							{
								// Handlers run on this thread while ThreadLock is held.
								RetryEvent(this, new RetryEventArgs(e, eResponse));
							}

							//Give the license server a little time to clean up or wake up.
							if (bSleep)
							{
								// The one-second pause happens inside the lock, so other threads
								// using this instance wait as well.
								System.Threading.Thread.Sleep(1000);
							}
						}
					}
				}
			}
		}

		protected void InternalRequestFeatureLicense( int nLicenseID, ref int nChallenge )
		{
			object[] oArgArray = { nLicenseID, nChallenge };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_RequestFeatureLicense, oArgArray, ref oRefs );

			// The updated challenge comes back in oRefs[0].
			nChallenge = (int)oRefs[0];
		}

		protected void InternalReleaseFeatureLicense( int nLicenseID )
		{
			object[] oArgArray = { nLicenseID };

			Execute( LicOperationEnum.eLicOperationEnum_ReleaseFeatureLicense, oArgArray );
		}

		/// <summary>
		/// Iterates a clone because removing from a Hashtable while enumerating it would invalidate
		/// the enumerator. Each ID is removed before its release, so a throw leaves it out of the
		/// table rather than counted twice.
		/// </summary>
		protected void ReleaseAllFeatures()
		{
			lock ( ThreadLock )
			{
				Hashtable oHash = (Hashtable)m_oUsedFeatureHash.Clone();
		
				// We are making them available, not deleting them.
				foreach ( int nLicenseID in oHash.Keys  )
				{
					// Exception could leave them out of synch.
					m_oUsedFeatureHash.Remove( nLicenseID );
					InternalReleaseFeatureLicense( nLicenseID );
				}
			}
		}

		/// <summary>
		/// Copies and then clears the table, so each RequestFeatureLicense adds its ID afresh
		/// instead of taking the release-then-request branch. Every ID starts from a challenge of
		/// 0, and the returned challenges are discarded.
		/// </summary>
		protected void RequestAllFeatures()
		{
			int nChallenge = 0;

			Hashtable oHash = (Hashtable)m_oUsedFeatureHash.Clone();
			m_oUsedFeatureHash.Clear();

			foreach ( int nLicenseID in oHash.Keys  )
			{
				RequestFeatureLicense( nLicenseID, ref nChallenge );
			}
		}

        /// <summary>
        /// Checks in a fixed order. Exhausting the overall budget always means Throw. Otherwise the
        /// exception type gives a first answer: a LicSrvException supplies its own response, other
        /// LicClientExceptions throw, and remoting or web errors retry. Unknown or Retry becomes
        /// NextServer once the per-server delay has passed. An Unknown that is still unresolved
        /// after more than 10 tries on one server becomes Retry. Other exception types, such as
        /// InvalidCastException, stay Unknown.
        /// </summary>
        private LicClientErrResponseEnum DetermineClientErrResponse(Exception oException, DateTime dtmStart, int nRetries, DateTime dtmCurrentServer, int nCurrentServerRetries)
		{
			using(KdbLog oLog=new KdbLog())
			{
				LicClientErrResponseEnum eResponse = LicClientErrResponseEnum.ErrResp_Unknown;

				if (RetriesExpired(dtmStart, nRetries))
				{
					oLog.Log("Retries expired " + nRetries + " tries, started " + dtmStart.ToString() + " ending " + DateTime.Now.ToString());
					eResponse = LicClientErrResponseEnum.ErrResp_Throw;
					oLog.Return = eResponse;
					return eResponse;
				}

				if (oException is LicSrvException)
				{
					LicSrvException oLicException = (LicSrvException)oException;
					eResponse = oLicException.ClientResponse;
				}
				else if (oException is LicClientException)
				{
					LicClientException oClientException = (LicClientException)oException;
					if (9004 == oClientException.Error) // Empty server list
					{
						// An empty-list error is worth retrying, because it goes on to the
						// per-server and overall limits like a network error.
						eResponse = LicClientErrResponseEnum.ErrResp_Retry;
					}
					else
					{
						eResponse = LicClientErrResponseEnum.ErrResp_Throw;
					}
				}
				else if (oException is System.Runtime.Remoting.RemotingException ||
					oException is System.Net.WebException)
				{
					oLog.Log("Network error on the current server " + m_oCurrentServer.Name);
					eResponse = LicClientErrResponseEnum.ErrResp_Retry;
				}

				if (LicClientErrResponseEnum.ErrResp_Unknown == eResponse || LicClientErrResponseEnum.ErrResp_Retry == eResponse)
				{
					if (ServerRetriesExpired(dtmCurrentServer))
					{
						oLog.Log("Tried enough on the current server " + m_oCurrentServer.Name + ". Started " + dtmCurrentServer.ToString() + " ending " + DateTime.Now.ToString());
						eResponse = LicClientErrResponseEnum.ErrResp_NextServer;
					}
				}

				// We are stuck on this server. Retry with a new connection.
				if (LicClientErrResponseEnum.ErrResp_Unknown == eResponse && nCurrentServerRetries > mc_nGetNewConnectionAfterRetries)
				{
					oLog.Log("Tried " + nCurrentServerRetries + " times on the current server " + m_oCurrentServer.Name);
					eResponse = LicClientErrResponseEnum.ErrResp_Retry;
				}

				oLog.Return = eResponse;
				return eResponse;
			}
		}


		/// <summary>
		/// With the default cap of 300, the 301st failure expires. With Retry false and a single or
		/// pinned server, the cap becomes 2, so the third failure expires. Independently of the
		/// count, TotalTimeoutSeconds since the start of the call ends the retries.
		/// </summary>
		private bool RetriesExpired(DateTime dtmStart, int nTries)
		{
			int nMaxTries = m_nMaxRetries;
			if (m_bRetry == false)
			{
				if (m_oExplicitServer != null || m_oLicServerInfoList.Count() == 1)
				{
					nMaxTries = 2;
				}
			}

			if (nTries > nMaxTries)
				return true;

			int nMaxSeconds = m_oLicServerInfoList.TotalTimeoutSeconds;
			if ((DateTime.Now - dtmStart).TotalSeconds > nMaxSeconds)
				return true;

			return false;
		}

		/// <summary>
		/// Compares the time spent on the current server with DelaySecondsOnCurrentServer, the same
		/// value used as the connect timeout.
		/// </summary>
		private bool ServerRetriesExpired(DateTime dtmStart)
		{
			if ((DateTime.Now - dtmStart).TotalSeconds > m_oLicServerInfoList.DelaySecondsOnCurrentServer)
				return true;

			return false;
		}

		/// <summary>
		/// Converts the exception into the LicClientException family. InvalidCastException maps to
		/// ErrorSerializing, a LicSrvException is wrapped, and anything else goes to
		/// ThrowLicClientException.
		/// </summary>
		private void ThrowExpectedException(Exception oException)
		{
			if ( oException is LicClientException )
			{
				// Rethrowing the caught object with throw oException resets its stack trace to
				// this point.
				throw oException;
			}
			else if ( oException is System.InvalidCastException )
			{
				throw new LicClientException( this, ACLicImpErrEnumTag.ACLEC_GENERIC_LICENSING_ErrorSerializing,
					oException.Message );
			}
			else if ( oException is LicSrvException )
			{
				throw new LicClientException( oException as LicSrvException );
			}

			LicClientException.ThrowLicClientException( this, oException );
		}

		/// <summary>
		/// Values run from 1 to 134217727 and then start again from 0.
		/// </summary>
		protected int GetTransactionID()
		{
			m_nTransactionID++;

			if ( m_nTransactionID > 134217727 )
				m_nTransactionID = 0;
		
			return m_nTransactionID;
		}

		/// <summary>
		/// Picks the server in a fixed order. A pinned server wins; otherwise a pending
		/// first-server retry; otherwise the saved last server when none is current, or the server
		/// after the current one; with the first server as the fallback for any null result.
		/// </summary>
		private LicServerInfo GetNextServer()
		{
			if ( m_oExplicitServer != null )
				{ return m_oExplicitServer; }

			LicServerInfo oNextServerInfo;

			if ( m_bRetryFirstServer )
			{
				oNextServerInfo = m_oLicServerInfoList.FirstServer();
				m_bRetryFirstServer = false;
			}
			else
			{
				if ( m_oCurrentServer == null )
					{
						// get last known good server
						string strServerName = ReadLastServerName();

						if (strServerName != null)
						{
							oNextServerInfo = m_oLicServerInfoList.GetServerByName( strServerName );		
						}
						else
						{
							oNextServerInfo = null;
						}
					}
				else
					oNextServerInfo = m_oLicServerInfoList.GetServerAfter( m_oCurrentServer );

				// Covers a saved name that is no longer in the list, a missing setting, and a null
				// from GetServerAfter.
				if ( oNextServerInfo == null )
					oNextServerInfo = m_oLicServerInfoList.FirstServer();
			}

			return oNextServerInfo;
		}

		private string ReadLastServerName()
		{
			string strName = null;

			try
			{
                const bool bPersonalized = true;
                strName = AscentInfo.GetRegistrySetting( cm_strRegLastServerKeyName, bPersonalized );
			}
			catch {}

			return strName;
		}

		private void WriteLastServerName( string strServerName )
		{
			string strKeySubPath = null;
            const bool bPersonalized = true;
            // Errors are not caught here, so a failed write surfaces inside InitConnection and
            // goes through Execute's retry handling.
            AscentInfo.SetSubKeyValue(strKeySubPath, cm_strRegLastServerKeyName, strServerName, bPersonalized);
		}

		/// <summary>
		/// Returns an empty string when the file is missing or cannot be read.
		/// </summary>
		private string LoadCachedVolumeData()
		{
			string strData = string.Empty;

			try
			{
				string strFilename = Path.Combine( cm_strLocalScriptsFolder, cm_strSavedVolumeFile );

				if ( File.Exists( strFilename ) )
				{
					using ( StreamReader sr = File.OpenText( strFilename ) )
					{
						strData = sr.ReadToEnd();
					}
				}
			}
			catch { }

			return strData;
		}

		private void SaveCachedVolumeData( string strCachedVolumeData )
		{
			// Creates the folder if needed and overwrites the file. Errors are ignored, so the
			// in-memory copy can be newer than the file on disk.
			try
			{
				if ( Directory.Exists( cm_strLocalScriptsFolder ) == false )
				{
					Directory.CreateDirectory( cm_strLocalScriptsFolder );
				}

				using ( StreamWriter sw = File.CreateText( Path.Combine( cm_strLocalScriptsFolder, cm_strSavedVolumeFile ) ) )
				{
					sw.Write( strCachedVolumeData );
				}
			}
			catch { }
		}

		#endregion ILicenseClientConnection Members

		/// <summary>
		/// When connected to a server other than the first, probes each earlier server in list
		/// order with a temporary connection. The first one that answers sets m_bRetryFirstServer,
		/// which makes the next Execute reconnect to the first server in the list, not necessarily
		/// to the one that answered. It needs m_oCurrentServer to be set unless one of the
		/// early-return conditions holds.
		/// </summary>
		public void CheckServerAvailability()
		{
			// If this is the first time connecting, or we are connected with the first license server we don't need to retry the first server
			if ( m_bRetryFirstServer || m_oExplicitServer != null || m_oCurrentServer.Matches( m_oLicServerInfoList.FirstServer() ) )
				{ return; }

			foreach ( LicServerInfo oLicServerInfo in m_oLicServerInfoList )
			{
				// Stops at the current server, so only servers ahead of it in the list are probed.
				if (m_oCurrentServer.Matches(oLicServerInfo))
				{
					break;
				}

				try
				{
					using (LicClientRemotingConn oTempLicConn = CreateRemotingConnection(oLicServerInfo, m_strName, InstanceID))
					{
						oTempLicConn.ConnectionTimeoutMilliSeconds = m_oLicServerInfoList.DelaySecondsOnCurrentServer * 1000;
						// Ping, connect, and a harmless operation must all succeed; any exception
						// leaves the servers unchanged and moves on to the next candidate.
						oTempLicConn.Ping();
						oTempLicConn.Connect();
						oTempLicConn.Execute(LicOperationEnum.eLicOperationEnum_CheckForBackgroundException);
                        m_bRetryFirstServer = true;
                        break;
					}
				}
				catch (Exception)
				{
					// Do nothing, just don't change the servers.
				}
			}

		}

        public int GetLastUnlockCode()
        {
             object[] args = null;
            object[] refArgs = null;
            return (int)Execute(LicOperationEnum.eLicOperationEnum_GetLastUnlockCode, args, ref refArgs);
        }

        public void SetAllRemoteSitesFeatures(string strCentralSiteGuid, string strFeatures, ref string strFirstFailedRemoteSiteGuid, ref int lChallenge)
        {
            object[] oArgArray = { strCentralSiteGuid, strFeatures, strFirstFailedRemoteSiteGuid,  lChallenge };
			object[] oRefs = null;

			Execute( LicOperationEnum.eLicOperationEnum_SetAllRemoteSitesFeatures, oArgArray, ref oRefs );

			strFirstFailedRemoteSiteGuid = (string)oRefs[0];
			lChallenge = (int)oRefs[1];
        }

		/// <summary>
		/// Answers from the local table, but only after a ping on the current connection succeeds;
		/// any failure, including having no connection yet, yields false. It goes through no retry
		/// loop.
		/// </summary>
		public bool HasFeatureLicense(int nLicenseID)
		{
			bool bHasLicense = false;

			try
			{
				m_oLicConn.Ping();
				bHasLicense = m_oUsedFeatureHash.ContainsKey( nLicenseID );
			}
			catch
			{
				// Serves just to answer the question, not to throw an exception. Catching all exceptions.
			}

			return bHasLicense;
		}

		public string GetSystemLicenseName(int nLicenseID)
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetSystemLicenseName, new object[] { nLicenseID} );
		}
		public bool HasLicense(int nLicenseID)
		{
			// Asks the server through Execute, with full retry handling.
			return (bool)Execute( LicOperationEnum.eLicOperationEnum_HasLicense, new object[] { nLicenseID} );
		}

		public string GetMachineID()
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetMachineID, null );
		}

		public string[] GetMachineIds()
		{
			return (string[])Execute( LicOperationEnum.eLicOperationEnum_GetMachineIds, null );
		}

		public string GetProductCode()
		{
			return (string)Execute( LicOperationEnum.eLicOperationEnum_GetProductCode, null );
		}

		// Method which never connects to license server. It's based on previously
		// known license server reply.
		public bool HasLicenseInACConfig(int nLicenseID)
		{
			// Only ID 15 is answered; every other ID returns false.
			if (nLicenseID == 15)
			{
				// make sure configuration is never empty
				if (m_oCurrentServer == null)
				{
					// Choosing a server here does not connect. The next Execute then finds no
					// connection and InitConnection keeps this server, so the name is not written
					// back as the last server.
					m_oCurrentServer = GetNextServer();
				}

				// Reflects the value last stored by Activate or SetRemoteActivationCode for that
				// server name.
				return m_oLicServerInfoList.GetEnterpriseAttribute(m_oCurrentServer.Name);
			}
			// We are never supposed to reach this line, because this method
			// is called from advconfig only to check enterprise license.
			return false;
		}

		/// <summary>
		/// Acts as a gate before writing to the remote backup, checking license 15 on the first
		/// server. Any failure is logged and replaced by ConnectionNeeded, and the challenge result
		/// is discarded.
		/// </summary>
		private void EnterpriseCheck()
		{
			int nChallenge = 0;
			object[] oArgArray = new object[] { 15, nChallenge };
			object[] oRefs = null; 
			try
			{
				ExecuteOnRemotePrimary( LicOperationEnum.eLicOperationEnum_CheckFeatureLicense, oArgArray, ref oRefs);
			}
			catch (Exception e)
			{
				CaptureLog oLog = new CaptureLog();
				oLog.LogError("[ACLicClnt] LicClientConnection.EnterpriseCheck", 0, 0, 0, 0, 0,
					e.Message, "", "");
				throw new LicClientException(this, ACLicImpErrEnumTag.ACLEC_GENERIC_SERVER_ConnectionNeeded);
			}
		}

        public string[] GetHosts()
        {
            // The server's answer is cast directly to a string array.
            return (string[])Execute(LicOperationEnum.eLicOperationEnum_GetHosts, null);
        }


    }
}
