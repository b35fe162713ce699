namespace Galtarix.RENLETEC.ACLicClnt {
    /*! \if misc_doc
     *  \class LicClientClusteredConnection
     *  \brief This class establishes and maintains a clustered session with a licensing server and manages and disconnects the session when finished.
     * 
     *  This class differs from LicClientConnection in that when connecting to the licensing server, the 
     *  session is identified by the cluster ID for requesting clustered licenses.
     *  The client identity contains the cluster ID that allows the you to return and reclaim a clustered license by specifying the same cluster ID when connecting from a different machine.
     * 
     *  \sa		
     *  \endif
     */
    public class LicClientClusteredConnection : LicClientConnection {
        private string clusterID;

        /*! \if misc_doc
         * Constructor.
         *
         * \param clusterID - Cluster identifier.
         * 
         * \sa			
         \endif
        */
        public LicClientClusteredConnection(string clusterID) {
            this.clusterID = clusterID;
        }

        internal override LicClientRemotingConn CreateRemotingConnection(LicServerInfo serverInfo, string name, int instanceID) {
            return new LicClientClusteredRemotingConn(serverInfo, name, instanceID, clusterID);
        }

        /*! \if misc_doc
            * Checks for specified unclaimed clustered feature. If license is available, challenge is returned.
            *
            * \param nLicenseID - License ID.
            * \param nUnitsRequested - Number of units requested.
            * \param nChallenge - The feature challenge value that must equal the value in the license supplied by the Activator for the challenge. 
            * 
            * \sa			
            \endif
        */
        public void RequestClusteredFeatureLicenses(int nLicenseID, int nUnitsRequested, ref int nChallenge) {
            lock (this.ThreadLock) {
                InternalRequestClusteredFeatureLicenses(nLicenseID, nUnitsRequested, ref nChallenge);
            }
        }

        private void InternalRequestClusteredFeatureLicenses(int nLicenseID, int nUnitsRequested, ref int nChallenge) {
            object[] oArgArray = new object[3] { nLicenseID, nUnitsRequested, nChallenge };
            object[] oRefArgArray = null;

            this.Execute(
                ACLicInf.LicOperationEnum.eReqClusteredFtrLics,
                oArgArray,
                ref oRefArgArray);

            nChallenge = (int)oRefArgArray[0];
        }
    }
}
