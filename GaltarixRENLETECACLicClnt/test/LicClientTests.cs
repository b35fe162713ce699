using System;
using System.Diagnostics;
using System.IO;
using Galtarix.RENLETEC.ACLicClnt;
using Xunit;

// Starts the licence-server stand-in from stubs/ under Mono for the tests that call it.
public class LicenseServerFixture : IDisposable
{
    private Process m_oProcess;

    public LicenseServerFixture() { Start(); }

    public void Start()
    {
        string strFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/LicenseServer/bin/Debug/net48"));
        m_oProcess = Process.Start(new ProcessStartInfo("mono", "LicenseServer.exe") { WorkingDirectory = strFolder, UseShellExecute = false, RedirectStandardOutput = true });
        m_oProcess.StandardOutput.ReadLine();
    }

    public void Stop()
    {
        m_oProcess.Kill();
        m_oProcess.WaitForExit();
    }

    public void Dispose() { Stop(); }
}

public class LicClientTests : IClassFixture<LicenseServerFixture>
{
    private readonly LicenseServerFixture m_oServer;

    public LicClientTests(LicenseServerFixture oServer) { m_oServer = oServer; }

    [Fact]
    public void ConnectGivesServerDateAndVersion()
    {
        using (var connection = new LicClientConnection { Retry = false })
        {
            connection.InitWithName("Tests");
            Assert.Equal(DateTime.Now.Date, connection.GetServerDate().Date);
            Assert.True(connection.GetVersion() > 0);
        }
    }

    [Fact]
    public void EveryLicenceIsRefused()
    {
        using (var connection = new LicClientConnection { Retry = false })
        {
            connection.InitWithName("Tests");
            int nChallenge = 0;
            var e = Assert.Throws<LicClientException>(() => connection.RequestFeatureLicense(15, ref nChallenge));
            Assert.Equal(9001, (int)e.Error);
            Assert.Throws<LicClientException>(() => connection.UseVolumeLicense(15, 1, ref nChallenge));
            Assert.Throws<LicClientException>(() => connection.Activate("any code"));
        }
    }

    [Fact]
    public void NoServerGivesConnectFailure()
    {
        // The server is stopped so that connecting fails, and it is restarted in finally so the
        // shared fixture still has a running server for the other tests in the class.
        m_oServer.Stop();
        try
        {
            using (var connection = new LicClientConnection { Retry = false })
            {
                var e = Assert.Throws<LicClientException>(() => connection.InitWithName("Tests"));
                // 9008 is eLicImp_CCLi_ExternalException.
                Assert.Equal(9008, (int)e.Error);
            }
        }
        finally { m_oServer.Start(); }
    }
}
