namespace Galtarix.RENLETEC.ACLicClnt
{
    /// <summary>
    /// LicClientClusteredConnection is available for customers who have purchased Ascent Capture Clustered Scanning.
    /// You can request clustered feature licenses using this class.
    /// </summary>
    public class LicClientClusteredConnection : LicClientConnection
    {
        /// <summary>
        /// The cluster ID selects the shared clustered connection; the base class wires retries the
        /// same way as for the plain connection.
        /// </summary>
        public LicClientClusteredConnection(string clusterId)
            : base(clusterId)
        {
        }

        #region Clustered Licenses

        /// <summary>
        /// <p>Requests a clustered feature license.</p>
        /// </summary>
        /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are specified by both their
        /// resource ID (<c>nLicenseID)</c> and their name. You can find all the resource IDs for Galtarix Capture and Galtarix Capture
        /// in the C API Library English-US online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
        /// <param name="nUnitsRequested">The number of units currently being requested.</param>
        /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
        public void RequestClusteredFeatureLicenses(int nLicenseID, int nUnitsRequested, ref int nChallenge)
        {
            try
            {
                ((CaptureLicClientClusteredConnection)m_oLicenseClient).RequestClusteredFeatureLicenses(nLicenseID,
                                                                             (long)nUnitsRequested,
                                                                             ref nChallenge);
            }
            catch (Galtarix.SAL.Client.SALicClientException exception)
            {
                //Bypass zero capacity exception when requestedunits = 0
                if ((nUnitsRequested != 0) || (exception.Error != (int)Galtarix.SAL.Client.Constants.SALicErrorCodes.SAL_ERR_NO_CLUSTER_COUNTS))
                    throw;
            }
        }

        /// <summary>
        /// <p>Requests a clustered equivalent feature license.</p>
        /// </summary>
        /// <param name="nLicenseID">The resource ID of the license to be requested. Licenses are specified by both their
        /// resource ID (<c>nLicenseID)</c> and their name. You can find all the resource IDs for Galtarix Capture and Galtarix Capture
        /// in the C API Library English-US online help under Galtarix Capture License Server API &gt; Feature Licenses.</param>
        /// <param name="nUnitsRequested">The number of units currently being requested.</param>
        /// <param name="nChallenge">An integer representing a response to an authentication challenge.</param>
        public void RequestClusteredEquivalentFeatureLicenses(int nLicenseID, int nUnitsRequested, ref int nChallenge)
        {
            ((CaptureLicClientClusteredConnection)m_oLicenseClient).RequestClusteredEquivalentFeatureLicenses(nLicenseID,
                                                                                     (long)nUnitsRequested,
                                                                                     ref nChallenge);
        }

        #endregion
    }

}
