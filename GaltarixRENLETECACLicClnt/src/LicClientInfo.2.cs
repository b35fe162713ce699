using System;
using System.Runtime.InteropServices;

using Galtarix.SAL.Client;

namespace Galtarix.RENLETEC.ACLicClnt
{
   /// <summary>
   /// Provides a read-only interface for licenses that can be queried from the LicClientConnection.
   /// </summary>
   [Guid("A1736133-500D-4EF7-A641-BF0B51062C22")]
   [ProgId("ACLicClnt.LicClientInfo")]
   [ClassInterface(ClassInterfaceType.None)]
   [ComVisible(true)]
   public class LicClientInfo : ILicClientInfo
   {
      private SALicClientInfo m_oImp;

      internal LicClientInfo(SALicClientInfo oImp)
      {
         m_oImp = oImp;
      }

      /// <summary>
      /// Returns the ID for the license. Licenses are specified by both their resource ID <c>nLicenseID</c> and their name.
      /// </summary>
      public int ID
      {
         get { return m_oImp.ID; }
      }

      /// <summary>
      /// Returns the license name for the license. Licenses are specified by both their
      /// resource ID <c>nLicenseID</c> and their name.
      /// </summary>
      public string Name
      {
         get { return m_oImp.Name; }
      }

      /// <summary>
      /// For feature licenses: Returns the maximum number of units of a license for the
      /// current license pool.
      /// </summary>
      public int FeatureCountMax
      {
         get { return ConvertLongToInt(m_oImp.FeatureCountMax, "FeatureCountMax"); }
      }

      /// <summary>
      /// For volume licenses: Returns the length of the volume period of a license, in days.
      /// </summary>
      public int PeriodicVolumeTime
      {
         // This is a plain unchecked cast, unlike the other counts, so an out-of-range value wraps
         // instead of throwing.
         get { return (int)m_oImp.PeriodicVolumeTime; }
      }

      /// <summary>
      /// For volume licenses: Returns the maximum number of periodic volume units for the
      /// current license pool.
      /// </summary>
      public int PeriodicVolumeMax
      {
         get { return ConvertLongToInt(m_oImp.PeriodicVolumeMax, "PeriodicVolumeMax"); }
      }

      /// <summary>
      /// For volume licenses: Returns the maximum number of absoluate volume units for the
      /// current license pool.
      /// </summary>
      public int AbsoluteVolumeMax
      {
         get { return ConvertLongToInt(m_oImp.AbsoluteVolumeMax, "AbsoluteVolumeMax"); }
      }

      /// <summary>
      /// Returns the expiration date of the license.
      /// </summary>
      public DateTime Expires
      {
         get { return m_oImp.Expires; }
      }

      /// <summary>
      /// For feature licenses: Returns the number of units that have been checked out for
      /// this license.
      /// </summary>
      public int FeatureCountCurrent
      {
         get { return ConvertLongToInt(m_oImp.FeatureCountCurrent, "FeatureCountCurrent"); }
      }

      /// <summary>
      /// For volume licenses: Returns the number of units that have been checked out for
      /// this license during a given period.
      /// </summary>
      public int PeriodicVolumeCurrent
      {
         get { return ConvertLongToInt(m_oImp.PeriodicVolumeCurrent, "PeriodicVolumeCurrent"); }
      }

      /// <summary>
      /// For volume licenses: Returns the beginning of the current usage period.
      /// </summary>
      public DateTime PeriodStart
      {
         get { return m_oImp.PeriodStart; }
      }

      /// <summary>
      /// For volume licenses: Returns the total number of units that have been checked out
      /// for this license (since the license was allocated).
      /// </summary>
      public int AbsoluteVolumeCurrent
      {
         get { return ConvertLongToInt(m_oImp.AbsoluteVolumeCurrent, "AbsoluteVolumeCurrent"); }
      }

      /// <summary>
      /// Returns true if the license is a volume license or false otherwise.
      /// </summary>
      public bool IsVolumeLicense()
      {
         return m_oImp.IsVolumeLicense();
      }

      /// <summary>
      /// Returns true if the license is a feature license or false otherwise.
      /// </summary>
      public bool IsFeatureLicense()
      {
         return m_oImp.IsFeatureLicense();
      }

      /// <summary>
      /// For volume licenses: Returns the number of units that can still be checked out
      /// for this license.
      /// </summary>
      public int GetAvailableVolume()
      {
         return ConvertLongToInt(m_oImp.GetAvailableVolume(), "GetAvailableVolume");
      }

      /// <summary>
      /// <p>Returns <c>true</c> if the license is a system license, which means it isn't checked
      /// out, or <c>false</c> otherwise.</p>
      /// <p><strong>Note</strong> The Galtarix Capture License Server maintains a list of Galtarix Capture features that
      /// enable and disable certain licenses. When the number of licenses enabled for a
      /// feature license pool is equal to zero, a Galtarix Capture system license is in effect.
      /// In such cases, the license won't be checked out from the license pool; instead,
      /// the connection reports back that the license is a system license.</p>
      /// </summary>
      public bool IsSystemLicense()
      {
         return m_oImp.IsSystemLicense();
      }

        /// <summary>
        /// Only the upper bound is checked. Values below int.MinValue are not rejected and would
        /// wrap when cast.
        /// </summary>
        internal static int ConvertLongToInt(long parameter, string name)
        {
            // For example, 2147483648 throws here, while 2147483647 passes through unchanged.
            if (parameter > int.MaxValue)
            {
                throw new ArgumentException(string.Format("Value over {0} is not supported.", int.MaxValue), name);
            }

            return (int) parameter;
        }
   }
}
