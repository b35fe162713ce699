/*
 * Defines the member set that LicClientConnection implements on top of a wrapped license server
 * client, covering connection setup, feature and volume license checkout, activation, remote site
 * management and queries. In that implementation most members forward to the wrapped client and
 * turn its client exceptions into LicClientException. Members that check out, verify or hand out
 * codes first check for capture licenses once per server boot guid. Call InitWithName or Init
 * before the other members.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace Galtarix.RENLETEC.ACLicClnt
{
	/// <summary>
	/// COM clients reach these members through LicClientConnection, not through this interface,
	/// which is hidden from COM.
	/// </summary>
	[ComVisible(false)]
	public interface ILicClientConnection
	{
		string ServerName{get;}
		string ServerBootGuid{get;}
		/// <summary>
		/// The implementation keeps the value in AscentInfo and the wrapped client, and
		/// InitWithName copies it into the init options, so set it before Init.
		/// </summary>
		int InstanceID{get;set;}
		/// <summary>
		/// Same as InitWithName with the given name; the parameterless Init passes an empty name.
		/// </summary>
		void Init(String debugName);
		void InitWithName(String name);
		void SetExplicitServerName(String serverName);
		/// <summary>
		/// Disposes the wrapped client and drops it, so a second call does nothing.
		/// </summary>
		void Dispose();
		int MaxRetries{get;set;}
		bool Retry{get;set;}
		DateTime GetServerDate();
		void Ping();
		int GetVersion();
		int GetActivationChecksum();
		int GetAscentSerialNumber();
		string GetDisplayAscentSerialNumber();
		string GetRealDisplayAscentSerialNumber();
		bool IsEvaluationMode();
		/// <summary>
		/// Runs the capture license check first, which can throw even when the requested license
		/// exists.
		/// </summary>
		void RequestFeatureLicense(int nLicenseID, ref int nChallenge);
		void CheckFeatureLicense(int nLicenseID, ref int nChallenge);
		void ReleaseFeatureLicense(int nLicenseID);
		/// <summary>
		/// With zero units the capture license check is skipped. The long result is narrowed to
		/// int, and values above int.MaxValue throw ArgumentException.
		/// </summary>
		int UseVolumeLicense(int nLicenseID, int nUnits, ref int nChallenge);
		int UseVolumeLicenseWithRollover(int nLicenseID, int nUnits, ref int nRolloverID, ref int nRolloverUnits, ref int nChallenge);
		/// <summary>
		/// After activation, stores whether license ID 15 is present as the Enterprise flag for the
		/// current server in the configuration.
		/// </summary>
		void Activate(String code);
		int GetLicenseCount();
		LicClientInfo GetLicenseInfoFromID(int nLicenseID);
		LicClientInfo GetLicenseInfoFromIndex(int nIndex);
		void SetLicenseName(int nLicenseID, String name);
		void CheckForBackgroundException();
		string GetExpireSoonWarning();
		/// <summary>
		/// Same effect as Dispose.
		/// </summary>
		void ClientDispose();
		void RemoteCheckOutFeature(String clientSiteGuid, String centralSiteGuid, int nLicenseID, int nUnits, ref int nChallenge);
		void RemoteCheckInFeatures(String clientSiteGuid, String centralSiteGuid);
		string GetRemoteActivationCode(String clientSiteGuid, String centralSiteGuid, ref int nChallenge);
		void SetRemoteActivationCode(String code, int nClientChallenge, int nClientResponse);
		void SetRemoteClientInfo(String clientSiteGuid, String clientSiteName, String centralSiteGuid);
		int GetRemoteClientCount();
		void GetRemoteClientInfo(int nClientIndex, ref String clientSiteGuid, ref String clientSiteName, ref String centralSiteGuid);
		int GetRemoteClientVersion(String clientSiteGuid, String centralSiteGuid);
		int GetRemoteClientFeatureCount(String clientSiteGuid, String centralSiteGuid);
		void GetRemoteClientFeature(String clientSiteGuid, String centralSiteGuid, int nFeatureIndex, ref int nLicenseID, ref int nUnits);
		string GetCurrentVolumeActivation(ref int nChallenge);
		/// <summary>
		/// Unlike GetCurrentVolumeActivation, skips the capture license check.
		/// </summary>
		string GetCurrentVolumeActivationWithoutVerifyingLicense(ref int nChallenge);
		void SetVolumeActivation(string strCode, int nClientChallenge, int nClientResponse);
		string GetLastVolumeActivation();
		string UseVolumeActivations(String strOldCode, String strNewCode, ref int nChallenge);
		string GetCurrentRemoteSiteGuid(ref int nChallenge);
		string GetCurrentCentralSiteGuid(ref int nChallenge);
		void SetVolumeLimits(String centralSiteGuid, String remoteSiteGuid, String strLimits);
		void CheckServerAvailability();
		int GetLastUnlockCode();
		void SetAllRemoteSitesFeatures(String centralSiteGuid, String strFeatures, ref String firstFailedRemoteSiteGuid, ref int lChallenge);
		bool HasFeatureLicense(int nLicenseID);
		String GetSystemLicenseName(int nLicenseID);
		bool HasLicense(int nLicenseID);
		String GetMachineID();
		String GetProductCode();
		/// <summary>
		/// Only ID 15 can return true; it reads the stored Enterprise flag from the configuration
		/// rather than asking the server.
		/// </summary>
		bool HasLicenseInACConfig(int nLicenseID);
        String[] GetHosts();
	}
}
