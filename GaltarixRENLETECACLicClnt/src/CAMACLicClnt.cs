using System;
using System.Runtime.InteropServices;
using Galtarix.RENLETEC.LicClnt;
using Galtarix.RENLETEC.ACLicSrv;
using Ascent.Logger;
using System.Diagnostics.CodeAnalysis;
using Galtarix.RENLETEC.ACConfig;
using Galtarix.RENLETEC.RENLETECFrameworkAPI;

namespace Galtarix.RENLETEC.ACLicClnt
{	/// <summary>
	/// This interface provides the foundation for Ascent Capture License Client objects.
	/// 
	/// The Ascent Capture solution utilizes license counters and limits to enforce license conditions.
	/// Licensable features are defined as either individual features (modules, workstations, etc),
	/// volume-limited by absolute total (total number of pages, etc), or 
	/// volume-limited by a periodic quantity (pages per month, ect).
	/// 
	/// In order for Ascent Capture to utilize a license and its underlying resources, a client 
	/// must first obtain the license. Once the license has been obtained, certain rules apply 
	/// to the use of the license, depending on whether or not the liscense is considered a 
	/// <i>volume</i> license or a <i>feature</i> license.
	/// 
	/// Volume licenses are typically defined as a license that has a limited number of allowable 
	/// units, such as total pages or pages per month.
	/// 
	/// Feature licenses are typically defined as a license that has no units, but may have a limited
	/// number of "seats", basically indicating how many instances the feature (or application) may be 
	/// active at any given time.
	/// 
	/// Licenses must be checked out via a request call by an application. The server will examine the
	/// details of the license to determine the overall rule parameters by which the license may be used,
	/// and then either grant the appropriate reference or indicate that the license (or an appropriate
	/// number of units) is not available.
	/// 
	/// For Volume-based licensing, each call to request the license will deduct the units requested 
	/// from the central summary for that license (or if the license is considered activated, from the 
	/// activation information). The license allocation will not be increased until a 'return license'
	/// call is made, or a reset has been issued, and then only to the level that was reached as a result
	/// of the full return action (so if there are 10000 pages allocated to an incomplete job while no 
	/// other jobs are running, the remaining pages will not be accessed again until the job is complete).
	/// 
	/// For Feature-based licensing, each request call will deduct a license unit from the total quantity
	/// of the feature, and a return call to release that specific license reference will increase the total
	/// back to the level that was reached as a result of the release action.
	/// 
	/// To resolve the issue of licenses being held indefinitely due to an application crash or other 
	/// situation wherein the license is not released in an orderly fashion or the license belongs to a 
	/// client + process that continues to run, each license level reference is monitored by the licensing
	/// server and, if the application is not actively checking that the license is still in use, the 
	/// license will be forcibly removed from the reference count and the license level will be restored.
	/// This client calls the a ping function that performs the reference update, so it is imperative that
	/// the thread containing the object instance implementing this interface is not terminated while the 
	/// license object is still in use.
	/// </summary>
	[ComVisible(true)]	// we must mark this as visible for interop208 to allow the object's methods
						// to be successfully stubbed.
    [Guid("89AAADB7-D45F-4717-A867-E90C07BCA95E")]
	public interface ILicClientConnection : IDisposable 
	{
		/// <summary>
		/// Initialize the client object given the connection string.
		/// </summary>
		/// <param name="strName">The name of the license client connection.</param>
		void InitWithName(string strName);
		/// <summary>
		/// Initialize the client object given the connection string.
		/// </summary>
		[Obsolete("Use InitWithName instead")]
		void Init();
		/// <summary>
		/// Access and Modification method for setting the maximum number of times a transaction
		/// with a server will be retried on failure.
		/// </summary>
		int MaxRetries{ get; set; }
		/// <summary>
		/// Access and Modification method for setting whether or not the client object will attempt 
		/// to reestablish a failed connection on its own.
		/// </summary>
		bool Retry{ get; set; }
		/// <summary>
		/// Gets the date the server thinks it is.
		/// </summary>
		/// <returns>Returns a variant DATE containing the date information.</returns>
		DateTime GetServerDate();
		/// <summary>
		/// This method serves two purposes. First, if a check is done against the
		/// server and we are connected, this method can be called repeatedly to make
		/// sure that we stay connected. This lets the server know that this module has
		/// not crashed and so its licenses can persist. Second, if a link exists but
		/// a module crashed and came back up, this can be called to clean up dead
		/// links. Currently this function throws the Ascent error value that is some
		/// representation of -1.
		/// </summary>
		void Ping();
		/// <summary>
		/// Public for dispatch interface only.  This function returns a value the corresponds to the
		/// current version of this object.  This value is used to compare versions between client
		/// components of a different version to the server models.  Thus, this value must be sufficiently
		/// descriptive (major and minor versions).  Currently this function returns the Ascent versioning 
		/// system value.
		/// </summary>
		/// <returns>Integer value that represents the version of this object.</returns>
		int GetVersion();
		/// <summary>
		/// Gets the server serial number as stored in the database. This number varies 
		/// between Dongle, Volume and Demo server types.
		/// </summary>
		int GetAscentSerialNumber();
		/// <summary>
		/// Gets a displayable server serial number. For Ascent, this string is the only
		/// number displayed in the Product Activation dialog. The string is only displayable
		/// for Demo serial numbers (11xx), (but its only used by Ascent 6.0ad/3.1.8s).
		/// </summary>
		string GetDisplayAscentSerialNumber();
		/// <summary>
		/// Retrieves the eval mode is number of days (or if 0, licenses gone) from the server.
		/// </summary>
		/// <returns>Returns true if server evaluation licenses still exist.</returns>
		bool IsEvaluationMode();
		/// <summary>
		/// This function is for requesting a feature license.
		/// This request will cause an acknowledgement response to be returned by the
		/// server if the license is not available and return successfully w/o a
		/// challenge response number if the license is available.
		/// For a volume license processing, the call to the server will cause a request
		/// for licenses to be performed rather than a check. If licenses exist for
		/// the period of the code, then the license request will succeed and return
		/// as normal, but if the license is not available the a NOLICENSE will
		/// be returned instead.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		/// <param name="nChallenge">Challenge value that was used during request.  This value is returned and this value should be used
		/// when releasing the feature.</param>
		void RequestFeatureLicense(int nLicenseID, ref int nChallenge);
		/// <summary>
		/// This function is for checking a feature license.
		/// When the server gets this request for a feature license ID
		/// it will return an error if that license limit is reached,
		/// or return a challenge number if the license is available.
		/// For a volume license processing, the call to the server will cause a request
		/// for licenses to be performed rather than a check.  If licenses exist for
		/// the period of the code, then the license request will succeed and return
		/// as normal, but if the license is not available the a NOLICENSE will
		/// be returned instead.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		/// <param name="nChallenge">Challenge value</param>
		void CheckFeatureLicense(int nLicenseID, ref int nChallenge);
		/// <summary>
		/// This function is for releasing a feature license.
		/// When the server gets this request for a feature license ID
		/// it will release one license of that type.  For a volume license
		/// processing, the call to the server will cause the volume request
		/// for licenses is simply returned with no effect.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		void ReleaseFeatureLicense(int nLicenseID);
		/// <summary>
		/// This funtion is for using a volume license unit.
		/// When the server gets this request for a volume license ID
		/// it will return an error if that license limit is reached, or
		/// it will simply increase the license usage by the number of units
		/// requested.  For a feature license processing, the call to the
		/// server will cause a feature request for licenses is simply
		/// returned with no effect.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		/// <param name="nUnits">Units deducted when checking out license.</param>
		/// <param name="nChallenge">Challenge value</param>
		int UseVolumeLicense(int nLicenseID, int nUnits, ref int nChallenge);
		/// <summary>
		/// This funtion is used to associate an activation code with this license consumer.
		/// Using codes, we can support various levels of functionality and, additionally, 
		/// various periods of activation. When completely activated, we will no longer 
		/// access the dongle, so additional contact will be required every time a license
		/// is returned or requested in ACAD.
		/// </summary>
		/// <param name="strCode">The code obtained from executing the ACActivatior command.</param>
		void Activate(string strCode);
		/// <summary>
		/// Retrieve the number of licenses available from the server.
		/// </summary>
		/// <returns>Returns number of licenses available</returns>
		int GetLicenseCount();
		/// <summary>
		/// Retrieves one license from the server list of licenses based on the Id given.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		LicClientInfo GetLicenseInfoFromID(int nLicenseID);
		/// <summary>
		/// Retrieves the nIndex-th license from the server list of licenses.
		/// </summary>
		/// <param name="nIndex">Index of the license we are accessing for info.  Only valid values are
		/// between 0 (zero) and the number returned by the GetLicenseCount() method-1.</param>
		LicClientInfo GetLicenseInfoFromIndex(int nIndex);
		/// <summary>
		/// Sets the name of a particular licensed relationship.
		/// </summary>
		/// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
		/// <param name="strName">Name of the relationship to set.</param>
		void SetLicenseName(int nLicenseID, string strName);
		/// <summary>
		/// This method is used to check for exceptions in background states and then raise 
		/// them in an appropriate fashion.
		/// </summary>
		void CheckForBackgroundException();
		/// <summary>
		/// This method is used to check for Warning in background states and then raise 
		/// them in an appropriate fashion.
		/// </summary>
		string GetExpireSoonWarning();
		/// <summary>
		/// Called by C++ calling client apps to work around garbage collection dispose issues with VC7+.
		/// </summary>
		void ClientDispose();
        /// <summary>
        /// Remote checkout names both the client site and its central site by string GUID,
        /// alongside the license ID, units and a ref challenge as in UseVolumeLicense. Both GUIDs
        /// identify the pair, so swapping them addresses a different relationship.
        /// </summary>
        void RemoteCheckOutFeature(string strClientSiteGuid, string strCentralSiteGuid, int nLicenseID, int nUnits, ref int nChallenge);
        /// <summary>
        /// This takes only the site pair and no license ID, so it acts on every feature checked out
        /// for that pair rather than one license.
        /// </summary>
        void RemoteCheckInFeatures(string strClientSiteGuid, string strCentralSiteGuid);
        /// <summary>
        /// The activation code is the return value, while the challenge is passed by ref so the
        /// server's value reaches the caller.
        /// </summary>
        string GetRemoteActivationCode(string strClientSiteGuid, string strCentralSiteGuid, ref int nChallenge);
        /// <summary>
        /// The client challenge and client response travel together, so a response is only
        /// meaningful with the challenge it answers. Passing a response from another exchange pairs
        /// the code with the wrong challenge.
        /// </summary>
        void SetRemoteActivationCode(string strCode, int nClientChallenge, int nClientResponse);
        /// <summary>
        /// This registers a display name against a client site GUID under a central site GUID. The
        /// GUID pair is the key used by the other remote calls.
        /// </summary>
        void SetRemoteClientInfo(string strClientSiteGuid, string strClientSiteName, string strCentralSiteGuid);
        /// <summary>
        /// This count bounds the index used by GetRemoteClientInfo. Read it again if remote clients
        /// may have been added since, instead of caching it across calls.
        /// </summary>
        int GetRemoteClientCount();
        /// <summary>
        /// Results come back through ref strings because the COM-visible interface returns several
        /// values per client. The index is meant to run from 0 to GetRemoteClientCount() minus 1,
        /// following the indexed-access convention of GetLicenseInfoFromIndex.
        /// </summary>
        void GetRemoteClientInfo(int nClientIndex, ref string strClientSiteGuid, ref string strClientSiteName, ref string strCentralSiteGuid);
        /// <summary>
        /// This returns an int version for one remote site pair, to be compared the same way as the
        /// value from GetVersion.
        /// </summary>
        int GetRemoteClientVersion(string strClientSiteGuid, string strCentralSiteGuid);
        /// <summary>
        /// This count bounds nFeatureIndex in GetRemoteClientFeature for the same client and
        /// central site GUIDs.
        /// </summary>
        int GetRemoteClientFeatureCount(string strClientSiteGuid, string strCentralSiteGuid);
        /// <summary>
        /// The license ID and units are filled through ref parameters. The feature index is meant
        /// to run from 0 to GetRemoteClientFeatureCount() minus 1 for the same site pair.
        /// </summary>
        void GetRemoteClientFeature(string strClientSiteGuid, string strCentralSiteGuid, int nFeatureIndex, ref int nLicenseID, ref int nUnits);
        /// <summary>
        /// The current volume activation code is returned as a string, with the challenge passed by
        /// ref.
        /// </summary>
        string GetCurrentVolumeActivation(ref int nChallenge);
		/// <summary>
		/// This uses the same code, challenge and response shape as SetRemoteActivationCode but for
		/// volume activation. Keep the two signatures in step so COM callers can treat them alike.
		/// </summary>
		void SetVolumeActivation(string strCode, int nClientChallenge, int nClientResponse);
        /// <summary>
        /// This takes no challenge, unlike GetCurrentVolumeActivation, so it reads the last code
        /// without the challenge exchange.
        /// </summary>
        string GetLastVolumeActivation();
        /// <summary>
        /// This takes both the old and the new volume activation code and returns a string, so the
        /// caller must keep the returned value rather than assuming either input is now current.
        /// The challenge is passed by ref so the server can hand back its own value.
        /// </summary>
        string UseVolumeActivations(string strOldCode, string strNewCode, ref int nChallenge);
        /// <summary>
        /// This returns this connection's remote site GUID, which is the value to pass as
        /// strClientSiteGuid to the remote calls. The challenge is passed by ref.
        /// </summary>
        string GetCurrentRemoteSiteGuid(ref int nChallenge);
        /// <summary>
        /// This function will simply retreive the true null terminated string for the serial number, or if this
        /// is an Ascent demo, it will return that string.
        /// </summary>
        string GetRealDisplayAscentSerialNumber();
        /// <summary>
        /// This function is for retrieving the checksum for the current activation.
        /// </summary>
        /// <returns>Returns the activation checksum</returns>
        int GetActivationChecksum();
        /// <summary>
        /// This method is used to obtain the last unlock code for Ascent activation code decryption
        /// </summary>
        int GetLastUnlockCode();
        /// <summary>
        /// The central site is passed in while the first failing remote site comes back through a
        /// ref string, so a caller can tell which site stopped the update. Callers should treat
        /// that string as meaningful only when the call reports a failure, and should not assume
        /// sites after it were updated. The challenge is passed by ref like the other
        /// challenge-bearing calls.
        /// </summary>
        void SetAllRemoteSitesFeatures(string strCentralSiteGuid, string strFeatures, ref string strFirstFailedRemoteSiteGuid, ref int lChallenge);
        /// <summary>
        /// This method will retrieve from the server a site guid based on the name registered with this application object.
        ///
        /// This function will call the Ascent KSA (Security Arch) level site Guid based on a given name string for this instance.
        /// 
        /// This method is used because, if not set, the default return Guid is not good enough for the license server to check against.
        /// 
        /// Site guid's are used to make central/remote license management feasible. This function allows for long life
        /// of this object as storage will be duplicated based on the instance or name associated with the connection.
        /// 
        /// </summary>
        string GetCurrentCentralSiteGuid(ref int nChallenge);
        /// <summary>
        /// This method will set the volume limits for a given site guid relative to a central license server.
        /// 
        /// </summary>
        void SetVolumeLimits(string strCentralSiteGuid, string strRemoteSiteGuid, string strLimits);
        /// <summary>
        /// This funtion is for using a volume license unit.
        /// When the server gets this request for a volume license ID
        /// it will return an error if that license limit is reached, or
        /// it will simply increase the license usage by the number of units
        /// requested.  For a feature license processing, the call to the
        /// server will cause a feature request for licenses is simply
        /// returned with no effect.
        /// </summary>
        /// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
        /// <param name="nUnits">Units deducted from the license to use.</param>
        /// <param name="nRolloverID">Integer LicenseID of license to rollover to.</param>
        /// <param name="nRolloverUnits">Units deducted from rollover license when the license is over it's limit.</param>
        /// <param name="nChallenge">Challenge value</param>
        int UseVolumeLicenseWithRollover(int nLicenseID, int nUnits, ref int nRolloverID, ref int nRolloverUnits, ref int nChallenge);
        /// <summary>
        /// This function returns true if we have a feature license and
        /// false otherwise
        /// </summary>
        /// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
        /// <returns>Returns true if the license is valid for feature licenses and false otherwise.</returns>
        bool HasFeatureLicense(int nLicenseID);
        /// <summary>
        /// This function is for retrieving the "System" name for a license. This
        /// is provided in all licenses, and is more static than the "user-defined"
        /// name, which can be changed at any time. System license names are
        /// meant to be used in comparisions against specific internal license
        /// names
        /// </summary>
        /// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
        /// <returns>Returns the name for a license.</returns>
        string GetSystemLicenseName(int nLicenseID);
        /// <summary>
        /// Returns true if we have a specified license ACAD and false
        /// otherwise.
        /// </summary>
        /// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
        /// <returns>True if license is valid for ACAD and false otherwise.</returns>
        bool HasLicense(int nLicenseID);
        /// <summary>
        /// Gets or sets the Instance ID used to determine what client is using
        /// a given license.
        /// </summary>
        /// <returns>Returns the Instance ID</returns>
        int InstanceID{ get; set; }
        /// <summary>
        /// This returns the current system machine ID.
        /// </summary>
        /// <returns>Returns the Machine ID from the license system based on the system running this code.</returns>
        string GetMachineID();
        /// <summary>
        /// This returns the product logical product code used for rollup determination.
        /// </summary>
        /// <returns>Returns the product shortcode for filtering.</returns>
        string GetProductCode();
        /// <summary>
        /// This func tells us to look into the ACConfig in addition to the local hasLicense
        /// as in certain cases we need to be able to ignore that step.
        /// </summary>
        /// <param name="nLicenseID">Integer value that specifies what feature that the client object is requesting information about.</param>
        /// <returns>Returns true if hasLicense is satisfied by checking the license server's
        /// licenses and also the ACConfig database for the license.
        /// </returns>
        bool HasLicenseInACConfig(int nLicenseID);
        /// <summary>
        /// This returns an array of host names rather than a single host, so callers must handle
        /// more than one entry and also an empty array.
        /// </summary>
        string[] GetHosts();
        /// <summary>
        /// This method will retrieve the version of the activation code supported by the license server.
        /// </summary>
        /// <returns>Returns a string containing the activation code version.</returns>
        string GetActivationCodeVersion();
    }
	/// <summary>
	/// This interface is published from the C++ COM++ object and provides checked-out license information.
	/// </summary>
    [Guid("59799896-1FAF-4B83-90D0-E32AE42A581B")]
    [ComVisible(true)]
    public interface ILicClientInfo
    {
        /// <summary>
        /// Returns the license ID.
        /// </summary>
        int ID { get; }
        /// <summary>
        /// Returns user-defined name of the license.
        /// </summary>
        string Name { get; }
        /// <summary>
        /// Returns the max number of slots available for the license.
        /// </summary>
        int FeatureCountMax { get; }
        /// <summary>
        /// Returns the number of days the license is valid for.
        /// </summary>
        int PeriodicVolumeTime { get; }
        /// <summary>
        /// This is the cap on units per period, with the period length given by PeriodicVolumeTime.
        /// Compare it against PeriodicVolumeCurrent.
        /// </summary>
        int PeriodicVolumeMax { get; }
        /// <summary>
        /// This is the lifetime cap on units, compared against AbsoluteVolumeCurrent and unaffected
        /// by the period.
        /// </summary>
        int AbsoluteVolumeMax { get; }
        /// <summary>
        /// This is the expiry as a DateTime, which COM callers receive as a DATE.
        /// </summary>
        DateTime Expires { get; }
        /// <summary>
        /// This counts the seats now held. It is paired with FeatureCountMax.
        /// </summary>
        int FeatureCountCurrent { get; }
        /// <summary>
        /// This counts the units used in the current period, which starts at PeriodStart.
        /// </summary>
        int PeriodicVolumeCurrent { get; }
        /// <summary>
        /// This is the start of the current period. Together with PeriodicVolumeTime in days it
        /// gives the period end, for example a 30-day period starting on the 1st ends on the 31st.
        /// </summary>
        DateTime PeriodStart { get; }
        /// <summary>
        /// This counts the units used over the license's life, measured against AbsoluteVolumeMax.
        /// </summary>
        int AbsoluteVolumeCurrent { get; }

        /// <summary>
        /// IsVolumeLicense and IsFeatureLicense choose which rules apply: units for volume
        /// licenses, seats for feature licenses. Check them before reading the volume or feature
        /// counters.
        /// </summary>
        bool IsVolumeLicense();
        bool IsFeatureLicense();
        /// <summary>
        /// This returns the volume still available as an int. It is meant for volume licenses, so
        /// check IsVolumeLicense first before relying on it.
        /// </summary>
        int GetAvailableVolume();
        /// <summary>
        /// This marks licenses whose system name, from GetSystemLicenseName, is meant for internal
        /// comparisons rather than user display.
        /// </summary>
        bool IsSystemLicense();
    }
}
