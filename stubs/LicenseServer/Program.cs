// Stand-in for the licence server, which is not here. It serves the licence client's remoting
// interface over HTTP on 127.0.0.1 (port from App.config) at /LicInterface. It answers what a
// server states about itself (ping, server date, version) from its own clock and build, opens and
// closes sessions, and refuses every licence: any other operation answers with a LicSrvException
// that tells the client to give up, which the client turns into a LicClientException.
using System;
using System.Collections;
using System.Configuration;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Serialization.Formatters;
using System.Runtime.Serialization.Formatters.Soap;
using System.Threading;
using ACLicInf;
using Galtarix.ACLicDefsLib;
using Galtarix.RENLETEC.ACLicSrv;

public class LicenseServer : MarshalByRefObject, ILicInterface
{
    static readonly Guid BootGuid = Guid.NewGuid();
    static long ms_lLastKey;

    public Guid Ping()
    {
        return BootGuid;
    }

    public byte[] GetLicSrvKey(string strHostKey, string strName, ref long lSrvKey, ref Guid oServerBootGuid)
    {
        lSrvKey = Interlocked.Increment(ref ms_lLastKey);
        oServerBootGuid = BootGuid;
        Console.WriteLine("session " + lSrvKey + " for " + strName + " on " + strHostKey);
        return null;
    }

    public byte[] Execute(long lSrvKey, Guid oServerBootGuid, LicOperationEnum eOperation, object[] oArgArray, ref object oResult, ref object[] oRefArgArray)
    {
        Console.WriteLine("session " + lSrvKey + ": " + eOperation);
        switch (eOperation)
        {
            case LicOperationEnum.eLicOperationEnum_Ping:
            case LicOperationEnum.eLicOperationEnum_CheckForBackgroundException:
            case LicOperationEnum.eLicOperationEnum_ReleaseFeatureLicense:
            case LicOperationEnum.eCloseSession:
                return null;
            case LicOperationEnum.eLicOperationEnum_GetLicenseServerTime:
                oResult = DateTime.Now;
                return null;
            case LicOperationEnum.eLicOperationEnum_GetVersion:
                Version version = typeof(LicenseServer).Assembly.GetName().Version;
                oResult = version.Major * 100 + version.Minor;
                return null;
        }
        var refusal = new LicSrvException(this, (int)ACLicImpErrEnumTag.eLicImp_LicenseNotFound,
            "This licence server grants no licences (" + eOperation + ")", LicClientErrResponseEnum.ErrResp_Throw);
        using (var stream = new MemoryStream())
        {
            new SoapFormatter().Serialize(stream, refusal);
            return stream.ToArray();
        }
    }

    public override object InitializeLifetimeService()
    {
        return null;
    }

    static void Main()
    {
        var properties = new Hashtable { { "port", int.Parse(ConfigurationManager.AppSettings["Port"]) }, { "bindTo", "127.0.0.1" }, { "name", "http" } };
        var serverSinks = new BinaryServerFormatterSinkProvider { TypeFilterLevel = TypeFilterLevel.Full };
        ChannelServices.RegisterChannel(new HttpChannel(properties, null, serverSinks), false);
        RemotingConfiguration.RegisterWellKnownServiceType(typeof(LicenseServer), "LicInterface", WellKnownObjectMode.Singleton);
        Console.WriteLine("Licence server stand-in listening on http://127.0.0.1:" + properties["port"] + "/LicInterface");
        Thread.Sleep(Timeout.Infinite);
    }
}
