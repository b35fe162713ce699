' Tests the export end to end: DialogDriver works the setup dialog, the tests check what is saved
' into ReleaseSetupData, and Release sends documents to the service started by ServiceFixture.
' sample-batch.txt supplies the index fields, a saved setup and the documents. Parallel runs are
' turned off for the assembly, since the tests share one service, its store file and the
' application's open forms.
Imports System.IO
Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPLib
Imports Res = Galtarix.Torrovio.Export.My.Resources

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExportTests
    Implements IClassFixture(Of ServiceFixture)

    Private ReadOnly _service As ServiceFixture
    ''' <summary>
    ''' Read once for each test class instance; each test picks out the lines it needs.
    ''' </summary>
    Private ReadOnly _sample As String() = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-batch.txt"))

    Public Sub New(service As ServiceFixture)
        _service = service
    End Sub

    ''' <summary>A batch class with the sample's index fields and no setup yet.</summary>
    Private Function NewSetupData() As ReleaseSetupData
        ' Only the IndexField lines are used, so there is no saved setup, and New=1 marks the
        ' batch class as new.
        Dim data = Program.ReadSetup(_sample.Where(Function(l) l.StartsWith("IndexField=")))
        data.[New] = 1
        Return data
    End Function

    Private Shared Sub ConnectAndOpenDocumentTab(dialog As SetupForm)
        dialog.wsdlTextBox.Text = ServiceFixture.Wsdl
        dialog.userTextBox.Text = "torrovio"
        dialog.passwordTextBox.Text = "secret"
        ' Index 1 is the document tab, where the method and its links are chosen.
        dialog.SetupTabControl.SelectedIndex = 1
    End Sub

    Private Shared Sub ChooseStoreDocument(driver As DialogDriver, dialog As SetupForm)
        dialog.methodCombobox.SelectedItem = dialog.methodCombobox.Items.Cast(Of Object)().Single(Function(m) m.Name = "StoreDocument")
        ' The selection is set in code, then the setup's method-change handler is called so the
        ' link rows for the method are built.
        driver.Setup.HandleDocMethodUserChange()
    End Sub

    Private Function Release(setupData As ReleaseSetupData, documentId As String, ParamArray values As String()()) As ReleaseData
        ' Builds release data from the saved setup, the document id and field/value pairs, and
        ' releases it through the same adapter.
        Dim releaseData = Program.CreateReleaseData(setupData, documentId, values.ToList())
        Dim adapter = New ReleaseDataAdapter(releaseData)
        Dim result = New Release(adapter).ReleaseDoc(adapter)
        ' A successful release leaves no messages, and the tests rely on that for the stored line
        ' they read afterwards.
        Assert.Empty(releaseData.Messages)
        Assert.Equal(KfxReturnValue.KFX_SUCCESS, result)
        Return releaseData
    End Function

    <Fact>
    Public Sub Setup_NewBatch_ListsOperationsSavesLinksAndReleaseUsesThem()
        Dim methods As String() = Nothing
        Dim rows As String() = Nothing
        Dim driver As DialogDriver = Nothing
        ' Steps run one per timer tick, in the order given, once the dialog is open and no message
        ' box is showing.
        driver = New DialogDriver(
            AddressOf ConnectAndOpenDocumentTab,
            Sub(d)
                methods = d.methodCombobox.Items.Cast(Of Object)().Select(Function(m) CStr(m.Name)).OrderBy(Function(n) n).ToArray()
                ChooseStoreDocument(driver, d)
                rows = d.documentTAPLinks.Rows.Select(Function(r) r.Destination.ID).ToArray()
            End Sub,
            Sub(d)
                ' "{Repository Document ID}" and "{@Pages}" are typed as braced names, while the
                ' Title row gets plain text as a constant.
                DialogDriver.Row(d, "DocumentId").Text = "{Repository Document ID}"
                DialogDriver.Row(d, "Title").Text = "Constant title"
                DialogDriver.Row(d, "Pages").Text = "{@Pages}"
                d.okButton.PerformClick()
            End Sub)
        Dim setupData = NewSetupData()

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, driver.Run(setupData))
        Assert.Empty(driver.Messages)
        Assert.Equal({"LookupDocument", "StoreDocument"}, methods)
        Assert.Equal({"DocumentId", "Title", "Pages", "Received", "Tags", "Items().Name", "Items().Quantity"}, rows)
        Assert.Equal(ServiceFixture.Wsdl, setupData.ConnectString)
        Assert.Equal("StoreDocument", CustomPropsUtil.ReadCustomProperty(setupData.CustomProperties, "MethodName"))
        Dim title = setupData.Links.Single(Function(l) l.Destination = "Title")
        ' The constant is saved with a "\r\r" prefix instead of as plain text, yet the release
        ' still sends "Constant title".
        Assert.StartsWith("\r\r", title.Source)
        Assert.DoesNotContain("Constant title", title.Source)
        ' "{@Pages}" is saved as a link to an index field.
        Assert.Equal(KfxLinkSourceType.KfxLinkSourceFields, setupData.Links.Single(Function(l) l.Destination = "Pages").SourceType)
        ' A row left empty is saved with an empty source.
        Assert.Equal("", setupData.Links.Single(Function(l) l.Destination = "Received").Source)

        ' Releases with the Pages index field set to "4", which the stored line must show.
        Release(setupData, "DOC-9", {"Pages", "4"})
        Dim stored = File.ReadAllLines(_service.StoreFile).Last()
        Assert.Contains("DocumentId=DOC-9", stored)
        Assert.Contains("Title=Constant title", stored)
        Assert.Contains("Pages=4", stored)
    End Sub

    <Fact>
    Public Sub Setup_Ok_RefusesMissingMethodAndMixedTables_WarnsWithoutRepositoryId()
        Dim driver As DialogDriver = Nothing
        ' OK without a method gives MissingMethodError, and Items columns from different sources
        ' give InvalidTableMappingError. A wrong password shows the connector's own message, and
        ' an empty DocumentId only warns, so the last OK saves.
        driver = New DialogDriver(
            AddressOf ConnectAndOpenDocumentTab,
            Sub(d) d.okButton.PerformClick(),
            Sub(d)
                ChooseStoreDocument(driver, d)
                DialogDriver.Row(d, "DocumentId").Text = "{Repository Document ID}"
                DialogDriver.Row(d, "Items().Name").Text = "{@Item Name}"
                DialogDriver.Row(d, "Items().Quantity").Text = "{@Pages}"
                d.okButton.PerformClick()
            End Sub,
            Sub(d)
                DialogDriver.Row(d, "Items().Quantity").Text = "{@Item Quantity}"
                d.passwordTextBox.Text = "wrong"
                d.okButton.PerformClick()
            End Sub,
            Sub(d)
                d.passwordTextBox.Text = "secret"
                DialogDriver.Row(d, "DocumentId").Text = ""
                d.okButton.PerformClick()
            End Sub)
        Dim setupData = NewSetupData()
        ' Captures the exact message the connector gives for this password, so the dialog's
        ' message can be compared with it.
        Dim refused = Assert.ThrowsAny(Of Exception)(Sub() Call New Global.Galtarix.Torrovio.Connector.Connector().Connect("torrovio", "wrong", ServiceFixture.Wsdl))

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, driver.Run(setupData))
        ' The messages appear in the order of the steps that caused them.
        Assert.Equal({Res.MissingMethodError, String.Format(Res.InvalidTableMappingError, "Items"), refused.Message, Res.RepositoryIdMissing}, driver.Messages)
        ' The setup saved by the last OK keeps the corrected password.
        Assert.Equal("secret", setupData.Password)
        Assert.Equal("Item Quantity", setupData.Links.Single(Function(l) l.Destination = "Items().Quantity").Source)
    End Sub

    <Fact>
    Public Sub Setup_CancelWithChanges_AsksAndKeepsSavedSetup()
        ' The full sample includes a saved setup, so the dialog opens with existing links.
        Dim setupData = Program.ReadSetup(_sample)
        Dim applied = 0
        ' Counts how often the setup is applied, which must stay zero when the user declines to
        ' save.
        AddHandler setupData.Applied, Sub() applied += 1
        Dim driver As New DialogDriver(
            Sub(d)
                DialogDriver.Row(d, "Title").Text = "Changed"
                ' Cancelling after a change asks CancelSave, and the driver answers No.
                d._cancelButton.PerformClick()
            End Sub) With {.Answer = DialogResult.No}

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, driver.Run(setupData))
        Assert.Equal({Res.CancelSave}, driver.Messages)
        Assert.Equal(0, applied)
        ' The saved Title link is unchanged.
        Assert.Equal("Title", setupData.Links.Single(Function(l) l.Destination = "Title").Source)
    End Sub

    <Fact>
    Public Sub Setup_MethodListLeftUnchanged_StaysClean()
        Dim applyEnabled = True
        ' Applies, then moves focus onto the method list and off it without a change; Apply must
        ' then stay disabled.
        Dim driver As New DialogDriver(
            Sub(d) d.SetupTabControl.SelectedIndex = 1,
            Sub(d)
                d.applyButton.PerformClick()
                d.methodCombobox.Focus()
            End Sub,
            Sub(d) DialogDriver.Row(d, "Title").Focus(),
            Sub(d)
                applyEnabled = d.applyButton.Enabled
                d._cancelButton.PerformClick()
            End Sub)

        Assert.Equal(KfxReturnValue.KFX_SUCCESS, driver.Run(Program.ReadSetup(_sample)))
        Assert.False(applyEnabled)
        Assert.Empty(driver.Messages)
    End Sub

    <Fact>
    Public Sub Release_StoresConvertedValues_AndSendsServiceError()
        Dim setupData = Program.ReadSetup(_sample)
        Dim documents = Program.ReadDocuments(_sample.SkipWhile(Function(l) Not l.StartsWith("Document="))).ToList()
        ' The first document is released with a wrong password, which must fail with KfxRET_ERROR.
        Dim refused = Program.CreateReleaseData(setupData, documents(0).Key, documents(0).Value)
        refused.Password = "wrong"
        Dim release = New ReleaseDataAdapter(refused)
        Dim script As New Release(release)

        Assert.Equal(KfxReturnValue.KfxRET_ERROR, script.ReleaseDoc(release))
        ' The same Release object is reused with fresh release data for the next attempt.
        release.IReleaseData = Program.CreateReleaseData(setupData, documents(0).Key, documents(0).Value)
        Assert.Equal(KfxReturnValue.KFX_SUCCESS, script.ReleaseDoc(release))
        Dim stored = File.ReadAllLines(_service.StoreFile).Last()
        Assert.Contains("DocumentId=DOC-1001", stored)
        ' The stored line shows the Received index value after its conversion to the service's
        ' date-time form.
        Assert.Contains("Received=2026-12-24T10:30:00", stored)
        Assert.Contains("Items=Name:Bolt,Quantity:5|Name:Nut,Quantity:8", stored)

        ' The second document makes the service report an error, which comes back as KfxRET_ERROR
        ' with the service text after a KFXINFO_ERROR prefix.
        Dim failing = Program.CreateReleaseData(setupData, documents(1).Key, documents(1).Value)
        release.IReleaseData = failing
        Assert.Equal(KfxReturnValue.KfxRET_ERROR, script.ReleaseDoc(release))
        Assert.Equal({"KFXINFO_ERROR: Title is required"}, failing.Messages)
    End Sub
End Class
