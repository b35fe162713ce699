// Stand-in for the RENLETEC framework's XML element wrapper (Galtarix.RENLETEC.Xml), which is not
// here; it wraps System.Xml.Linq.
using System;
using System.Collections;
using System.Linq;
using System.Xml.Linq;

namespace Galtarix.RENLETEC.Xml
{
    public class DataElement
    {
        private XElement m_oElement;

        public DataElement() { }

        private DataElement(XElement oElement) { m_oElement = oElement; }

        private static DataElement Wrap(XElement oElement)
        {
            return oElement == null ? null : new DataElement(oElement);
        }

        public void SetXmlString(string strXml) { m_oElement = XElement.Parse(strXml); }

        public string GetXmlString(bool bIndent)
        {
            return m_oElement.ToString(bIndent ? SaveOptions.None : SaveOptions.DisableFormatting);
        }

        public bool IsNull() { return m_oElement == null; }

        public DataElement FindChildElementByName(string strName)
        {
            return Wrap(m_oElement.Element(strName));
        }

        public IEnumerator FindChildElementsByName(string strName, bool bRecursive)
        {
            var found = bRecursive ? m_oElement.Descendants(strName) : m_oElement.Elements(strName);
            return found.Select(e => new DataElement(e)).ToList().GetEnumerator();
        }

        public DataElement FindChildElementByAttribute(string strName, string strAttribute, string strValue)
        {
            return Wrap(m_oElement.Elements(strName).FirstOrDefault(e => (string)e.Attribute(strAttribute) == strValue));
        }

        public string GetStringAttribute(string strName) { return (string)m_oElement.Attribute(strName); }

        public int GetIntAttribute(string strName) { return int.Parse(GetStringAttribute(strName)); }

        public int GetIntAttribute(string strName, int nDefault)
        {
            var value = GetStringAttribute(strName);
            return value == null ? nDefault : int.Parse(value);
        }

        public bool GetBooleanAttribute(string strName, bool bDefault)
        {
            var value = GetStringAttribute(strName);
            return value == null ? bDefault : bool.Parse(value);
        }

        public void SetBooleanAttribute(string strName, bool bValue)
        {
            m_oElement.SetAttributeValue(strName, bValue.ToString());
        }
    }
}
