// Example: connects to the licence server named in ACConfig.xml, prints its date and version,
// asks for a feature licence and prints the answer, then releases it and disconnects.
using System;
using Galtarix.RENLETEC.ACLicClnt;

static class Program
{
    static int Main(string[] args)
    {
        int nLicenseID = args.Length > 0 ? int.Parse(args[0]) : 15;
        using (var connection = new LicClientConnection())
        {
            connection.Retry = false;
            try
            {
                connection.InitWithName("LicClientExample");
                Console.WriteLine("Server date: " + connection.GetServerDate());
                Console.WriteLine("Server version: " + connection.GetVersion());
            }
            catch (LicClientException e)
            {
                Console.WriteLine("Cannot connect: " + e.Message);
                return 1;
            }
            try
            {
                int nChallenge = 0;
                connection.RequestFeatureLicense(nLicenseID, ref nChallenge);
                Console.WriteLine("Licence " + nLicenseID + " granted");
            }
            catch (LicClientException e)
            {
                Console.WriteLine("Licence " + nLicenseID + " refused: error " + e.Error + ": " + e.Message);
            }
            connection.ReleaseFeatureLicense(nLicenseID);
        }
        Console.WriteLine("Disconnected");
        return 0;
    }
}
