// Stand-in for TAPLib in Galtarix.TAPCommon, the maker's shared library, which is not here:
// the .NET views of the host's setup and release data with their adapters, a Logger that
// appends to a log file in the temporary folder, custom-property helpers and the help path.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Galtarix.ReleaseLib;

namespace Galtarix.TAPCommon.TAPLib
{
    public interface IReleaseSetupDataNet
    {
        string Name { get; set; }
        int New { get; }
        string ConnectString { get; set; }
        string UserName { get; set; }
        string Password { get; set; }
        CustomProperties CustomProperties { get; }
        Links Links { get; }
        IEnumerable<IIndexField> IndexFields { get; }
        void Apply();
    }

    public interface IReleaseDataNet
    {
        string ConnectString { get; }
        string UserName { get; }
        string Password { get; }
        CustomProperties CustomProperties { get; }
        IEnumerable<IValue> Values { get; }
        void SendMessage(string strMessage, int nCode, KfxInfoReturnValue eType);
    }

    /// <summary>Wraps the host's setup data; Dispose lets the wrapped host object go.</summary>
    public class ReleaseSetupDataAdapter : IReleaseSetupDataNet, IDisposable
    {
        public ReleaseSetupDataAdapter(IReleaseSetupData oSetupData) { IReleaseSetupData = oSetupData; }

        public IReleaseSetupData IReleaseSetupData { get; set; }
        public string Name { get { return IReleaseSetupData.Name; } set { IReleaseSetupData.Name = value; } }
        public int New { get { return IReleaseSetupData.New; } }
        public string ConnectString { get { return IReleaseSetupData.ConnectString; } set { IReleaseSetupData.ConnectString = value; } }
        public string UserName { get { return IReleaseSetupData.UserName; } set { IReleaseSetupData.UserName = value; } }
        public string Password { get { return IReleaseSetupData.Password; } set { IReleaseSetupData.Password = value; } }
        public CustomProperties CustomProperties { get { return IReleaseSetupData.CustomProperties; } }
        public Links Links { get { return IReleaseSetupData.Links; } }
        public IEnumerable<IIndexField> IndexFields { get { return IReleaseSetupData.IndexFields; } }
        public void Apply() { IReleaseSetupData.Apply(); }
        public void Dispose() { IReleaseSetupData = null; }
    }

    /// <summary>Wraps the host's release data of one document; Dispose lets it go.</summary>
    public class ReleaseDataAdapter : IReleaseDataNet, IDisposable
    {
        public ReleaseDataAdapter(IReleaseData oReleaseData) { IReleaseData = oReleaseData; }

        public IReleaseData IReleaseData { get; set; }
        public string ConnectString { get { return IReleaseData.ConnectString; } }
        public string UserName { get { return IReleaseData.UserName; } }
        public string Password { get { return IReleaseData.Password; } }
        public CustomProperties CustomProperties { get { return IReleaseData.CustomProperties; } }
        public IEnumerable<IValue> Values { get { return IReleaseData.Values; } }
        public void SendMessage(string strMessage, int nCode, KfxInfoReturnValue eType) { IReleaseData.SendMessage(strMessage, nCode, eType); }
        public void Dispose() { IReleaseData = null; }
    }

    public static class Logger
    {
        public enum TraceLevel { ERROR, WARNING, INFO }

        private static string s_strName = "TAPLib";

        public static string LogFile { get { return Path.Combine(Path.GetTempPath(), s_strName + ".log"); } }

        public static void InitReleaseData(IReleaseDataNet oReleaseData, string strName) { s_strName = strName; }

        public static void InitReleaseSetupData(IReleaseSetupDataNet oSetupData, string strName) { s_strName = strName; }

        public static void Log(string strMessage) { Log(strMessage, 0, false, TraceLevel.INFO); }

        public static void Log(string strMessage, bool bDisplay, TraceLevel eLevel) { Log(strMessage, 0, bDisplay, eLevel); }

        public static void Log(string strMessage, int nCode, bool bDisplay, TraceLevel eLevel)
        {
            File.AppendAllText(LogFile, DateTime.Now.ToString("s") + " " + eLevel + " " + strMessage + Environment.NewLine);
        }

        /// <summary>Each entry is appended and closed at once, so nothing stays open.</summary>
        public static void Close() { }
    }

    public static class CustomPropsUtil
    {
        public static string ReadCustomProperty(CustomProperties oProps, string strName)
        {
            return oProps.Where(p => p.Key == strName).Select(p => p.Value).FirstOrDefault() ?? "";
        }

        public static void WriteCustomProperty(CustomProperties oProps, string strName, string strValue)
        {
            oProps.Remove(strName);
            oProps.Add(strName, strValue);
        }

        public static void DeleteCustomProperty(CustomProperties oProps, string strName) { oProps.Remove(strName); }
    }

    public static class GeneralUtil
    {
        /// <summary>The help folder under the folder that the export runs from.</summary>
        public static string GetHelpFilePath(string strRelativePath)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strRelativePath);
        }
    }
}
