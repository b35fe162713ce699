/*
 * Reads and writes a boolean Enterprise attribute on the Service elements under Services/Licensing
 * in the ACConfig XML, matching each one by its Host attribute. Every call reads the whole
 * configuration again into a fresh DataElement tree. A write sends back the whole XML, and only
 * when the value changes. The ACConfig object is created on first use and reused after that.
 */
using System.Collections;

using Galtarix.RENLETEC.Xml;
using Galtarix.ACConfiguration;

namespace Galtarix.RENLETEC.ACLicClnt
{
    // Reading and Writing enterprise attribute for license server              
    class LicServerInfoList
    {
        const string cm_strServicesNode = "Services";
        const string cm_strServiceNode = "Service";
        const string cm_strLicensingNode = "Licensing";
        const string cm_strHostAttribute = "Host";
        const string cm_strEnterpriseAttribute = "Enterprise";

        private ACConfig m_oConfigInfo = null;
        public void SetEnterpriseAttribute(string strServerName, bool bEnterprise)
        {
            DataElement ACConfigRoot = GetACConfigRoot();
            DataElement lsElmt = GetLicensingElement(ACConfigRoot);
            DataElement licenseServerElement = GetLicenseServerElement(lsElmt, strServerName);

            // A missing attribute counts as false, so storing false for a server that has no
            // attribute writes nothing.
            if (licenseServerElement.GetBooleanAttribute(cm_strEnterpriseAttribute, false) != bEnterprise)
            {
                licenseServerElement.SetBooleanAttribute(cm_strEnterpriseAttribute, bEnterprise);
                var licSvrInfoXml = ACConfigRoot.GetXmlString(true);
                GetACConfig().Write(licSvrInfoXml);
            }
        }

        public bool GetEnterpriseAttribute(string strServerName)
        {
            bool bEnterprise = false;
            DataElement lsElmt = GetLicensingElement(GetACConfigRoot());
            // do the operation for all the file services nodes
            if (string.IsNullOrEmpty(strServerName))
            {
                // With no server name, the result is true if any Service element has Enterprise
                // set to true.
                IEnumerator elements = lsElmt.FindChildElementsByName(cm_strServiceNode);
                while (elements != null && elements.MoveNext())
                {
                    DataElement serviceElement = (DataElement)elements.Current;
                    bEnterprise |= serviceElement.GetBooleanAttribute(cm_strEnterpriseAttribute, bEnterprise);
                }
            }
            else
            {
                // do the operation for the file service with the name given by serverName
                DataElement licenseServerElement = GetLicenseServerElement(lsElmt, strServerName);
                // An unknown server name gives false.
                if ((licenseServerElement !=null) && (!licenseServerElement.IsNull()))
                    bEnterprise = licenseServerElement.GetBooleanAttribute( cm_strEnterpriseAttribute, bEnterprise );  
            }
            return bEnterprise;            
        }

        private DataElement GetLicensingElement(DataElement oACConfigRoot)
        {            
            DataElement oLicensingElement = null;
            DataElement oServicesElement = oACConfigRoot.FindChildElementByName(cm_strServicesNode);
            if ((oServicesElement != null) && (!oServicesElement.IsNull()))
                oLicensingElement = oServicesElement.FindChildElementByName(cm_strLicensingNode);
            return oLicensingElement;
        }

        private DataElement GetLicenseServerElement(DataElement oLicensingElement, string strServerName)
        {
            return oLicensingElement.FindChildElementByAttribute(cm_strServiceNode, cm_strHostAttribute, strServerName);
        }

        private DataElement GetACConfigRoot()
        {
            // The tree is rebuilt from the stored XML on each call, so reads see the latest stored
            // configuration.
            var root = new DataElement();
            root.SetXmlString(GetACConfig().Read());
            return root;
        }

        private ACConfig GetACConfig()
        {
            if (m_oConfigInfo == null)
            {
                // Initialized once with empty arguments and reused for every later read and write.
                m_oConfigInfo = new ACConfig();
                m_oConfigInfo.Initialize("", "");
            }
            return m_oConfigInfo;
        }
    }
}
