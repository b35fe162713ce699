// Stand-in for the capture host that loads the export, which is not here; it does the host's
// part and no more. "setup FILE" creates the setup script by its ProgId, hands it the batch
// class's setup data from FILE, runs its dialog and writes back to FILE what Apply saved.
// "release FILE" creates the release script and releases each document of FILE, printing each
// result and each message that the script sends.
// FILE holds "Key=Value" lines: Name, New, ConnectString, UserName, Password;
// IndexField=Name|DataType|Table; Link=Source|SourceType|Destination; CustomProperty=Name|Value;
// Document=ID starts a document, whose Value=Index field|Value lines follow (one a table row).
// ActionEvent=KfxActionValue|Data1|Data2 is the host's notice (an index field deleted): "setup"
// hands it to the script's ActionEvent before RunUI; it is not written back.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Galtarix.ReleaseLib;

public static class Program
{
    [STAThread]
    public static int Main(string[] args)
    {
        if (args.Length != 2 || (args[0] != "setup" && args[0] != "release"))
        {
            Console.WriteLine("usage: CaptureHost.exe setup|release FILE");
            return 2;
        }
        var lines = File.ReadAllLines(args[1]);
        var setupData = ReadSetup(lines);
        var documents = lines.SkipWhile(l => !l.StartsWith("Document=")).ToArray();
        if (args[0] == "setup")
        {
            setupData.Applied += () => File.WriteAllLines(args[1], WriteSetup(setupData).Concat(documents));
            dynamic script = CreateScript("Galtarix.Torrovio.Export.Setup.1");
            script.SetupData = setupData;
            script.OpenScript();
            foreach (string[] parts in lines.TakeWhile(l => !l.StartsWith("Document=")).Where(l => l.StartsWith("ActionEvent=")).Select(l => Split(l, 3)))
            {
                var eAction = (KfxActionValue)Enum.Parse(typeof(KfxActionValue), parts[0]);
                string strData1 = parts[1], strData2 = parts[2];
                Console.WriteLine("ActionEvent: " + script.ActionEvent(ref eAction, ref strData1, ref strData2));
            }
            Console.WriteLine("RunUI: " + script.RunUI());
            script.CloseScript();
            return 0;
        }
        dynamic release = CreateScript("Galtarix.Torrovio.Export.1");
        bool bOpen = false;
        int nFailed = 0;
        foreach (var document in ReadDocuments(documents))
        {
            var releaseData = CreateReleaseData(setupData, document.Key, document.Value);
            release.DocumentData = releaseData;
            if (!bOpen) bOpen = release.OpenScript() == KfxReturnValue.KFX_SUCCESS;
            KfxReturnValue eResult = release.ReleaseDoc();
            Console.WriteLine(document.Key + ": " + eResult);
            foreach (string strMessage in releaseData.Messages) Console.WriteLine("  " + strMessage);
            if (eResult != KfxReturnValue.KFX_SUCCESS) nFailed++;
        }
        release.CloseScript();
        return nFailed == 0 ? 0 : 1;
    }

    /// <summary>Creates the class whose ProgId attribute fits, from the assemblies beside the host.</summary>
    public static object CreateScript(string strProgId)
    {
        foreach (string strFile in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Galtarix.*.dll"))
            foreach (Type oType in Assembly.LoadFrom(strFile).GetExportedTypes())
            {
                var oProgId = oType.GetCustomAttribute<ProgIdAttribute>();
                if (oProgId != null && oProgId.Value == strProgId) return Activator.CreateInstance(oType);
            }
        throw new InvalidOperationException("No class has the ProgId " + strProgId);
    }

    private static string[] Split(string strLine, int nParts)
    {
        return strLine.Substring(strLine.IndexOf('=') + 1).Split(new[] { '|' }, nParts);
    }

    public static ReleaseSetupData ReadSetup(IEnumerable<string> lines)
    {
        var setupData = new ReleaseSetupData();
        foreach (string strLine in lines.TakeWhile(l => !l.StartsWith("Document=")).Where(l => l.Contains("=")))
        {
            string strKey = strLine.Substring(0, strLine.IndexOf('='));
            string strValue = Split(strLine, 1)[0];
            string[] parts = Split(strLine, 3);
            if (strKey == "Name") setupData.Name = strValue;
            else if (strKey == "New") setupData.New = int.Parse(strValue);
            else if (strKey == "ConnectString") setupData.ConnectString = strValue;
            else if (strKey == "UserName") setupData.UserName = strValue;
            else if (strKey == "Password") setupData.Password = strValue;
            else if (strKey == "IndexField")
                setupData.IndexFieldList.Add(new IndexField { Name = parts[0], DataType = (KfxDataType)Enum.Parse(typeof(KfxDataType), parts[1]), TableName = parts[2] });
            else if (strKey == "Link") setupData.Links.Add(parts[0], (KfxLinkSourceType)Enum.Parse(typeof(KfxLinkSourceType), parts[1]), parts[2]);
            else if (strKey == "CustomProperty") setupData.CustomProperties.Add(parts[0], Split(strLine, 2)[1]);
        }
        return setupData;
    }

    public static IEnumerable<string> WriteSetup(ReleaseSetupData setupData)
    {
        return new[] { "Name=" + setupData.Name, "New=" + setupData.New, "ConnectString=" + setupData.ConnectString, "UserName=" + setupData.UserName, "Password=" + setupData.Password }
            .Concat(setupData.IndexFieldList.Select(f => "IndexField=" + f.Name + "|" + f.DataType + "|" + f.TableName))
            .Concat(setupData.Links.Select(l => "Link=" + l.Source + "|" + l.SourceType + "|" + l.Destination))
            .Concat(setupData.CustomProperties.Select(p => "CustomProperty=" + p.Key + "|" + p.Value));
    }

    /// <summary>Each document's ID with its index values, in the order of the file.</summary>
    public static IEnumerable<KeyValuePair<string, List<string[]>>> ReadDocuments(IEnumerable<string> lines)
    {
        var documents = new List<KeyValuePair<string, List<string[]>>>();
        foreach (string strLine in lines)
        {
            if (strLine.StartsWith("Document=")) documents.Add(new KeyValuePair<string, List<string[]>>(Split(strLine, 1)[0], new List<string[]>()));
            else if (strLine.StartsWith("Value=")) documents.Last().Value.Add(Split(strLine, 2));
        }
        return documents;
    }

    /// <summary>
    /// The values of one document for each link: a field link gives each value of its field (a
    /// table field one a row); a text link gives its text with the braced host values put in.
    /// </summary>
    public static ReleaseData CreateReleaseData(ReleaseSetupData setupData, string strDocumentId, List<string[]> values)
    {
        var releaseData = new ReleaseData { ConnectString = setupData.ConnectString, UserName = setupData.UserName, Password = setupData.Password, CustomProperties = setupData.CustomProperties };
        foreach (var link in setupData.Links)
        {
            if (link.SourceType == KfxLinkSourceType.KfxLinkSourceFields)
            {
                var field = setupData.IndexFieldList.First(f => f.Name == link.Source);
                foreach (var value in values.Where(v => v[0] == field.Name))
                    releaseData.ValueList.Add(new ReleaseValue { Destination = link.Destination, SourceType = link.SourceType, Value = value[1], DataType = field.DataType });
            }
            else
            {
                string strText = Regex.Replace(link.Source, @"\{(@?)([^}]*)\}", m =>
                    m.Groups[1].Value == "@" ? values.Where(v => v[0] == m.Groups[2].Value).Select(v => v[1]).FirstOrDefault() ?? ""
                    : m.Groups[2].Value == "Repository Document ID" ? strDocumentId : m.Value);
                releaseData.ValueList.Add(new ReleaseValue { Destination = link.Destination, SourceType = link.SourceType, Value = strText, DataType = KfxDataType.Text });
            }
        }
        return releaseData;
    }
}
