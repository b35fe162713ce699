// Stand-in for the RENLETEC framework's error classes (Galtarix.RENLETEC.Error), which are not
// here: an exception with a numeric error code, and a resource manager that finds message texts
// by that code.
using System;
using System.Reflection;
using System.Resources;
using System.Runtime.Serialization;

namespace Galtarix.RENLETEC.Error
{
    [Serializable]
    public class KfxException : Exception
    {
        private readonly int m_nError;
        private readonly string m_strPrefix;

        public KfxException(string strPrefix, object oSource, int nError, string strMessage)
            : base(strMessage)
        {
            m_strPrefix = strPrefix;
            m_nError = nError;
            Source = oSource == null ? null : oSource.GetType().FullName;
        }

        public KfxException(KfxException oException)
            : base(oException.OriginalMessage, oException)
        {
            m_strPrefix = oException.m_strPrefix;
            m_nError = oException.m_nError;
        }

        protected KfxException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
            m_nError = info.GetInt32("Error");
            m_strPrefix = info.GetString("Prefix");
        }

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue("Error", m_nError);
            info.AddValue("Prefix", m_strPrefix);
        }

        public int Error { get { return m_nError; } }

        private string OriginalMessage { get { return base.Message; } }
    }

    /// <summary>
    /// Reads the texts of the resource named by the base name from the assembly of the class that
    /// derives from it; the key of a text is its error code.
    /// </summary>
    public class KfxResourceManager : ResourceManager
    {
        public KfxResourceManager(string strBaseName)
            : base(strBaseName, Assembly.GetCallingAssembly())
        {
        }

        public string GetString(int nCode)
        {
            return GetString(nCode.ToString()) ?? ("Error " + nCode);
        }

        public string GetFormattedString(int nCode, params object[] oArgs)
        {
            return string.Format(GetString(nCode), oArgs);
        }
    }
}
