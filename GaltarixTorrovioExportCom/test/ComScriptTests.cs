using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Galtarix.ReleaseLib;
using Galtarix.TAPCommon.TAPLib;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Starts the web-service stand-in from stubs/ under Mono for the tests that call it.
public class ServiceFixture : IDisposable
{
    private readonly Process m_oProcess;

    public ServiceFixture()
    {
        string strFolder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/TorrovioService/bin/Debug/net48"));
        m_oProcess = Process.Start(new ProcessStartInfo("mono", "TorrovioService.exe") { WorkingDirectory = strFolder, UseShellExecute = false, RedirectStandardOutput = true });
        m_oProcess.StandardOutput.ReadLine();
    }

    public void Dispose() { m_oProcess.Kill(); }
}

public class ComScriptTests : IClassFixture<ServiceFixture>
{
    /// <summary>
    /// xUnit creates a new test-class instance for each test, so each test gets a fresh copy of the
    /// sample lines.
    /// </summary>
    private readonly string[] m_aSample = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-batch.txt"));

    /// <summary>
    /// The fixture is only taken as a parameter so that xUnit creates it, which starts the service.
    /// </summary>
    public ComScriptTests(ServiceFixture oService) { }

    [Fact]
    public void ReleaseScript_FoundByProgId_ReleasesEachDocumentAndSendsTheServiceError()
    {
        var setupData = Program.ReadSetup(m_aSample);
        // Skipping the setup lines leaves the document section, which ReadDocuments turns into ID
        // and value pairs in file order; this test needs at least two documents.
        var documents = Program.ReadDocuments(m_aSample.SkipWhile(l => !l.StartsWith("Document="))).ToList();
        // CreateScript searches the Galtarix.*.dll files beside the running assembly for the
        // ProgId, which is why the script is typed dynamic.
        dynamic script = Program.CreateScript("Galtarix.Torrovio.Export.1");
        var first = Program.CreateReleaseData(setupData, documents[0].Key, documents[0].Value);
        var second = Program.CreateReleaseData(setupData, documents[1].Key, documents[1].Value);

        // DocumentData is set before OpenScript, the same order the host uses, and the second
        // document is then released through the same open script.
        script.DocumentData = first;
        Assert.Equal(KfxReturnValue.KFX_SUCCESS, script.OpenScript());
        KfxReturnValue eFirst = script.ReleaseDoc();
        script.DocumentData = second;
        KfxReturnValue eSecond = script.ReleaseDoc();
        Assert.Equal(KfxReturnValue.KFX_SUCCESS, script.CloseScript());

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, eFirst);
        Assert.Equal(KfxReturnValue.KfxRET_ERROR, eSecond);
        Assert.Empty(first.Messages);
        // The first document goes through with no messages, while the second is refused and the
        // service's error arrives as a single message.
        Assert.Equal(new[] { "KFXINFO_ERROR: Title is required" }, second.Messages);
    }

    [Fact]
    public void SetupScript_IndexFieldDeleted_DialogOpensDirtyAndCancelKeepsTheFlag()
    {
        var setupData = Program.ReadSetup(m_aSample);
        int nApplied = 0;
        setupData.Applied += () => nApplied++;
        var messages = new List<string>();
        dynamic script = Program.CreateScript("Galtarix.Torrovio.Export.Setup.1");
        script.SetupData = setupData;
        // Sending the index-field-deleted notice before RunUI is what should make the dialog open
        // in its dirty state.
        var eAction = KfxActionValue.KFX_REL_INDEXFIELD_DELETE;
        string strData1 = "Pages", strData2 = "";

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, script.ActionEvent(ref eAction, ref strData1, ref strData2));
        // A Windows Forms timer ticks on the UI thread inside RunUI's modal message loop, so every
        // 300 ms it can inspect and drive the open forms.
        var timer = new Timer { Interval = 300 };
        timer.Tick += (s, e) =>
        {
            foreach (Form oForm in Application.OpenForms.Cast<Form>().ToList())
            {
                if (oForm.GetType().Name == "MessageBoxForm")
                {
                    // The box's text is read from its non-public msgbox_text field by reflection.
                    messages.Add((string)oForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(oForm));
                    // BeginInvoke defers the answer until after the tick returns, so closing the
                    // box is not nested inside the timer handler.
                    oForm.BeginInvoke((Action)(() => oForm.DialogResult = DialogResult.No));
                }
                else if (oForm.GetType().Name == "SetupForm" && messages.Count == 0)
                    oForm.BeginInvoke((Action)(() => oForm.CancelButton.PerformClick()));
            }
        };
        timer.Start();
        KfxReturnValue eResult = script.RunUI();
        timer.Dispose();

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, eResult);
        Assert.Single(messages);
        // After cancel and No, the dirty flag set by the action event is still stored in the
        // custom properties, and Applied has fired exactly once.
        Assert.Equal("True", CustomPropsUtil.ReadCustomProperty(setupData.CustomProperties, "ActionEvent_Dirty"));
        Assert.Equal(1, nApplied);
        Assert.Equal(KfxReturnValue.KFX_SUCCESS, script.CloseScript());
    }

    [Fact]
    public void SetupScript_RunUIWithoutSetupData_Fails()
    {
        dynamic script = Program.CreateScript("Galtarix.Torrovio.Export.Setup.1");
        // RunUI is expected to report failure when no SetupData has been given.
        Assert.Equal(KfxReturnValue.KFX_E_FAILURE, script.RunUI());
    }
}
