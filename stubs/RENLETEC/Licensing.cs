// Stand-in for the licensing definitions shared by the licence client and server (Galtarix.ACLicDefsLib,
// Galtarix.RENLETEC.ACLicSrv and ACLicInf), which are not here: error codes, licence types, the
// operations a client asks for, the server's exception and the remoting interface.
using System;
using System.Runtime.Serialization;
using Galtarix.RENLETEC.Error;

namespace Galtarix.ACLicDefsLib
{
    public enum ACLicImpErrEnumTag
    {
        ACLEC_GENERIC_SERVER_NotFound = 1001,
        ACLEC_GENERIC_SERVER_ConnectionNeeded = 1002,
        ACLEC_GENERIC_TIME_NotSynchronized = 1003,
        ACLEC_GENERIC_LICENSING_ErrorSerializing = 1004,
        eLicImp_LicenseNotFound = 9001,
        eLicImp_LicNotApplicable = 9002,
        eLicImp_ServerRestarted = 9003,
        eLicImp_NoLicenseServer = 9004,
        eLicImp_NonClusteredConfig = 9005,
        eLicImp_ScalabilityLicenseRequired = 9006,
        eLicImp_CCLi_HRError = 9007,
        eLicImp_CCLi_ExternalException = 9008,
    }

    public enum ACLicTypeEnumTag
    {
        eLicenseScalable = 1,
    }
}

namespace Galtarix.RENLETEC.ACLicSrv
{
    /// <summary>What the client is to do after a server error.</summary>
    public enum LicClientErrResponseEnum
    {
        ErrResp_Unknown,
        ErrResp_Retry,
        ErrResp_NextServer,
        ErrResp_NetworkIssues,
        ErrResp_Throw,
    }

    [Serializable]
    public class LicSrvException : KfxException
    {
        private readonly LicClientErrResponseEnum m_eClientResponse;

        public LicSrvException(object oSource, int nError, string strMessage, LicClientErrResponseEnum eClientResponse)
            : base("AcLicSrv", oSource, nError, strMessage)
        {
            m_eClientResponse = eClientResponse;
        }

        protected LicSrvException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            m_eClientResponse = (LicClientErrResponseEnum)info.GetInt32("ClientResponse");
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("ClientResponse", (int)m_eClientResponse);
        }

        public LicClientErrResponseEnum ClientResponse { get { return m_eClientResponse; } }
    }
}

namespace ACLicInf
{
    public enum LicOperationEnum
    {
        eCloseSession, eIsLic, eReqClusteredFtrLics,
        eLicOperationEnum_Activate, eLicOperationEnum_CheckFeatureLicense, eLicOperationEnum_CheckForBackgroundException,
        eLicOperationEnum_GetActivationChecksum, eLicOperationEnum_GetAscentSerialNumber, eLicOperationEnum_GetCurrentCentralSiteGuid,
        eLicOperationEnum_GetCurrentRemoteSiteGuid, eLicOperationEnum_GetCurrentVolumeActivation, eLicOperationEnum_GetDisplayAscentSerialNumber,
        eLicOperationEnum_GetExpireSoonWarning, eLicOperationEnum_GetHosts, eLicOperationEnum_GetLastUnlockCode,
        eLicOperationEnum_GetLastVolumeActivation, eLicOperationEnum_GetLicenseCount, eLicOperationEnum_GetLicenseInfoFromID,
        eLicOperationEnum_GetLicenseInfoFromIndex, eLicOperationEnum_GetLicenseServerTime, eLicOperationEnum_GetMachineID,
        eLicOperationEnum_GetMachineIds, eLicOperationEnum_GetProductCode, eLicOperationEnum_GetRealDisplayAscentSerialNumber,
        eLicOperationEnum_GetRemoteActivationCode, eLicOperationEnum_GetRemoteClientCount, eLicOperationEnum_GetRemoteClientFeature,
        eLicOperationEnum_GetRemoteClientFeatureCount, eLicOperationEnum_GetRemoteClientInfo, eLicOperationEnum_GetRemoteClientVersion,
        eLicOperationEnum_GetSystemLicenseName, eLicOperationEnum_GetVersion, eLicOperationEnum_HasLicense,
        eLicOperationEnum_IsEvaluationMode, eLicOperationEnum_Ping, eLicOperationEnum_ReleaseFeatureLicense,
        eLicOperationEnum_RemoteCheckInFeatures, eLicOperationEnum_RemoteCheckOutFeature, eLicOperationEnum_RequestFeatureLicense,
        eLicOperationEnum_SetAllRemoteSitesFeatures, eLicOperationEnum_SetLicenseName, eLicOperationEnum_SetRemoteActivationCode,
        eLicOperationEnum_SetRemoteActivationCodeOnBackup, eLicOperationEnum_SetRemoteClientInfo, eLicOperationEnum_SetVolumeActivation,
        eLicOperationEnum_SetVolumeActivationOnBackup, eLicOperationEnum_SetVolumeLimits, eLicOperationEnum_UseVolumeActivations,
        eLicOperationEnum_UseVolumeLicense, eLicOperationEnum_UseVolumeLicenseWithRollover,
    }

    /// <summary>
    /// The licence server's remoting interface: answers carry a server exception serialized as
    /// bytes, or null.
    /// </summary>
    public interface ILicInterface
    {
        Guid Ping();
        byte[] GetLicSrvKey(string strHostKey, string strName, ref long lSrvKey, ref Guid oServerBootGuid);
        byte[] Execute(long lSrvKey, Guid oServerBootGuid, LicOperationEnum eOperation, object[] oArgArray, ref object oResult, ref object[] oRefArgArray);
    }

    public interface IExpirableVolume
    {
        int VolumeMax { get; }
        DateTime Expires { get; }
        int VolumeCurrent { get; }
    }

    public interface ILicenseInfo
    {
        int ID { get; }
        string Name { get; }
        int FeatureCountMax { get; }
        int PeriodicVolumeTime { get; }
        int PeriodicVolumeMax { get; }
        int AbsoluteVolumeMax { get; }
        DateTime Expires { get; }
        int FeatureCountCurrent { get; }
        int PeriodicVolumeCurrent { get; }
        DateTime PeriodStart { get; }
        int AbsoluteVolumeCurrent { get; }
        bool IsVolumeLicense();
        bool IsFeatureLicense();
        int GetAvailableVolume();
        bool IsSystemLicense();
    }

    public interface ILicenseInfoExt : ILicenseInfo
    {
        int NonExpirableAbsoluteVolumeMax { get; }
        int NonExpirableAbsoluteVolumeCurrent { get; }
        IExpirableVolume[] ExpirableVolumes { get; }
    }
}
