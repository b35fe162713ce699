using System;
using System.Runtime.InteropServices;

namespace Galtarix.RENLETEC.ACLicClnt { 

    /// <summary>
    /// Top Level COM Interface to ILicClientExpirableVolume
    /// </summary>
    /// <remarks>
    /// .NET/Java COM clients should never need this interface in the standard licensing scenarios
    /// </remarks>
    [ComVisible(true)]
    [Guid("C0AB23B8-9CCB-4f79-A0CF-99915C9CDDCF")]
    public interface ILicClientExpirableVolume
    {
        // -----  scalar properties -------
        /// <summary>
        /// the allotment of volume with this expiration date
        /// </summary>
        int VolumeMax
        {
            get;
        }

        /// <summary>
        /// Expiration Date
        /// </summary>
        System.DateTime Expires
        {
            get;
        }

        /// <summary>
        /// volume consumed before expiration
        /// </summary>
        int VolumeCurrent
        {
            get;
        }
    }
}
