using System;
using System.Net;
using System.Runtime.CompilerServices;

using Galtarix.SAL.Client;




namespace Galtarix.RENLETEC.ACLicClnt
{
    internal class LicClientClusteredRemotingConn : SALicClientRemotingConn
    {
        private string clusteredHostKey;

        internal LicClientClusteredRemotingConn(SALicServerInfo server, string name, int instanceID, string clusterID) :
            base(server, name, instanceID)
        {
            // The key is five fields joined by ':', so a cluster ID containing ':' would shift the
            // fields and an empty one would leave the last field blank.
            if(string.IsNullOrEmpty(clusterID) || clusterID.Contains(":"))
            {
                throw new ArgumentException("Cluster ID cannot be empty or contain ':'.", "clusterID");
            }

            string hostname;
            try
            {
                //Prefer FQDN if we are able to get it.
                //If that is not possible, use the value we get from Dns.HostName 
                //(which may return the FQDN or NetBIOS or something else)
                hostname = Dns.GetHostEntry("").HostName;
            }
            catch(Exception)
            {
                //This means that the host doesn't have TCP/IP configured.
                hostname = Dns.GetHostName();
            }

            // For example, "host.example.local:0:0:Merge:C1" on Windows 6.x or later; older
            // systems get an empty fourth field, as in "host:0:0::C1".
            clusteredHostKey = string.Format("{0}:{1}:{2}:{3}:{4}", 
                hostname, 
                0,
                0, 
                 IsWindowsVistaOrAbove() ? "Merge" : "",
                clusterID);
        }

        /// <summary>
        /// The key is fixed at construction and never recomputed.
        /// </summary>
        public override string HostKey
        {
            get
            {
                return clusteredHostKey;
            }
        }

        /// <summary>
        /// Version 6 is Vista; any higher major version also counts.
        /// </summary>
        private static bool IsWindowsVistaOrAbove()
        {
            return
                Environment.OSVersion.Platform == PlatformID.Win32NT &&
                !(Environment.OSVersion.Version.Major < 6);
        }
    }
}
