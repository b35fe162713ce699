using System;
using System.Runtime.InteropServices;
using Galtarix.ACLicDefsLib;

namespace Galtarix.RENLETEC.ACLicClnt {
    [ComVisible(true)]
    [Guid("89AAADB7-D45F-4717-A867-E90C07BCA95E")]
    public interface ILicClientConnection {
        /*! \if misc_doc
         * Hnadle local server, initialize license client connection for local or remote servers.
         *
         * \param	strName - The name of the client.
         * 
         * \sa			
         \endif
        */
        void InitWithName(string strName);

        /// <summary>
        /// Obtains the local server name from the registry and calls InitWithName to initialize the client license list.
        /// </summary>
        void Init();

        /// <summary>
        /// Maximum number of retries to attempt each time the Licensing Server is contacted. Set this property to any value from 1 to 10, indicating the number of attempts to make on each access.
        /// </summary>
        /// <remarks>NB - If MaxRetries is set high enough to go through multiple servers, then the each retry will advance to the next server in the list in round-robin fashion</remarks>
        int MaxRetries {
            get;set;
        }

        /// <summary>
        /// Determines whether the calling method will attempt to retry connecting to the Licensing Server if a method fails when called. Set this property to true to enable retrying, and to false to disable retrying.
        /// </summary>
        bool Retry {
            get;
            set;
        }

        /*! \if misc_doc
        * Returns the server date and time. 
        *
        * \sa			
        \endif
       */
        DateTime GetServerDate();

        /*! \if misc_doc
        * The ping verifies the connection and server status.  
        *
        * \sa			
        \endif
       */
        void Ping();

        /*! \if misc_doc
        * Returns Ascent version format is 20000 for 2.0.0.0
        *
        * \sa 		
        \endif
        */
        int GetVersion();

        /*! \if misc_doc
        * Gets the Ascent serial number. 
        *
        * \sa			
        \endif
        */
        int GetAscentSerialNumber();

        /*! \if misc_doc
        * Gets the string representation of the Ascent serial number. 
        *
        * \sa			
        \endif
        */
        string GetDisplayAscentSerialNumber();
      
        bool IsEvaluationMode();

        /*! \if misc_doc
        * Requests a specified feature license and returns a challenge.
        *
        * \sa			
        \endif
        */
        void RequestFeatureLicense(int nLicenseID, ref int nChallenge);
      
        /*! \if misc_doc
        * Checks for specified feature and returns a challenge.
        *
        * \sa			
        \endif
        */
        void CheckFeatureLicense(int nLicenseID, ref int nChallenge);

        /*! \if misc_doc
        * Returns the specified feature license.
        *
        * \sa 		
        \endif
        */
        void ReleaseFeatureLicense(int nLicenseID);

        /*! \if misc_doc
        * Uses volume license, returns challenge.
        *
        * \sa			
        \endif
        */
        int UseVolumeLicense(int nLicenseID, int nUnits, ref int nChallenge);
        
        /*! \if misc_doc
        * Activates the license using specified code.
        *
        * \param strCode - Specified validation value.
        * 
        *  \sa 			
        \endif
        */
        void Activate(string strCode);

        /*! \if misc_doc
        * Gets the number of licenses in local license set.
        *
        * \returns Number of licenses.
        * 
        *  \sa			
        \endif
        */
        int GetLicenseCount();

        /*! \if misc_doc
        * Gets the ACLicClnt Licence Client Info object from the License ID.
        *
        * \param nLicenseID - License ID.
        * \returns	LicClientInfo.
        * 
        *  \sa 			
        \endif
        */
        LicClientInfo GetLicenseInfoFromID(int nLicenseID);

        /*! \if misc_doc
        * Gets the ACLicClnt License Client object from the License ID.
        *
        * \param nIndex - Index value.
        * \returns	LicClientInfo.
        * 
        *  \sa 			
        \endif
        */
        LicClientInfo GetLicenseInfoFromIndex(int nIndex);

        /*! \if misc_doc
        * Assigns friendly name to the library.
        *
        * \param nLicenseID - Specified license ID.
        * \param strName - Friendly name, up to 31 characters.
        * 
        *  \sa 			
        \endif
        */
        void SetLicenseName(int nLicenseID, string strName);

        /*! \if misc_doc
        * Checks for faults on remote licensing server, throw exception if error occured.
        *
        * \sa 			
        \endif
       */
        void CheckForBackgroundException();

        /*! \if misc_doc
        * Gets license the expiration message of the license nearest to expiring  
        *
        * \sa 		
        \endif
        */
        string GetExpireSoonWarning();

        /*! \if misc_doc
        * Dispose of LicClientConnection for concrete license client.
        *
        * \sa 			
        \endif
        */
        void ClientDispose();

        /*! \if misc_doc
        * Pass in the Central site GUID to be used to check out the features on the specified remote site.
        *
        * \sa 	
        \endif
        */
        void RemoteCheckOutFeature(string strClientSiteGuid, string strCentralSiteGuid, int nLicenseID, int nUnits, ref int nChallenge);

        /*! \if misc_doc
        * Frees all features on this remote machine.
        *
        * \sa 		
        \endif
        */
        void RemoteCheckInFeatures(string strClientSiteGuid, string strCentralSiteGuid);

        /*! \if misc_doc
        * Get remote activation code for remote site.
        *
        * \sa 	
        \endif
        */
        string GetRemoteActivationCode(string strClientSiteGuid, string strCentralSiteGuid, ref int nChallenge);
        
        /*! \if misc_doc
        * 	Set remote activation code.
        *
        * \sa 
        \endif
        */
        void SetRemoteActivationCode(string strCode, int nClientChallenge, int nClientResponse);

        /*! \if misc_doc
        * Updates remote client information.
        *
        * \sa 
        \endif
        */
        void SetRemoteClientInfo(string strClientSiteGuid, string strClientSiteName, string strCentralSiteGuid);

        /*! \if misc_doc
        * Gets number of remote clients.
        *
        * \sa 
        \endif
        */
        int GetRemoteClientCount();

        /*! \if misc_doc
        * Gets remote client information.
        *
        * \sa 
        \endif
        */
        void GetRemoteClientInfo(int nClientIndex, ref string strClientSiteGuid, ref string strClientSiteName, ref string strCentralSiteGuid);

        /*! \if misc_doc
        * Gets remote client license version.
        *
        * \sa 
        \endif
        */
        int GetRemoteClientVersion(string strClientSiteGuid, string strCentralSiteGuid);

        /*! \if misc_doc
        * Gets number of features checked out on remote client.
        *
        * \sa 
        \endif
        */
        int GetRemoteClientFeatureCount(string strClientSiteGuid, string strCentralSiteGuid);

        /*! \if misc_doc
        * Gets specific feature checked out on remote client.
        *
        * \sa 
        \endif
        */
        void GetRemoteClientFeature(
            string strClientSiteGuid, string strCentralSiteGuid, int nFeatureIndex, ref int nLicenseID, ref int nUnits);

        /*! \if misc_doc
        * Returns the current volume activation code.
        *
        * \sa 
        \endif
        */
        string GetCurrentVolumeActivation(ref int nChallenge);

        /*! \if misc_doc
        * Sets the volume activation code.
        *
        * \sa 
        \endif
        */
        void SetVolumeActivation(string strCode, int nClientChallenge, int nClientResponse);

        /*! \if misc_doc
        * Returns the last activation code received. This is used with IT customers to determine success of their 
        * volume activation request
        *
        * \sa 
        \endif
        */
        string GetLastVolumeActivation();
        
        /*! \if misc_doc
        * Returns the last activation code received. This is used with IT customers to determine success of their 
        * volume activation request
        *
        * \sa 
        \endif
        */
        string UseVolumeActivations(string strOldCode, string strNewCode, ref int nChallenge);

        string GetCurrentRemoteSiteGuid(ref int nChallenge);

        /*! \if misc_doc
        * Gets Ascent Serial number, which is a string that corresponds to a numeric value, with the last character 
        * a letter as a check character Note that all licensed products from the server are included in the Serial Number.
        *
        * \sa 
        \endif
        */
        string GetRealDisplayAscentSerialNumber();
        int GetActivationChecksum();
        int GetLastUnlockCode();

        // ----------- added for setting up the Remote and Central Site features ---------
        /*! \if misc_doc

        \param strCentralSiteGuid - Guid for Central Site.
        \param strFeatures - Remote Site Features xml string.
        \param strFirstFailedRemoteSiteGuid - A null returns for success. Otherwise strFeatures element with +first failed Remote Guid + cancel all.
        
        * Pass in the Guid for the central site, Remote Site Features xml string.
        * 
        * strFirstFailedRemoteSiteGuid - A null returns for success. Otherwise
        * the strFeatures element pertaining to the first failed Remote Site is returned with the error attribute and 
        * the cancel attribute set to true.
        * 
        *	\sa 
        \endif
        */
        void SetAllRemoteSitesFeatures(
            string strCentralSiteGuid,
            string strFeatures, 
            ref string strFirstFailedRemoteSiteGuid,
            ref int lChallenge);

        string GetCurrentCentralSiteGuid(ref int nChallenge);

        /*! \if misc_doc

        * Pass in the Central site Guid and the Remote Site Guid and a string containing
        * volume limits to be imposed on the Remote Site. The string is an xml string of the form
        * 
        * <serial_file> 
        *   <limits>
        *       <VOLUME value="VolumdId1" addable_unit="n"/>
        *       <VOLUME value="VolumdId2" addable_unit="n"/> 
        *   </limits>
        * </serial_file>
        * 
        * Note that any future unlock code received from Activator will override data set with this
        * function
        * 
        *	\sa 
        \endif
        */
        void SetVolumeLimits(
            string strCentralSiteGuid,
            string strRemoteSiteGuid,
            string strLimits);

        int UseVolumeLicenseWithRollover( 
            int nLicenseID,
            int nUnits,
            ref int nRolloverID,
            ref int nRolloverUnits,
            ref int nChallenge );

        bool HasFeatureLicense(int nLicenseID);

        string GetSystemLicenseName(int nLicenseID);

        /// <summary>
        /// Whether the server has a specific license available for deployment.
        /// </summary>
        /// <remarks>Semantically equivalent to <see cref="GetLicenseInfoFromID(int)"/>.
        /// This method should be used if the return value of GetLicenseInfoFromID is not used to save time.</remarks>
        /// <param name="nLicenseID">The id of the license to retrieve information about.</param>
        bool HasLicense(int nLicenseID);

        /// <summary>
        /// Controls whether the calling process will register a unique or generic instance for concurrent license use.
        /// </summary>
        int InstanceID {get;set;}

        /// <summary>
        /// the Machine ID for the Site
        /// </summary>
        string GetMachineID();

        /// <summary>
        /// The Product code for the lowest version license in the Ascent set
        /// </summary>
        string GetProductCode();

        bool HasLicenseInACConfig(int nLicenseID);

        string[] GetHosts();
    }
}
