// Stand-in for the RENLETEC framework's configuration (Galtarix.RENLETEC.Configuration and
// Galtarix.ACConfiguration), which is not here. ACConfig reads and writes the plain XML file
// ACConfig.xml beside the program, which names the licence server; AscentInfo keeps its
// per-user settings as name=value lines in a file under LocalPath instead of the registry.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Galtarix.RENLETEC.Configuration
{
    public static class AscentInfo
    {
        public static int InstanceID { get; set; }

        public static string LocalPath
        {
            get { return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtarix"); }
        }

        private static string SettingsFile { get { return Path.Combine(LocalPath, "settings.txt"); } }

        private static Dictionary<string, string> ReadSettings()
        {
            if (!File.Exists(SettingsFile)) return new Dictionary<string, string>();
            return File.ReadAllLines(SettingsFile).Where(l => l.Contains("="))
                .ToDictionary(l => l.Substring(0, l.IndexOf('=')), l => l.Substring(l.IndexOf('=') + 1));
        }

        public static string GetRegistrySetting(string strName, bool bPersonalized)
        {
            string strValue;
            return ReadSettings().TryGetValue(strName, out strValue) ? strValue : null;
        }

        public static void SetSubKeyValue(string strSubKey, string strName, string strValue, bool bPersonalized)
        {
            var settings = ReadSettings();
            settings[strName] = strValue;
            Directory.CreateDirectory(LocalPath);
            File.WriteAllLines(SettingsFile, settings.Select(s => s.Key + "=" + s.Value));
        }
    }
}

namespace Galtarix.ACConfiguration
{
    public class ACConfig
    {
        private string m_strPath;
        private DateTime m_dtmRead = DateTime.MinValue;

        public void Initialize(string strUser, string strSite)
        {
            m_strPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ACConfig.xml");
        }

        public bool IsChanged()
        {
            return File.GetLastWriteTimeUtc(m_strPath) != m_dtmRead;
        }

        public string Read()
        {
            m_dtmRead = File.GetLastWriteTimeUtc(m_strPath);
            return File.ReadAllText(m_strPath);
        }

        public void Write(string strXml)
        {
            File.WriteAllText(m_strPath, strXml);
        }
    }
}
