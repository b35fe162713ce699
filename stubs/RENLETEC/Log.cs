// Stand-in for the RENLETEC framework's logging (Galtarix.RENLETEC.Log), which is not here: every
// logger appends its lines to one text file, RENLETEC.log in the temporary folder.
using System;
using System.IO;

namespace Galtarix.RENLETEC.Log
{
    public class CTextLog
    {
        public static readonly string FilePath = Path.Combine(Path.GetTempPath(), "RENLETEC.log");
        private static readonly object ms_oLock = new object();

        public void UpdateLog(string strText)
        {
            lock (ms_oLock)
            {
                File.AppendAllText(FilePath, DateTime.Now.ToString("s") + " " + strText + Environment.NewLine);
            }
        }
    }

    public static class LicLog
    {
        private static readonly CTextLog ms_oLogger = new CTextLog();
        public static object Logger { get { return ms_oLogger; } }
    }

    /// <summary>Trace log of one call; the value it returns is logged when it is disposed.</summary>
    public class KdbLog : IDisposable
    {
        public object Return { get; set; }

        public void Log(string strText)
        {
            ((CTextLog)LicLog.Logger).UpdateLog(strText);
        }

        public void LogVariable(string strName, object oValue)
        {
            Log(strName + " = " + oValue);
        }

        public void Dispose()
        {
            if (Return != null) Log("returns " + Return);
        }
    }

    public class CaptureLog
    {
        public void LogError(string strSource, int nLine, int nError1, int nError2, int nError3, int nError4,
            string strMessage, string strDetails, string strExtra)
        {
            ((CTextLog)LicLog.Logger).UpdateLog("ERROR " + strSource + " " + strMessage + " " + strDetails + " " + strExtra);
        }
    }
}
