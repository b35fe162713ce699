using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using Galtarix.RENLETEC.ACLicSrv;
using Galtarix.RENLETEC.Configuration;
using Galtarix.RENLETEC.Log;
using Galtarix.SAL.Client;
using Galtarix.SAL.Client.Constants;

using KfxException = Galtarix.RENLETEC.Error.KfxException;


namespace Galtarix.RENLETEC.ACLicClnt
{
   /// <summary>
   /// LicClientConnection is a COM interface to connect to the Galtarix Capture License Manager.
   /// You can invoke Galtarix Capture License Manager methods using this class.
   /// </summary>
   [Guid("C172FB96-0A50-4B79-A3DE-525AD3EF2FAE")]
   [ProgId("ACLicClnt.LicClientConnection")]
   [ClassInterface(ClassInterfaceType.None)]
   [ComVisible(true)]
   public class LicClientConnection : ILicClientConnection, IDisposable
   {
      /// <summary>
      /// Occurs when a connection attempt to a license server fails.
      /// </summary>
      public event EventHandler RetryEvent;

      /// <summary>
      /// Provides data for the retry event. This class is meant to be instantiated.
      /// </summary>
      public class RetryEventArgs : EventArgs
      {
         private Exception m_oException;
         private LicClientErrResponseEnum m_eResponse;

         /// <summary>
         /// Creates a RetryEventArgs. oException is the reason why the last connection attempt failed.
         /// eResponse is the action that the license client will take next. This value will
         /// always be LicClientErrResponse.LIC_CLI_RETRY.
         /// </summary>
         /// <param name="oException"></param>
         /// <param name="eResponse"></param>
         public RetryEventArgs(Exception oException, LicClientErrResponseEnum eResponse)
         {
            m_oException = oException;
            m_eResponse = eResponse;
         }

         /// <summary>
         /// Returns the exception reason for the retry.
         /// </summary>
         public Exception RetryException
         {
            get { return m_oException; }
         }

         /// <summary>
         /// Returns the expected response of the license client (which is currently always
         /// LicClientErrResponse.LIC_CLI_RETRY).
         /// </summary>
         public LicClientErrResponseEnum ExpectedResponse
         {
            get { return m_eResponse; }
         }
      }

      /// <summary>
      /// Internal so LicClientClusteredConnection can cast it to the clustered type. It is null
      /// after DisposeConnection, and any member that touches it after that throws.
      /// </summary>
      internal SALicClientConnection m_oLicenseClient;
      /// <summary>
      /// Boot guid of the server at the last successful VerifyCaptureLicenses. While it matches the
      /// current boot guid the check is skipped, so it runs again only after a server restart or
      /// change.
      /// </summary>
      private string m_oLastServerBootGuid;

      /// <summary>
      /// Gets the name of the license server that Galtarix Capture License Manager is currently using.
      /// </summary>
      public string ServerName
      {
           get {
               return Execute(() => m_oLicenseClient.ServerName);
           }
      }

      /// <summary>
      /// Gets the boot guid of the license server that Galtarix Capture License Manager is currently using.
      /// </summary>
      public string ServerBootGuid
      {
          get
          {
              return Execute(() => m_oLicenseClient.ServerBootGuid);
          }
      }

        /// <summary>
        /// Gets or sets the instance ID of the connection.
        /// </summary>
        public int InstanceID
        {
            get
            {
                return Execute(() => AscentInfo.InstanceID);
            }
            set
            {
                // The cached AscentInfo value is written first and the client second; InitWithName
                // reads it back through the getter, so set it before calling Init.
                AscentInfo.InstanceID = value;
                // Need to update remote client as well.
                m_oLicenseClient.InstanceID = value;
            }
        }

        /// <summary>
        /// Reads and writes the Enterprise flag in the shared configuration. Both the enterprise
        /// check and the caching after activation go through this instance.
        /// </summary>
        private LicServerInfoList m_oLicServerInfoListXml = new LicServerInfoList();

      public LicClientConnection()
      {
            // The client is built inside Execute so that an SAL failure during construction
            // surfaces as LicClientException.
            var captureLicClientConnection = Execute(() => new CaptureLicClientConnection());

            // Relays retries from the inner client to this object's RetryEvent.
            captureLicClientConnection.RetryEvent += OnRetry;
            m_oLicenseClient = captureLicClientConnection;
      }

      protected LicClientConnection(string clusterId)
      {
            // Protected constructor used only by LicClientClusteredConnection; it swaps in the
            // clustered client keyed by clusterId.
            var captureLicClientClusteredConnection = Execute(() => new CaptureLicClientClusteredConnection(clusterId));

            captureLicClientClusteredConnection.RetryEvent += OnRetry;
            m_oLicenseClient = captureLicClientClusteredConnection;
      }

      /// <summary>
      /// <c>[</c>.NET only<c>]</c> Initializes the connection with a client name.
      /// </summary>
      /// <param name="strDebugName">The name of the client.</param>
      public void Init(string strDebugName)
      {
         InitWithName(strDebugName);
      }

      /// <summary>
      /// Initializes the connection with a client name.
      /// </summary>
      /// <param name="strName">The name of the client.</param>
      public void InitWithName(string strName)
      {
         SALicClientOptions opts = new SALicClientOptions();

         opts.DebugName = strName;
         // The value comes from the InstanceID getter, so whatever was set before Init travels
         // into the options.
         opts.InstanceID = InstanceID;
         Execute(() => m_oLicenseClient.Init(opts));
      }

      /// <summary>
      /// Used to specify which license server to use if there is more than one on your network.
      /// Use of this method is not required.
      /// </summary>
      /// <param name="strServerName">The server name.</param>
      public void SetExplicitServerName(String strServerName)
      {
         Execute(() => m_oLicenseClient.SetExplicitServerName(strServerName));
      }

      /// <summary>
      /// Initializes the connection. Must be called before any Galtarix Capture License Manager methods are invoked.
      /// </summary>
      public void Init()
      {
         // An empty string is passed as the client name.
         InitWithName("");
      }

      /// <summary>
      /// Safe to call more than once: the second call finds the client null and does nothing. Note
      /// that the finalizer does not call this.
      /// </summary>
      protected void DisposeConnection()
      {
         if (m_oLicenseClient != null)
         {
            Execute(() => m_oLicenseClient.Dispose());
            // Cleared even when Dispose succeeds, so later calls on this object will hit a null
            // client.
            m_oLicenseClient = null;
         }
      }

      /// <summary>
      /// <c>[</c>.NET only<c>]</c> Disposes the connection to Galtarix Capture License Manager.
      /// If using VB.NET or C#, class is disposed by calling class destructor or the
      /// IDisposable.Dispose method.
      /// </summary>
      public void Dispose()
      {
         DisposeConnection();
      }

      /// <summary>
      /// Gets or sets the maximum number of retries. When a license client polls a license
      /// server, a maximum number of retries must be specified so a license client doesn't keep
      /// trying indefinitely.
      /// </summary>
      public int MaxRetries
      {
         get { return Execute(() => m_oLicenseClient.MaxRetries); }
         set { Execute(() => m_oLicenseClient.MaxRetries = value); }
      }

      /// <summary>
      /// Gets or sets Retry, a boolean flag that indicates when to retry a license request.
      /// </summary>
      public bool Retry
      {
         get { return Execute(() => m_oLicenseClient.Retry); }
         set { Execute(() => m_oLicenseClient.Retry = value); }
      }

      /// <summary>
      /// Returns the date and time on the license server.
      /// </summary>
      /// <returns>A <c>DateTime</c> representing the date and time on the license server.</returns>
      public DateTime GetServerDate()
      {
          return Execute(() => m_oLicenseClient.GetServerDate());
      }
       
      /// <summary>
      /// Confirms that the connection is active.
      /// </summary>
      public  void Ping()
      {
         Execute(() => m_oLicenseClient.Ping());
      }

      /// <summary>
      /// Returns the version number of the license client DLL.
      /// </summary>
      /// <returns>An <c>int</c> containing the version number.</returns>
      public int GetVersion()
      {
          return Execute(() => m_oLicenseClient.GetVersion());
      }

      /// <summary>
      /// Returns the checksum used to validate the most current activation entered.
      /// </summary>
      /// <returns>An integer checksum.</returns>
      public int GetActivationChecksum()
      {
          return Execute(() => m_oLicenseClient.GetActivationChecksum());
      }

      /// <summary>
      /// Returns the serial number of the product.
      /// </summary>
      /// <returns>An integer containing the serial number.</returns>
      public int GetAscentSerialNumber()
      {
          return Execute(() => m_oLicenseClient.GetProductSerialNumber());
      }

      /// <summary>
      /// Returns the serial number formatted for display.
      /// </summary>
      /// <returns>A <c>string</c> containing the formatted serial number.</returns>       
      public string GetDisplayAscentSerialNumber()
      {
          return Execute(() => m_oLicenseClient.GetDisplayProductSerialNumber());
      }

      /// <summary>
      /// Returns the serial number formatted for display without blinking.
      /// </summary>
      /// <returns>A <c>string</c> containing the formatted serial number.</returns>       
      public string GetRealDisplayAscentSerialNumber()
      {
          return Execute(() => m_oLicenseClient.GetRealDisplayProductSerialNumber());
      }
       
      /// <summary>
      /// Finds out whether the system has been activated.
      /// </summary>
      /// <returns><p>Returns <c>true</c> if the system has not been activated (which means that        it must be an evaluation version); otherwise <c>false</c>.</p></returns>
      public bool IsEvaluationMode()
      {
          return Execute(() => m_oLicenseClient.IsEvaluationMode());
      }

      /// <summary>
      /// <p>Requests a feature license.</p>
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication       challenge.</param>
      public void RequestFeatureLicense(int nLicenseID, ref int nChallenge)
      {
         try
         {
            // Reached through CaptureLicenseClient, so the capture license check runs first. This
            // method uses its own try/catch instead of Execute because ref arguments cannot be
            // captured in a lambda.
            CaptureLicenseClient.RequestFeatureLicense(nLicenseID, ref nChallenge);
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            // ThrowLicClientException returns without throwing for anything that is not an SAL
            // exception; this rethrow then passes the original exception on unchanged.
            throw;
         }
      }

      /// <summary>
      /// <p>Checks that a feature is still active.</p>
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication       challenge.</param>
      public void CheckFeatureLicense(int nLicenseID, ref int nChallenge)
      {
         try
         {
            CaptureLicenseClient.CheckFeatureLicense(nLicenseID, ref nChallenge);
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// <p>Releases the license, making it available for other users.</p>
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      public void ReleaseFeatureLicense(int nLicenseID)
      {
         // Release also goes through the license check, so it can fail with
         // SAL_ERR_DELAY_FOR_BACKGROUND_TASKS even though it only gives a license back.
         Execute(() => CaptureLicenseClient.ReleaseFeatureLicense(nLicenseID));
      }

      /// <summary>
      /// <p>Checks out a volume license. Valid license ID's are 0 - 200.</p>
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="nUnits">The number of units to check out.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication       challenge.</param>
      public int UseVolumeLicense(int nLicenseID, int nUnits, ref int nChallenge)
      {
          try
          {
              // A request for zero units skips the capture license check and calls the raw client,
              // so a zero-unit query still works when no capture license is present.
              var client = nUnits == 0 ? m_oLicenseClient : CaptureLicenseClient;

              // If the server returns a count above int.MaxValue, ConvertLongToInt throws
              // ArgumentException, and ThrowLicClientException lets that through unwrapped.
              return LicClientInfo.ConvertLongToInt(client.UseVolumeLicense(nLicenseID, nUnits, ref nChallenge), "UseVolumeLicense");
          }
          catch (Exception exception)
          {
              ThrowLicClientException(exception);
              throw;
          }
      }

      /// <summary>
      /// Checks out a volume license and roll over when current volume license is exhausted.
      /// Valid license ID's are 0 - 200.
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="nUnits">The number of units to check out.</param>
      /// <param name="nRolloverID"> Returns the next available volume license ID.</param>
      /// <param name="nRolloverUnits"> Returns the available unit of the license.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication       challenge.</param>
      /// <returns>
      /// Returns the number of available units if the server supports volume licenses and 
      /// the license pool is not empty. 
      /// Return zero if the server does not support volume licenses or the license pool is empty.
      /// </returns>
      public int UseVolumeLicenseWithRollover(int nLicenseID, int nUnits, ref int nRolloverID, ref int nRolloverUnits, ref int nChallenge)
      {
         try
         {
            long lRolloverUnits;
            // This call goes to m_oLicenseClient directly, unlike UseVolumeLicense, so it never
            // runs the capture license check.
            long lVolumeUnits = m_oLicenseClient.UseVolumeLicenseWithRollover(nLicenseID, nUnits, out nRolloverID, out lRolloverUnits, ref nChallenge);

            // The rollover units are converted first, so an out-of-range rollover value throws
            // before the main result is checked. nRolloverID has already been written by then.
            nRolloverUnits = LicClientInfo.ConvertLongToInt(lRolloverUnits, "RolloverUnits");

            return LicClientInfo.ConvertLongToInt(lVolumeUnits, "UseVolumeLicenseWithRollover");
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// <p>Applies an activation code you obtain either by registering online or by telephone.</p>
      /// </summary>
      /// <param name="strCode">A string containing the activation code.</param>
      public void Activate(string strCode)
      {
          Execute(() => m_oLicenseClient.Activate(strCode));
          // Refreshes the cached Enterprise flag only after activation has succeeded. It runs as a
          // separate Execute, so a failure while writing the configuration is reported after the
          // code is already applied.
          Execute(CacheEnterpriseLicenseInAcConfig);
      }

      /// <summary>
      /// Gets the number of licenses in Galtarix Capture License Manager.
      /// </summary>
      /// <returns>An integer containing the number of licenses.</returns>     
      public int GetLicenseCount()
      {
          return Execute(() => m_oLicenseClient.GetLicenseCount());
      }

      /// <summary>
      /// Returns license information from the license ID.
      /// </summary>
      /// <param name="nLicenseID">The license resource ID to query.</param>
      /// <returns>A LicClientInfo, which can be used to find out if the license is a <c>        FeatureLicense</c> or a <c>VolumeLicense</c>.</returns>
      public LicClientInfo GetLicenseInfoFromID(int nLicenseID)
      {
         SALicClientInfo oInfo;

         oInfo = Execute(() => m_oLicenseClient.GetLicenseInfoFromID(nLicenseID));
         // Wraps the info object without checking for null; a null from SAL would only fail later,
         // when a property is read.
         return new LicClientInfo(oInfo);
      }

      /// <summary>
      /// Returns license information from the license database number. This is a 1-based
      /// index.
      /// </summary>
      /// <param name="nIndex">The license index.</param>
      /// <returns>A LicClientInfo, which can be used to find out if the license is a <c>FeatureLicense</c> or a <c>VolumeLicense</c>.</returns>
      public LicClientInfo GetLicenseInfoFromIndex(int nIndex)
      {
         SALicClientInfo oInfo;

         oInfo = Execute(() => m_oLicenseClient.GetLicenseInfoFromIndex(nIndex));
         return new LicClientInfo(oInfo);       
      }

      /// <summary>
      /// Used by a client to associate a textual name with a license it has checked out.
      /// </summary>
      /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are       specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all       the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US       online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="strName">The name to associate with the license.</param>
      public void SetLicenseName(int nLicenseID, string strName)
      {
         Execute(() => m_oLicenseClient.SetLicenseName(nLicenseID, strName));
      }

      /// <summary>
      /// Internal function to monitor background failed exception.
      /// </summary>
      public void CheckForBackgroundException()
      {
         // Runs the capture license check before looking for a pending background failure.
         Execute(() => CaptureLicenseClient.CheckForBackgroundException());
      }

      /// <summary>
      /// <p>Checks whether there is one license expires soon.</p>
      /// </summary>
      /// <returns>If there is license expires soon return the license display string followed by expire data and expire time which separated by ";" display string / crt line1 string; expire data; expire time; license display string / crt line1 string; expire data; expire time; otherwise return empty string.</returns>
      public string GetExpireSoonWarning()
      {
          return Execute(() => m_oLicenseClient.GetExpireSoonWarning());
      }

      /// <summary>
      /// Disposes the connection.
      /// </summary>
      public void ClientDispose()
      {
         Dispose();
      }

      /// <summary>
      /// Checks out a feature in a remote license partition. 
      /// </summary>
      /// <param name="strClientSiteGuid">The remote site guid.</param>
      /// <param name="strCentralSiteGuid">The central site guid.</param>
      /// <param name="nLicenseID">The Galtarix Capture License resource ID for the remote license. Licenses are specified by both their resource ID (<c>nLicenseID)</c> and their name. You can find all the resource IDs for Galtarix Capture and Galtarix Capture in the C API Library English-US online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
      /// <param name="nUnits">The number of units to be checked out. Use 0 to check out a feature license.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
      public void RemoteCheckOutFeature(String strClientSiteGuid, String strCentralSiteGuid, int nLicenseID, int nUnits, ref int nChallenge)
      {
         try
         {                                                
            CaptureLicenseClient.RemoteCheckOutFeature(strClientSiteGuid, strCentralSiteGuid, nLicenseID, nUnits, ref nChallenge);
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Checks in all features in a remote license partition.
      /// </summary>
      /// <param name="strClientSiteGuid">The remote site guid.</param>
      /// <param name="strCentralSiteGuid">The central site guid.</param>
      public void RemoteCheckInFeatures(String strClientSiteGuid, String strCentralSiteGuid)
      {        
          Execute(() => CaptureLicenseClient.RemoteCheckInFeatures(strClientSiteGuid, strCentralSiteGuid));
      }

      /// <summary>
      /// Returns a remote activation code for License Server.
      /// </summary>
      /// <param name="strClientSiteGuid">The remote site guid.</param>
      /// <param name="strCentralSiteGuid">The central site guid.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
      /// <returns>The activation code.</returns>
      public String GetRemoteActivationCode(String strClientSiteGuid, String strCentralSiteGuid, ref int nChallenge)
      {
         try
         {                                                                
                // Needs a capture license; like the other ref-parameter calls it has an explicit
                // try/catch in place of Execute.
                return CaptureLicenseClient.GetRemoteActivationCode(strClientSiteGuid, strCentralSiteGuid, ref nChallenge);                                 
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Sets a remote activation code on the local license server.
      /// </summary>
      /// <param name="strCode">The remote activation code.</param>
      /// <param name="nClientChallenge">An integer representing a response to an authentication challenge.</param>
      /// <param name="nClientResponse">An integer representing a response to a remote client authentication challenge.</param>
      public void SetRemoteActivationCode(String strCode, int nClientChallenge, int nClientResponse)
      {
          Execute(() => m_oLicenseClient.SetRemoteActivationCode(strCode, nClientChallenge, nClientResponse));
          // Remote activation can also change the enterprise license, so the cached flag is
          // refreshed here as well.
          Execute(CacheEnterpriseLicenseInAcConfig);
      }

      /// <summary>
      /// Sets the client info to be sent in a remote request.
      /// </summary>
      /// <param name="strClientSiteGuid">A <c>string</c> representing a remote client guid.</param>
      /// <param name="strClientSiteName">A <c>string</c> representing a remote client site name.</param>
      /// <param name="strCentralSiteGuid">A <c>string</c> representing a central license server guid.</param>
      public void SetRemoteClientInfo(String strClientSiteGuid, String strClientSiteName, String strCentralSiteGuid)
      {
          Execute(() => CaptureLicenseClient.SetRemoteClientInfo(strClientSiteGuid, strClientSiteName, strCentralSiteGuid));
      }

      /// <summary>
      /// Gets number of remote clients registered with the central license server.
      /// </summary>
      /// <returns>The number of remote clients.</returns>
      public int GetRemoteClientCount()
      {
          // The long count is narrowed to int inside Execute; an overflow surfaces as
          // ArgumentException, not LicClientException.
          return Execute(() => LicClientInfo.ConvertLongToInt(m_oLicenseClient.GetRemoteClientCount(), "GetRemoteClientCount"));
      }

      /// <summary>
      /// Gets info about a remote client registered with the central license server.
      /// </summary>
      /// <param name="nClientIndex">The index of the remote client server being queried.</param>
      /// <param name="strClientSiteGuid">A <c>string</c> representing a remote client guid.</param>
      /// <param name="strClientSiteName">A <c>string</c> representing a remote client site name.</param>
      /// <param name="strCentralSiteGuid">A <c>string</c> representing a central license server guid.</param>
      public void GetRemoteClientInfo(int nClientIndex, ref String strClientSiteGuid, ref String strClientSiteName, ref String strCentralSiteGuid)
      {
         try
         {                                                                
                m_oLicenseClient.GetRemoteClientInfo(nClientIndex, ref strClientSiteGuid, ref strClientSiteName, ref strCentralSiteGuid);
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Gets the activation code version on the central license on the remote license server.
      /// </summary>
      /// <param name="strClientSiteGuid">A <c>string</c> representing a remote client guid.</param>
      /// <param name="strCentralSiteGuid">A <c>string</c> representing a central license server guid.</param>
      /// <returns>An integer containing the activation code version on the central license server.</returns>
      public int GetRemoteClientVersion(String strClientSiteGuid, String strCentralSiteGuid)
      {
          return Execute(() => m_oLicenseClient.GetRemoteClientVersion(strClientSiteGuid, strCentralSiteGuid));
      }

      /// <summary>
      /// Gets the number of licenses checked out on the central license on the remote license server.
      /// </summary>
      /// <param name="strClientSiteGuid">A <c>string</c> representing a remote client guid.</param>
      /// <param name="strCentralSiteGuid">A <c>string</c> representing a central license server guid.</param>
      /// <returns>An integer containing the number of licenses checked out on the remote license server.</returns>
      public int GetRemoteClientFeatureCount(String strClientSiteGuid, String strCentralSiteGuid)
      {
          return Execute(() => LicClientInfo.ConvertLongToInt(m_oLicenseClient.GetRemoteClientFeatureCount(strClientSiteGuid, strCentralSiteGuid), "GetRemoteClientFeatureCount"));
      }

      /// <summary>
      /// Gets info about a license checked out on the central license on the remote license server.
      /// </summary>
      /// <param name="strClientSiteGuid">A <c>string</c> representing a remote client guid.</param>
      /// <param name="strCentralSiteGuid">A <c>string</c> representing a central license server guid.</param>
      /// <param name="nFeatureIndex">A <c>long</c> representing the 1 based index of the feature being retrieved.</param>
      /// <param name="nLicenseID">An integer containing the resource ID of the license 
      /// for the remote license. Licenses are specified by both their resource ID (<c>nLicenseID)</c> 
      /// and their name.</param>
      /// <param name="nUnits">The number of units checked out.</param>
      public void GetRemoteClientFeature(String strClientSiteGuid, String strCentralSiteGuid, int nFeatureIndex, ref int nLicenseID, ref int nUnits)
      {
         try
         {                       
            // The caller's nUnits is used as the starting value of the long ref argument, then
            // narrowed back to int on return.
            long lUnits = nUnits;                       
                m_oLicenseClient.GetRemoteClientFeature(strClientSiteGuid, strCentralSiteGuid, nFeatureIndex, ref nLicenseID, ref lUnits);

                nUnits = LicClientInfo.ConvertLongToInt(lUnits, "GetRemoteClientFeature");
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Returns the current volume activation code on the remote license server.
      /// </summary>
      /// <param name="nChallenge">An integer representing a response to an authentication 
      /// challenge</param>
      /// <returns>A string containing the volume activation for all of the licenses acquired from this site On the
      /// central server.</returns>
      public string GetCurrentVolumeActivation(ref int nChallenge)
      {
         try
         {                                                                 
                return CaptureLicenseClient.GetCurrentVolumeActivation(ref nChallenge);                               
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// <p>Returns the current volume activation code on the remote license server. 
      /// Use this function only if you need to return the activation code without
      /// verifying the license. Most clients should call LicClientConnection.GetCurrentVolumeActivation
      /// instead.</p>
      /// </summary>
      /// <param name="nChallenge">An integer representing a response to an authentication 
      /// challenge</param>
      /// <returns>A string containing the volume activation for all of the licenses acquired from this site
      /// on the central server without verifying the local license.</returns>
      public string GetCurrentVolumeActivationWithoutVerifyingLicense(ref int nChallenge)
      {
         try
         {                                                                 
            // Same server call as GetCurrentVolumeActivation, but it goes to the raw client so
            // that no capture license check runs.
            return m_oLicenseClient.GetCurrentVolumeActivation(ref nChallenge);                                 
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Sets a volume activation code, which increments the statistics totals for the latest
      /// period.
      /// </summary>
      /// <param name="strCode">A <c>string</c> containing the activation code.</param>
      /// <param name="nClientChallenge">An integer representing a response to an authentication challenge.</param>
      /// <param name="nClientResponse">An integer representing a response to a remote server 
      /// for the remote client being reported on an authentication challenge.</param>
      public void SetVolumeActivation(string strCode, int nClientChallenge, int nClientResponse)
      {
          Execute(() => m_oLicenseClient.SetVolumeActivation(strCode, nClientChallenge, nClientResponse));
      }

      /// <summary>
      /// Returns the last volume activation string for central license partition.
      /// </summary>
      /// <returns>A string containing the last volume activation code.</returns>
      public string GetLastVolumeActivation()
      {
          return Execute(() => m_oLicenseClient.GetLastVolumeActivation());
      }

      /// <summary>
      /// Merges two volume activation codes.
      /// </summary>
      /// <param name="strOldCode">A <c>string</c> containing an old activation code.</param>
      /// <param name="strNewCode">A <c>string</c> containing a new activation code.</param>
      /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
      public string UseVolumeActivations(String strOldCode, String strNewCode, ref int nChallenge)
      {
         try
         {                                                                 
            return CaptureLicenseClient.UseVolumeActivations(strOldCode, strNewCode, ref nChallenge);                               
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Returns the current remote site guid for the remote client.
      /// </summary>
      /// <param name="nChallenge">An integer representing a response to an authentication 
      /// challenge.</param>
      public string GetCurrentRemoteSiteGuid(ref int nChallenge)
      {
         try
         {                                                                 
            return m_oLicenseClient.GetCurrentRemoteSiteGuid(ref nChallenge);                                 
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Returns the current central license guid for the remote client.
      /// </summary>
      /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
      /// <returns>A string containing the current central site guid.</returns>
      public string GetCurrentCentralSiteGuid(ref int nChallenge)
      {
         try
         {                                                                 
            return m_oLicenseClient.GetCurrentCentralSiteGuid(ref nChallenge);                               
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// Sets the volume limits defined on the remote license server.
      /// </summary>
      /// <param name="strCentralSiteGuid"> A <c>string</c> containing a central license partition guid.</param>
      /// <param name="strRemoteSiteGuid">A <c>string</c> containing a remote license partition guid.</param>
      /// <param name="strLimits">A string containing the volume limits.</param>
      public void SetVolumeLimits(String strCentralSiteGuid, String strRemoteSiteGuid, String strLimits)
      {
          Execute(() => m_oLicenseClient.SetVolumeLimits(strCentralSiteGuid, strRemoteSiteGuid, strLimits));
      }

      /// <summary>
      /// Reaching the client through CaptureLicenseClient means this also verifies the capture
      /// license, once per server boot guid.
      /// </summary>
      public void CheckServerAvailability()
      {
         Execute(() => CaptureLicenseClient.CheckServerAvailability());
      }

      /// <summary>
      /// Gets the last unlock code used to set the volume limits.
      /// </summary>
      /// <returns>An integer containing the unlock code.</returns>
      public int GetLastUnlockCode()
      {
          return Execute(() => m_oLicenseClient.GetLastUnlockCode());
      }

      /// <summary>
      /// Sets the features defined on the any remote license server defined in the central 
      /// license partition.
      /// </summary>
      /// <param name="strCentralSiteGuid">A string containing a central license partition guid.</param>
      /// <param name="strFeatures">A string containing the new features enabled on the central license server.</param>
      /// <param name="strFirstFailedRemoteSiteGuid">A string containing the remote site guid on which the action
      /// first failed.</param>
      /// <param name="lChallenge">An integer representing a response to an authentication challenge.</param>
      public void SetAllRemoteSitesFeatures(String strCentralSiteGuid, String strFeatures, ref String strFirstFailedRemoteSiteGuid, ref int lChallenge)
      {
         try
         {                                                                 
                CaptureLicenseClient.SetAllRemoteSitesFeatures(strCentralSiteGuid, strFeatures, ref strFirstFailedRemoteSiteGuid, ref lChallenge);                              
         }
         catch (Exception oException)
         {
            ThrowLicClientException(oException);
            throw;
         }
      }

      /// <summary>
      /// <p>Checks if you have the specified feature license.
      /// <example>For example, use to see if you can use Galtarix Capture COM.</example></p>
      /// </summary>
      /// <param name="nLicenseID">The ID of the license to check out.</param>
      /// <returns>Returns <c>true</c> if the client has the license specified; otherwise 
      /// <c>false</c>.</returns>
      public bool HasFeatureLicense(int nLicenseID)
      {
          return Execute(() => CaptureLicenseClient.HasFeatureLicense(nLicenseID));
      }

      /// <summary>
      /// Returns the system license name associated with a license ID.
      /// </summary>
      /// <param name="nLicenseID">The license ID.</param>
      /// <returns>The textual name as described.</returns>
      public String GetSystemLicenseName(int nLicenseID)
      {
          return Execute(() => m_oLicenseClient.GetSystemLicenseName(nLicenseID));
      }
       
      /// <summary>
      /// <p>Checks if you have the specified license.</p>
      /// </summary>
      /// <param name="nLicenseID">The ID of the license to check.</param>
      /// <returns>Returns <c>true</c> if the client has the license specified; otherwise 
      /// <c>false</c>.</returns>
      public bool HasLicense(int nLicenseID)
      {
          return Execute(() => m_oLicenseClient.HasLicense(nLicenseID));
      }

      /// <summary>
      /// Gets the machine identifier. Returns a 5-character machine ID that uniquely identifies this machine.
      /// </summary>
      /// <returns>The machine identifier.</returns>
      public String GetMachineID()
      {
          return Execute(() => m_oLicenseClient.GetMachineID());
      }

      /// <summary>
      /// Returns a 2-character product code. This function returns different codes if invoked on 
      /// Galtarix Capture or Galtarix Capture.
      /// </summary>
      /// <returns>A <c>string</c> containing the product code.</returns>
      public String GetProductCode()
      {
          return Execute(() => m_oLicenseClient.GetProductCode());
      }
       
      /// <summary>
      /// Determines if the license is enterprise license or not.
      /// </summary>
      /// <param name="nLicenseID">The Capture license Id.</param>
      /// <returns>returns true if the licenses is enterprise license.</returns>
      public bool HasLicenseInACConfig(int nLicenseID)
      {
         // 15 is the license ID this class treats as the enterprise license hub. It must match the
         // constant in CacheEnterpriseLicenseInAcConfig.
         const int nEnterpriseLicenseHubId = 15;

            if (nLicenseID == nEnterpriseLicenseHubId)
            {
                // Without a known server name the lookup ORs the flag across every licensing
                // Service entry in the configuration.
                var strLocalComputer = string.Empty;

                if (m_oLicenseClient.Server != null)
                {
                    strLocalComputer = m_oLicenseClient.Server.Name;
                }
                // Answers from the cached configuration, not from the server, so a freshly started
                // client sees whatever the last Activate wrote.
                return m_oLicServerInfoListXml.GetEnterpriseAttribute(strLocalComputer);
            }
            else
            {
                return false;
            }
      }

      /// <summary>
      /// Gets the current remote host names.
      /// </summary>
      /// <returns>An array of <c>string</c> containing the current host names.</returns>
      /// <remarks>Returns an empty array if the current remote license server does not support
      /// the host names.</remarks>
      public String[] GetHosts()
      {
          return Execute(() => m_oLicenseClient.GetHosts());
      }

      /// <summary>
      /// The sender is the inner capture connection, not this object.
      /// </summary>
      private void OnRetry(object sender, EventArgs e)
      {
         if (RetryEvent != null)
         {
            RetryEvent(sender, e);
         }
      }

      /// <summary>
      /// Every access through this property runs VerifyCaptureLicenses first; use m_oLicenseClient
      /// directly when a call must work without a capture license.
      /// </summary>
      private SALicClientConnection CaptureLicenseClient 
      {
          get 
            {
                VerifyCaptureLicenses();
                return m_oLicenseClient;
            }
      }

      private void VerifyCaptureLicenses()
      {
          // Reading ServerBootGuid is itself a server call. The first time round the cache is
          // null, so the check runs unless the server also reports null.
          if (m_oLastServerBootGuid == ServerBootGuid)
              return;

          int nChallenge = 0;

          Exception exception = null;
          // KFX_ACP_LICENSE is tried first. If it is missing, any license whose ID is above it and
          // at or below KFX_CAPTURE_MOB_LICENSE will do instead.
          if (!m_oLicenseClient.IsFeatureLicenseAvailable((int)ASBURCtlib.KfxLicenseID.KFX_ACP_LICENSE, ref nChallenge, ref exception))
          {
              var bAnyCaptureLicense = false;
              // GetLicenseCount is evaluated again on every pass of the loop. The index starts at
              // 0, although GetLicenseInfoFromIndex is documented as 1-based.
              for (int i = 0; i < GetLicenseCount(); ++i)
              {
                  LicClientInfo clientInfo = GetLicenseInfoFromIndex(i);

                  // The license id range of capture licenses is 1310 - 1499
                  if ((clientInfo.ID > (int)ASBURCtlib.KfxLicenseID.KFX_ACP_LICENSE) && (clientInfo.ID <= (int)ASBURCtlib.KfxLicenseID.KFX_CAPTURE_MOB_LICENSE))
                  {
                      bAnyCaptureLicense = true;
                      break;
                  }
              }
              if (!bAnyCaptureLicense)
              {
                  Galtarix.RENLETEC.Log.ICaptureLog ascentLog = new Galtarix.RENLETEC.Log.CaptureLog();
                  ascentLog.SetAppInfo("ACLicClnt", "");

                  // Frame 1 is the caller of VerifyCaptureLicenses (the CaptureLicenseClient
                  // getter); without debug symbols the file is null and the line is 0.
                  StackFrame callStack = new StackFrame(1, true);
                  string filename = callStack.GetFileName();
                  int linenumber = callStack.GetFileLineNumber();

                  int nErrorCode = 0;
                  string strErrorMessage = string.Empty;
                  if (exception != null)
                  {
                      if (exception is System.Runtime.InteropServices.COMException)
                      {
                          // Only a COMException yields an error code; for any other exception the
                          // code stays 0 and only the message is logged.
                          nErrorCode = ((System.Runtime.InteropServices.COMException)exception).ErrorCode;
                      }
                      strErrorMessage = exception.Message;
                  }
                  ascentLog.LogError(filename, linenumber, 0, nErrorCode, (int)Log.LogLevel.WARNING, 0, strErrorMessage, "", "");

                  // The failure is logged as a warning and then thrown as
                  // SAL_ERR_DELAY_FOR_BACKGROUND_TASKS. The boot guid is not cached, so the next
                  // call repeats the check.
                  throw new LicClientException(this, SALicErrorCodes.SAL_ERR_DELAY_FOR_BACKGROUND_TASKS);
              }
          }

          // A server holding the standalone server license may only be used when this install is
          // standalone; otherwise every capture-checked call fails.
          if (HasLicense((int)ASBURCtlib.KfxLicenseID.KFX_STANDALONE_SERVER_LICENSE)) // If standalone license server
          {
              if (!AscentInfo.IsStandalone())
              {
                  throw new LicClientException(this, SALicErrorCodes.SAL_ERR_REQIURED_STANDALONE_LICENSE_SERVER);
              }
          }

          // Cached only after both checks pass, so any failed check is tried again on the next
          // call.
          m_oLastServerBootGuid = ServerBootGuid;
      }

      private void CacheEnterpriseLicenseInAcConfig()
      {  
         const int nEnterpriseLicenseHubId = 15;
         // ID 15 must match nEnterpriseLicenseHubId in HasLicenseInACConfig. The flag is stored
         // under ServerName, which HasLicenseInACConfig looks up through Server.Name.
         bool bEnterpriseLicense = HasLicense(nEnterpriseLicenseHubId);
         m_oLicServerInfoListXml.SetEnterpriseAttribute(ServerName,bEnterpriseLicense);
      }
   
      private TResult Execute<TResult>(Func<TResult> func)
      {
          try
          {
              return func();
          }
          catch (Exception exception)
          {
              ThrowLicClientException(exception);
              throw;
          }
      }

      private void Execute(Action action)
      {
          try
          {
              action();
          }
          catch (Exception exception)
          {
              ThrowLicClientException(exception);
              throw;
          }
      }

      /// <summary>
      /// Converts only SAL exceptions, throwing a LicClientException that wraps the original. For
      /// any other exception, including an existing LicClientException, it returns so the caller's
      /// bare throw rethrows the original.
      /// </summary>
      private static void ThrowLicClientException(Exception exception)
      {
        if (exception is LicClientException)
        {
            return;
        }

        var licClientException = exception as SALicClientException;

        if (licClientException == null)
        {
            return;
        }

        throw new LicClientException(licClientException);
      }

      /// <summary>
      /// Not part of ILicClientConnection, and with ClassInterfaceType.None it is not reachable
      /// from COM; only .NET callers can use it.
      /// </summary>
      public string GetActivationCodeVersion()
      {
         return Execute(() => m_oLicenseClient.GetActivationCodeVersion());
      }

   }
}
