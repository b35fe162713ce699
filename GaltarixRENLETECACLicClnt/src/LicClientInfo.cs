using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ACLicInf;

namespace Galtarix.RENLETEC.ACLicClnt
{
    /********************************************************************/
    /*! \if classdef
	 *  \class LicClientInfo
	 *               
	 *  \brief This class contains information about a single Ascent license.
	 *                  
	 *  \remark This class can be used with 
	 *	ACLicClnt.LicClientConnection, ACLicClnt.LicClientEnumerator.
	 * 
	 *	\sa ACLicClnt.LicClientConnection 
	 * : ACLicClnt.LicClientEnumerator
	 */
    /********************************************************************/
    [ComVisible(true)]
    [ProgId("ACLicClnt.LicClientInfo")]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("A1736133-500D-4EF7-A641-BF0B51062C22")]
    public class LicClientInfo : ILicClientInfo
    {
        ILicenseInfoExt m_oImp;
        List<LicClientExpirableVolume> m_listExpirableVolumes;

        internal LicClientInfo(ILicenseInfoExt oImp)
        {
            m_oImp = oImp;
        }
        
        /// <summary>
        /// Returns the License ID
        /// </summary>
        public int ID
        {
            get
            {
                return ((ILicenseInfo)m_oImp).ID;
            }
        }

        /// <summary>
        /// Returns the License Name
        /// </summary>
        public string Name
        {
            get
            {
                return ((ILicenseInfo)m_oImp).Name;
            }
        }

        /// <summary>
        /// Returns the License Maxs for concurrent use
        /// </summary>
        public int FeatureCountMax
        {
            get
            {
                return ((ILicenseInfo)m_oImp).FeatureCountMax;
            }
        }

        /// <summary>
        /// Returns the number of seconds in a applicable time period 
        /// </summary>
        public int PeriodicVolumeTime
        {
            get
            {
                return ((ILicenseInfo)m_oImp).PeriodicVolumeTime;
            }
        }

        /// <summary>
        /// Returns the maximum volume that will be used within a 
        /// applicable time period
        /// </summary>
        public int PeriodicVolumeMax
        {
            get
            {
                return ((ILicenseInfo)m_oImp).PeriodicVolumeMax;
            }
        }

        /// <summary>
        /// Returns the maximum volume available for an Ascent Licensing License.
        /// If greater than 0, license is expirable.
        /// </summary>
        public int AbsoluteVolumeMax
        {
            get
            {
                return ((ILicenseInfo)m_oImp).AbsoluteVolumeMax;
            }
        }

        /// <summary>
        /// Returns the license expiration date
        /// </summary>
        public DateTime Expires
        {
            get
            {
                return ((ILicenseInfo)m_oImp).Expires;
            }
        }

        /// <summary>
        /// Returns the license feature count
        /// </summary>
        public int FeatureCountCurrent
        {
            get
            {
                return ((ILicenseInfo)m_oImp).FeatureCountCurrent;
            }
        }

        /// <summary>
        /// Returns the number of volume units used in a time period
        /// </summary>
        public int PeriodicVolumeCurrent
        {
            get
            {
                return ((ILicenseInfo)m_oImp).PeriodicVolumeCurrent;
            }
        }

        /// <summary>
        /// Returns the subscription time period starting date
        /// </summary>
        public DateTime PeriodStart
        {
            get
            {
                return ((ILicenseInfo)m_oImp).PeriodStart;
            }
        }

        /// <summary>
        /// Returns the absolute volume consumed
        /// </summary>
        public int AbsoluteVolumeCurrent
        {
            get
            {
                return ((ILicenseInfo)m_oImp).AbsoluteVolumeCurrent;
            }
        }

        /// <summary>
        /// Identifies if the license is a Volume License
        /// </summary>
        public bool IsVolumeLicense()
        {
            return ((ILicenseInfo)m_oImp).IsVolumeLicense();
        }
        
        /// <summary>
        /// Identifies if the license is a Feature License
        /// </summary>
        public bool IsFeatureLicense()
        {
            return ((ILicenseInfo)m_oImp).IsFeatureLicense();
        }

        /// <summary>
        /// Gets the available Volume units.
        /// </summary>
        /// <returns>The available Volume units</returns>
        public int GetAvailableVolume() {
            return ((ILicenseInfo)m_oImp).GetAvailableVolume();
        }

        /// <summary>
        /// Is this a System License
        /// </summary>
        public bool IsSystemLicense() {
            return ((ILicenseInfo) m_oImp).IsSystemLicense();
        }

        /// <summary>
        /// Returns the maximum volume available for this non-expirable Ascent Licensing License.                
        /// </summary>
        public int NonExpirableAbsoluteVolumeMax {
            get {
                return m_oImp.NonExpirableAbsoluteVolumeMax;
            }
        }

        /// <summary>
        /// Returns the volume consumed for this non-expirable Ascent Licensing License.                
        /// </summary>
        public int NonExpirableAbsoluteVolumeCurrent {
            get {
                return m_oImp.NonExpirableAbsoluteVolumeCurrent;
            }
        }

        /// <summary>
        /// Container for expirable volume consumption
        /// </summary>
        public List<LicClientExpirableVolume> ExpirableVolumes {
            get {
                if (m_listExpirableVolumes == null) {
                    m_listExpirableVolumes = new List<LicClientExpirableVolume>();

                    IExpirableVolume[] oIExpirableVolumes = m_oImp.ExpirableVolumes;

                    foreach (IExpirableVolume oIExpirableVolume in oIExpirableVolumes) {
                        m_listExpirableVolumes.Add(new LicClientExpirableVolume(oIExpirableVolume));
                    }
                }

                return m_listExpirableVolumes;
            }
        }
    }
}
