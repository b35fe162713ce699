using Galtarix.RENLETEC.Xml;
using Galtarix.ACConfiguration;
using System.Collections;


namespace Galtarix.RENLETEC.ACLicClnt{
    /********************************************************************/
    /*! \if classdef
	 *  \class LicServerInfoList
	 *               
	 *  \brief This class encapsulates multiple LicServerInfo objects, allowing retries on failure
	 * 
	 */
    /********************************************************************/
    internal class LicServerInfoList {
        private const int cm_nTimeDuration = 10;

        private const string cm_strServicesNode = "Services";
        private const string cm_strServiceNode = "Service";
        private const string cm_strLicensingNode = "Licensing";
        private const string cm_strHostAttribute = "Host";
        private const string cm_strPortAttribute = "Port";
        private const string cm_strEnterpriseAttribute = "Enterprise";
        private const string cm_strKeyAttribute = "Key";
        private const string cm_strLicensingServiceKeyValue = "Licensing\\Licensing Service";
        private const string cm_strServerTimeoutAttribute = "ServerTimeout";
        private const string cm_strTotalTimeoutSecondsAttribute = "TotalTimeoutSeconds";

        private const string cm_strAciServerNode = "ACIServer";
        private const string cm_strRemoteSiteAttribute = "RemoteSite";

        private const string cm_strUseDefaultWebProxyAttribute = "UseDefaultWebProxy";

        private ArrayList m_oArrayList;
        private ACConfig m_oConfigInfo;
        private System.DateTime m_dtmLastCheck;
        private bool m_bAcisRemoteSite;

        private int m_nDelaySecondsOnCurrentServer = 30;
        private int m_nTotalTimeoutSeconds = 300;

        private bool m_bUseDefaultWebProxy = true;

        /********************************************************************/
        /*! \if funcdef
		 * Constructor.
		 *  
		 *	\param None.
		 *
		 *  \return None.
		 *  
		 *  \sa 
		 * 
		 \endif
		 */
        /********************************************************************/
        public LicServerInfoList() {
            m_oArrayList = ArrayList.Synchronized(new ArrayList());
        }


        /********************************************************************/
        /*! \if funcdef
		 * initializes the server list from config info
		 *  
		 *	\param None.
		 *
		 *  \return None.
		 *  
		 *  \sa 
		 * 
		 \endif
		 */
        /********************************************************************/
        protected void InitServerList() {
            if (GetACConfig().IsChanged()) {
                DataElement xdeAscentConfig = GetACConfigRoot();

                DataElement deRemotingAttr = xdeAscentConfig.FindChildElementByName(cm_strAciServerNode);

                if (deRemotingAttr != null) {
                    m_bAcisRemoteSite = deRemotingAttr.GetBooleanAttribute(cm_strRemoteSiteAttribute, false);
                }

                ArrayList oArrayList = new ArrayList();

                int nDelaySecondsOnCurrentServer = m_nDelaySecondsOnCurrentServer;
                int nTotalTimeoutSeconds = m_nTotalTimeoutSeconds;
                bool nUseDefaultWebProxy = false;

                DataElement xdeLicensing = GetLicensingElement(xdeAscentConfig);

                if (xdeLicensing != null) {
                    nDelaySecondsOnCurrentServer = xdeLicensing.GetIntAttribute(cm_strServerTimeoutAttribute, nDelaySecondsOnCurrentServer);
                    nTotalTimeoutSeconds = xdeLicensing.GetIntAttribute(cm_strTotalTimeoutSecondsAttribute, nTotalTimeoutSeconds);
                    nUseDefaultWebProxy = xdeLicensing.GetBooleanAttribute(cm_strUseDefaultWebProxyAttribute, nUseDefaultWebProxy);

                    oArrayList.Clear();
                    IEnumerator eltEnum = xdeLicensing.FindChildElementsByName(cm_strServiceNode , true);

                    for( ; eltEnum.MoveNext(); ) {
                        DataElement xdeElt = (DataElement) eltEnum.Current;

                        if (xdeElt.GetStringAttribute(cm_strKeyAttribute) == cm_strLicensingServiceKeyValue) {
                            bool bEnterprise = oArrayList.Count == 0;
                            bool bBackup = 0 != oArrayList.Count && m_bAcisRemoteSite;

                            LicServerInfo serverInfo = new LicServerInfo(xdeElt.GetStringAttribute(cm_strHostAttribute),
                                                                            xdeElt.GetIntAttribute(cm_strPortAttribute), 
                                                                            xdeElt.GetBooleanAttribute(cm_strEnterpriseAttribute, false), bBackup);
                            oArrayList.Add(serverInfo);
                        }
                    }
                }

                lock(m_oArrayList.SyncRoot) {
                    m_oArrayList.Clear();
                    m_oArrayList.AddRange(oArrayList);
                    m_nDelaySecondsOnCurrentServer = nDelaySecondsOnCurrentServer;
                    m_nTotalTimeoutSeconds = nTotalTimeoutSeconds;
                    m_bUseDefaultWebProxy = nUseDefaultWebProxy;
                    m_dtmLastCheck = System.DateTime.Now;
                }
            }
        }

        /********************************************************************/
        /*! \if funcdef
		 * gets the second server in the list if there are more than one
		 *  
		 *	\param None.
		 *
		 *  \return LicServerInfo.
		 *  
		 *  \sa 
		 * 
		 \endif
		 */
        /********************************************************************/
        public LicServerInfo GetRemoteBackupServer() {
            CheckForUpdates();
            LicServerInfo serverInfo = null;

            lock(m_oArrayList.SyncRoot) {
                int nCount = m_oArrayList.Count;

                if (nCount > 1 ) {
                    serverInfo = (LicServerInfo) m_oArrayList[1];
                }
            }
            return serverInfo;
        }

        /********************************************************************/
        /*! \if funcdef
		* Returns the server entry from the list with the name supplied
		* 
		*	\param strServerName - Server name.
		*
		*  \return LicServerInfo
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public LicServerInfo GetServerByName(string strServerName) {
            try {
                lock(m_oArrayList.SyncRoot) {
                    foreach (LicServerInfo serverInfo in this) {
                        if( serverInfo.Name.ToUpper().Equals( strServerName.ToUpper() ) ) {
                            return serverInfo;
                        }
                    }
                }
            }
            catch {
            }

            return null;
        }

        /********************************************************************/
        /*! \if funcdef
		 * gets the first server in the list
		 *  
		 *	\param None.
		 *
		 *  \return LicServerInfo.
		 *  
		 *  \sa 
		 * 
		 \endif
		 */
        /********************************************************************/
        public LicServerInfo FirstServer() {
            CheckForUpdates();
            return (LicServerInfo) m_oArrayList[0];
        }

        /********************************************************************/
        /*! \if funcdef
		 * gets the server in the list that is after the one passed in
		 *  
		 *	\param oMatchServer - LicServerInfo.
		 *
		 *  \return LicServerInfo.
		 *  
		 *  \sa 
		 * 
		 \endif
		 */
        /********************************************************************/
        public LicServerInfo GetServerAfter(LicServerInfo oMatchServer) {
            lock(m_oArrayList.SyncRoot) {
                bool bFoundServer = false;

                foreach (LicServerInfo serverInfo in this) {
                    if (bFoundServer) {
                        return serverInfo;
                    }

                    if (oMatchServer.Matches(serverInfo)) {
                        bFoundServer = true;
                    }
                }
                return null;
            }
        }

        /********************************************************************/
        /*! \if funcdef
		* Gets the enumerator for the list
		* 
		*	\param None.
		*
		*  \return IEnumerator.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public IEnumerator GetEnumerator() {
            CheckForUpdates();
            return m_oArrayList.GetEnumerator();
        }

        private void CheckForUpdates() {
            System.TimeSpan tsSpan;

            tsSpan = System.DateTime.Now.Subtract(m_dtmLastCheck);

            if( tsSpan.TotalSeconds > cm_nTimeDuration ) {
                InitServerList();
            }

            if( m_oArrayList.Count == 0) {
                throw new LicClientException(this, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.eLicImp_NoLicenseServer);
            }

            // When clustered, the registry is auto-defined to two servers: server and backup references
            // If more than 2 servers, then not clustered, and the registry has likely been manually updated
            // Because the clustered architecture will do its own failover
            if (m_bAcisRemoteSite && m_oArrayList.Count > 2) {
                throw new LicClientException(this, Galtarix.ACLicDefsLib.ACLicImpErrEnumTag.eLicImp_NonClusteredConfig);
}
        }

        /********************************************************************/
        /*! \if funcdef
		* Gets the count of the servers in the list
		* 
		*	\param None.
		*
		*  \return int
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public int Count() {
            CheckForUpdates();
            return m_oArrayList.Count;
        }

        /********************************************************************/
        /*! \if funcdef
		* Gets the number of seconds to delay after a failed connect before 
		* retrying on a host
		*  
		*	\param None.
		*
		*  \return int.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public int DelaySecondsOnCurrentServer {
	        get {
                CheckForUpdates();
                return m_nDelaySecondsOnCurrentServer;
	        }
        }


        /********************************************************************/
        /*! \if funcdef
		* Gets the total number of seconds allowed while 
		* retrying on a host
		*  
		*	\param None.
		*
		*  \return int.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public int TotalTimeoutSeconds {
	        get {
                CheckForUpdates();
                return m_nTotalTimeoutSeconds;
	        }
        }

        /********************************************************************/
        /*! \if funcdef
		* Gets whether to use the Web Proxy.
		*  
		*	\param None.
		*
		*  \return bool.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
	    public bool UseDefaultWebProxy {
	        get {
                CheckForUpdates();
                return m_bUseDefaultWebProxy;
	        }
	    }

        /********************************************************************/
        /*! \if funcdef
		* Sets Enterprise Attribute for this server.
		*  
		*	\param strServerName - Server name.
		*	\param bEnterprise - Enterprise flag.
		*
		*  \return void.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public void SetEnterpriseAttribute(string strServerName, bool bEnterprise) {
            DataElement xdeAscentConfig = GetACConfigRoot();
            DataElement xdeLicensing = GetLicensingElement(xdeAscentConfig);

            DataElement deLicenseServer = GetLicenseServerElement(xdeLicensing, strServerName);

            deLicenseServer.SetBooleanAttribute(cm_strEnterpriseAttribute, bEnterprise);

            string strSerializedConfig = xdeAscentConfig.GetXmlString(true);
            
            GetACConfig().Write(strSerializedConfig);
            
            InitServerList();
        }

        /********************************************************************/
        /*! \if funcdef
		* Gets Enterprise Attribute for this server.
		*  
		*	\param strServerName - Server name.
		*
		*  \return bool.
		*  
		*  \sa 
		* 
		\endif
		*/
        /********************************************************************/
        public bool GetEnterpriseAttribute(string strServerName) {
            CheckForUpdates();
            
            bool bEnterprise = false;

            DataElement xdeAscentConfig = GetACConfigRoot();
            DataElement xdeLicensing = GetLicensingElement(xdeAscentConfig);
        
            DataElement deLicenseServer = GetLicenseServerElement(xdeLicensing, strServerName);

            if (deLicenseServer != null && !deLicenseServer.IsNull()) {
                bEnterprise = deLicenseServer.GetBooleanAttribute(cm_strEnterpriseAttribute, bEnterprise);
            }

            return bEnterprise;
        }

        private DataElement GetLicensingElement(DataElement oACConfigRoot) {
            DataElement xdeLicensing = null;

            DataElement xdeServices = oACConfigRoot.FindChildElementByName(cm_strServicesNode);

            if (xdeServices != null && !xdeServices.IsNull()) {
                xdeLicensing =  xdeServices.FindChildElementByName(cm_strLicensingNode);
            }

            return xdeLicensing;
        }

        private DataElement GetLicenseServerElement(DataElement oLicensingElement, string strServerName) {
            return oLicensingElement.FindChildElementByAttribute(cm_strServiceNode, cm_strHostAttribute, strServerName);
        }

        private DataElement GetACConfigRoot() {
            DataElement deConfig = new DataElement();
            deConfig.SetXmlString(GetACConfig().Read());
            return deConfig;
        }

        private ACConfig GetACConfig() {
            if (m_oConfigInfo == null) {
                m_oConfigInfo = new ACConfig();  
                m_oConfigInfo.Initialize("","");
            }

            return m_oConfigInfo;
        }
    }
}
