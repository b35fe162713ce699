/*
 * Wraps one .NET Remoting session with a license server. The constructor builds a host key, and
 * Connect opens the proxy with ConnectToRemoting. GetLicServerConnHandle then obtains a session
 * key and the server's boot GUID. Every Execute call sends both values, and the server reports
 * failures as SOAP-serialized LicSrvException bytes, which are deserialized and rethrown. Ping
 * detects a server restart by comparing boot GUIDs, and Dispose closes the session. The clustered
 * subclass changes only the host key sent when the session is opened.
 */
using System;
using System.Diagnostics;
using System.Net;
using System.Runtime.CompilerServices;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Soap;
using System.Threading;

using Galtarix.ACLicDefsLib;
using Galtarix.RENLETEC.Log;
using Galtarix.RENLETEC.ACLicSrv;
using ACLicInf;

namespace Galtarix.RENLETEC.ACLicClnt {

    /// <summary>
    /// This class encapsulates a client's connection to the license server, providing thread-safe access to the connection's methods
    /// </summary>
	internal class LicClientRemotingConn : IDisposable {
        /// <summary>
        /// Marks m_lSrvKey as holding no session. Dispose and IsInvalid both test against it.
        /// </summary>
        private const int mc_nInvalidKey = -1;

        private ILicInterface m_oImp;
        private LicServerInfo m_oServerInfo;
        private string m_strName;
        private string m_strHostName;
        private int m_nInstanceID;

        /// <summary>
        /// Stays empty until GetLicSrvKey fills it. While it is empty, IsInvalid reports the
        /// connection as stale and Ping skips its restart check.
        /// </summary>
        private Guid m_oServerBootGuid = Guid.Empty;
        private long m_lSrvKey = mc_nInvalidKey;

        private int m_nConnectionTimeoutMilliSeconds = -1;
        private bool m_bUseDefaultWebProxy = true;

        /// <summary>
        /// Construct a new Licensing Client Connection
        /// </summary>
        /// <param name="oServer">The server to connect to</param>
        /// <param name="strName">The name of the current process</param>
        /// <param name="nInstanceID">The Instance ID of the current process</param>
		public LicClientRemotingConn(LicServerInfo oServer, string strName, int nInstanceID) {
            m_oServerInfo = oServer;
            m_strName = strName;
            m_nInstanceID = nInstanceID;

            // The session ID is read on a thread-pool thread, and the constructor blocks on the
            // manual-reset event until that work item has stored it.
            string hostName = Dns.GetHostName();

            EventWaitHandle waitHandle = new EventWaitHandle(false, EventResetMode.ManualReset);
            int sessionID = 0;
            ThreadPool.QueueUserWorkItem(o => {
                sessionID = Process.GetCurrentProcess().SessionId;
                waitHandle.Set();
            });
            waitHandle.WaitOne();
            waitHandle.Close();

            // The key is host:session:0, with ":Merge" added on NT 6 or later. For example, host
            // PC1 in session 2 on Windows 10 gives "PC1:2:0:Merge".
            m_strHostName = string.Format("{0}:{1}:{2}", hostName, sessionID, 0);
            if (IsWindowsVistaOrAbove()) {
                m_strHostName += ":Merge";
            }
        }

        /// <summary>
        /// Release resources for the LicClientRemotingConn
        /// </summary>
        public void Dispose() {
            // The close request goes out only when a session key exists. Its failures are
            // swallowed so that Dispose can always reset the fields afterwards.
            if (m_lSrvKey != mc_nInvalidKey) {
                try {
                    this.Execute(ACLicInf.LicOperationEnum.eCloseSession);
                }
                catch {
                }
            }

            m_lSrvKey = mc_nInvalidKey;
            m_oServerBootGuid = Guid.Empty;
            m_oImp = null;
        }

        /// <summary>
        /// This is the identity sent with GetLicSrvKey. The clustered subclass overrides it.
        /// </summary>
        protected virtual string HostKey {
            get {
                return m_strHostName;
            }
        }
        
        internal static object DeserializeObject(byte[] byArr) {
            object obj = null;

            IFormatter oFormatter = new SoapFormatter();

            // The binder limits the types the formatter may create from server-supplied bytes.
            oFormatter.Binder = new AscentDeserializationBinder();

            System.IO.MemoryStream oMemStream = new System.IO.MemoryStream(byArr);

            try {
                obj = oFormatter.Deserialize(oMemStream);
            }
            catch (System.Exception e) {
                // The failure is logged and then rethrown unchanged. The memory stream is closed
                // in every case.
                CaptureLog oLog = new CaptureLog();

                oLog.LogError("",
                             0,
                             0,
                             0,
                             0,
                             0,
                             e.Message,
                             e.StackTrace,
                             "");
				throw;
			}
            finally {
                oMemStream.Close();
            }

            return obj;
        }
        /// <summary>
        /// Check the current connection to see if it has gone stale
        /// </summary>
        public bool IsInvalid() {
            // Any of the three missing pieces marks the connection as stale.
            return (null == m_oImp)
                || (mc_nInvalidKey == m_lSrvKey)
                || (0 == m_oServerBootGuid.CompareTo(Guid.Empty));
        }

        /// <summary>
        /// The A3E Boot Identifier
        /// </summary>
        public string ServerBootGuid {
            get {
                return m_oServerBootGuid.ToString();
            }
        }

        /// <summary>
        /// The connection timeout interval in milliseconds
        /// </summary>
        public int ConnectionTimeoutMilliSeconds {
            get {
                return m_nConnectionTimeoutMilliSeconds;
            }
            set {
                m_nConnectionTimeoutMilliSeconds = value;
            }
        }

        /// <summary>
        /// A flag indicating whether to use the default Web Proxy in .NET
        /// </summary>
        public bool UseDefaultWebProxy {
            get {
                return m_bUseDefaultWebProxy;
            }
            set {
                m_bUseDefaultWebProxy = value;
            }
        }

        /// <summary>
        /// Check the server connection by 'pinging' it and returning its A3E Boot Identifier
        /// </summary>
        /// <returns>A3E Boot Identifier</returns>
        public Guid Ping() {
            if (null == m_oImp) {
                ConnectToRemoting();
            }
            System.DateTime dtm = System.DateTime.Now;

            try {
                Guid oServerBootID = m_oImp.Ping();
                
                // If a boot GUID is already known and the server now reports a different one, the
                // server has restarted and this session key no longer applies, so ServerRestarted
                // is thrown.
                if (0 != m_oServerBootGuid.CompareTo(Guid.Empty)
                    && 0 != m_oServerBootGuid.CompareTo(oServerBootID)) {
                    throw new LicClientException(this, ACLicImpErrEnumTag.eLicImp_ServerRestarted);
                }
                return oServerBootID;
            }
            catch (Exception) {
                System.TimeSpan span = System.DateTime.Now.Subtract(dtm);
                throw;
            }
        }

        /// <summary>
        /// Connect to the underlying license host
        /// </summary>
		public void Connect() {
            // Dispose runs first, so reconnecting closes any earlier session and clears its key
            // before a new proxy is created.
            Dispose();
            ConnectToRemoting();
            try {
				GetLicServerConnHandle();

                // A positive instance ID requires the scalable license. Zero or a negative value
                // skips this check.
                if (m_nInstanceID > 0) {
                    if (!this.CheckLicense(ACLicTypeEnumTag.eLicenseScalable)) {
                        throw new LicClientException(this, ACLicImpErrEnumTag.eLicImp_ScalabilityLicenseRequired);
                    }
                }
            }
            catch {
                // On any failure the new session is closed and cleared before the exception
                // propagates, which leaves IsInvalid true.
                this.Dispose();
                throw;
            }
        }

        /// <summary>
        /// Gets the Server Name
        /// </summary>
        public string ServerName {
            get {
                return m_oServerInfo.Name;
            }
        }

        /// <summary>
        /// Execute a license operation on the licensing server
        /// </summary>
        /// <param name="eOperation">The `Operation Enum</param>
        /// <returns>The `Operation result</returns>
        public object Execute(LicOperationEnum eOperation) {
            return Execute(eOperation, null);
        }

        /// <summary>
        /// Execute a license operation on the licensing server
        /// </summary>
        /// <param name="eOperation">The `Operation Enum</param>
        /// <returns>The `Operation result</returns>
        public object Execute(LicOperationEnum eOperation, object[] oArgArray) {
            object[] oRefArgArray = null;
            return Execute(eOperation, oArgArray, ref oRefArgArray);
        }
        
        /// <summary>
        /// Execute a license operation on the licensing server
        /// </summary>
        /// <param name="eOperation">The `Operation Enum</param>
        /// <returns>The `Operation result</returns>
        public object Execute(LicOperationEnum eOperation, object[] oArgArray, ref object[] oRefArgArray) {
            using (KdbLog oLog = new KdbLog()) {
                oLog.Log("Execute " + eOperation + " on server " + m_oServerInfo.Name);

                DateTime dtm = DateTime.Now;
                try {
                    object oResult = null;

                    // oResult and oRefArgArray are filled by the server call. Callers read their
                    // ref results from oRefArgArray, as the clustered request does with element 0.
                    byte[] exception = m_oImp.Execute(m_lSrvKey, m_oServerBootGuid, eOperation, oArgArray, ref oResult, ref oRefArgArray);

                    if (exception != null) {
                        // The returned bytes are expected to hold a LicSrvException. The binder
                        // rejects unexpected types during deserialization.
                        LicSrvException oException = (LicSrvException)DeserializeObject(exception);
                        throw oException;
                    }
                    return oResult;
                }
                catch (Exception oException) {
                    System.TimeSpan span = System.DateTime.Now.Subtract(dtm);
                    oLog.Log("Connection to " + m_oServerInfo.Name + " failed. " + oException.Message);
                    throw;
                }
            }
        }
        private void ConnectToRemoting() {
            if (!UseDefaultWebProxy) {
                // This assignment changes the process-wide default proxy, not just this
                // connection's.
                WebRequest.DefaultWebProxy = null;
            }

            String oTargetURI = String.Format("http://{0}:{1}/LicInterface", m_oServerInfo.Name, m_oServerInfo.PortNumber);

            m_oImp = (ILicInterface)RemotingServices.Connect(typeof(ILicInterface), oTargetURI);

            try {
                System.Collections.IDictionary oDict
                    = ChannelServices.GetChannelSinkProperties(m_oImp);

                // The timeout is set on the channel sink of this proxy. Its default of -1 is
                // passed as is unless a caller changes ConnectionTimeoutMilliSeconds.
                oDict["timeout"] = ConnectionTimeoutMilliSeconds;
            }
            catch (System.NotSupportedException) {
                // Mono's remoting cannot set sink properties; the channel's own timeout applies there.
            }
            catch (System.Exception oException) {
                // Any other failure is converted through ThrowLicClientException into a client or
                // pass-through server exception.
                LicClientException.ThrowLicClientException(this, oException);
            }
        }

        private void GetLicServerConnHandle() {
            using (KdbLog oLog = new KdbLog()) {
                byte[] exception = null;
                DateTime dtm = DateTime.Now;

                try {
                    oLog.Log("Connecting to " + m_oServerInfo.Name + " with timeout=" + m_nConnectionTimeoutMilliSeconds + " ms");
                    // m_lSrvKey and m_oServerBootGuid are filled by reference here, and the
                    // success line is logged before the returned exception bytes are checked.
                    exception = m_oImp.GetLicSrvKey(HostKey, m_strName, ref m_lSrvKey, ref m_oServerBootGuid);
                    oLog.Log("Connected to " + m_oServerInfo.Name + ", " + m_oServerBootGuid.ToString() + "[" + m_lSrvKey + "]");

                    if (exception != null) {
                        LicSrvException oException = (LicSrvException)DeserializeObject(exception);
                        throw oException;
                    }
                }
                catch (Exception oException) {
                    TimeSpan span = System.DateTime.Now.Subtract(dtm);
                    oLog.Log("Connection to " + m_oServerInfo.Name + " failed. " + oException.Message);
                    throw;
                }
            }
        }

        private bool CheckLicense(Galtarix.ACLicDefsLib.ACLicTypeEnumTag eLicense) {
            try {
                int iStartingPoint = 0;
                int iLicense = (int)eLicense;

                // The arguments are the license type as an int and a starting point of 0.
                object[] oArgArray = new object[2] { iLicense, iStartingPoint };
                object[] oRefArgArray = null;

                this.Execute(LicOperationEnum.eIsLic, oArgArray, ref oRefArgArray);

                return true;
            }
            catch (Galtarix.RENLETEC.ACLicSrv.LicSrvException e) {
                int errorCode = e.Error;

                // Only "not found" and "not applicable" count as the license being absent. Any
                // other server error, and any non-server exception, propagates to the caller.
                if (errorCode == (int)ACLicImpErrEnumTag.eLicImp_LicenseNotFound /**LIC_NOT_FOUND*/
                    || errorCode == (int)ACLicImpErrEnumTag.eLicImp_LicNotApplicable/**LIC_NOT_APPLICABLE*/) {
                    return false;
                }
                else {
                    throw;
                }
            }
        }

        private bool IsWindowsVistaOrAbove() {
            return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
        }
	}

    /// <summary>
    /// Replaces the per-session host key with one that ends in the cluster ID.
    /// </summary>
    internal class LicClientClusteredRemotingConn : LicClientRemotingConn {
        private string clusteredHostKey;

        internal LicClientClusteredRemotingConn(LicServerInfo server, string name, int instanceID, string clusterID)
                : base(server, name, instanceID) {
            // The cluster ID must be non-empty and colon-free, because it becomes the last
            // colon-separated field of the key.
            if (string.IsNullOrEmpty(clusterID) || clusterID.Contains(":")) {
                throw new ArgumentException("Cluster ID cannot be empty or contain ':'.", "clusterID");
            }

            // The session and thread fields are fixed at 0, and the machine name is used instead
            // of the DNS host name. For example, machine PC1 with cluster C7 gives
            // "PC1:0:0:Merge:C7" on NT 6 or later, and "PC1:0:0::C7" otherwise.
            this.clusteredHostKey = string.Format("{0}:{1}:{2}:{3}:{4}",
                    Environment.MachineName, /* SessionID */ 0, /* ThreadID */ 0,
                    IsWindowsVistaOrAbove() ? "Merge" : "", clusterID);
        }

        protected override string HostKey {
            get {
                return this.clusteredHostKey;
            }
        }

        private static bool IsWindowsVistaOrAbove() {
            return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version.Major >= 6;
        }
    }
}
