using System;
using System.Runtime.InteropServices;

namespace Galtarix.RENLETEC.ACLicClnt
{
    /// <summary>
    /// Top Level COM Interface to ILicClientInfo
    /// </summary>
    [ComVisible(true)]
    [Guid("59799896-1FAF-4B83-90D0-E32AE42A581B")]
    public interface ILicClientInfo
    {
        /// <summary>
        /// Identifies the License ID.
        /// </summary>
        int ID
        {
            get;
        }

        /// <summary>
        /// Identifies the name of the license.
        /// </summary>
        string Name
        {
            get;
        }

        /// <summary>
        /// Identifies the divisor for counted licenses.
        /// </summary>
        int FeatureCountMax
        {
            get;
        }

        /// <summary>
        /// Identifies the length of subscription time periods in units of seconds. The time period starting point  
        /// is identified by GetPeriodStart.
        /// </summary>
        int PeriodicVolumeTime
        {
            get;
        }

        /// <summary>
        ///  Identifies the divisor for counted licenses based on time periods.
        /// </summary>
        int PeriodicVolumeMax
        {
            get;
        }

        /// <summary>
        /// Identifies the divisor for counted licenses based on absolute count.
        /// </summary>
        int AbsoluteVolumeMax
        {
            get;
        }

        /// <summary>
        /// Identifies the expiration date. This is only meaningful if the license is set to expire.
        /// </summary>
        DateTime Expires
        {
            get;
        }
        
        /// <summary>
        /// Returns the license feature count
        /// </summary>
        int FeatureCountCurrent
        {
            get;
        }

        /// <summary>
        /// Identifies the number of volume units used in a time period where the time period is the length of subscription.
        /// </summary>
        int PeriodicVolumeCurrent
        {
            get;
        }

        /// <summary>
        /// Identifies the subscription time period starting date.
        /// </summary>
        DateTime PeriodStart
        {
            get;
        }

        /// <summary>
        /// Identifies the absolute volume consumed.
        /// </summary>
        int AbsoluteVolumeCurrent
        {
            get;
        }

        /// <summary>
        /// Identifies if the license is a Volume License
        /// </summary>
        bool IsVolumeLicense();

        /// <summary>
        /// Identifies if the license is a Feature License
        /// </summary>
        bool IsFeatureLicense();

        /// <summary>
        /// Gets the available Volume units.
        /// </summary>
        /// <returns>The available Volume units</returns>
        int GetAvailableVolume();

        /// <summary>
        /// Identifies if the license is a System License
        /// </summary>
        bool IsSystemLicense();
        
        // ----- end scalar properties -------

        // ------ container properties -------
        /// <summary>
        /// Returns the maximum volume available for this non-expirable Ascent Licensing License.                
        /// </summary>
        int NonExpirableAbsoluteVolumeMax
        {
            get;
        }

        /// <summary>
        /// Returns the volume consumed for this non-expirable Ascent Licensing License.                
        /// </summary>
        int NonExpirableAbsoluteVolumeCurrent
        {
            get;
        }

        /// <summary>
        /// Container for expirable volume consumption
        /// </summary>
        System.Collections.Generic.List<LicClientExpirableVolume> ExpirableVolumes
        {
            get;
        }
    }
}
