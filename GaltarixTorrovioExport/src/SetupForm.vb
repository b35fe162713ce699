' Edits the connector's setup through a dialog whose controls are bound to the shared setup
' object's SetupData. Each edit handler calls SetDirty, which marks the setup dirty and enables
' Apply. Text and combo fields store their value in Tag on Enter and compare against it on
' Validated, so only a real change marks the setup dirty or reports a connection change. OK, Apply
' and closing with unsaved edits all save through SaveSetupData, and a failed save keeps the
' dialog open. Exception handlers are attached on Load and removed on FormClosed.
Imports Galtarix.TAPCommon.TAPLib
Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPControls


Public Class SetupForm

#Region "Fields"
    ''' <summary>
    ''' Shared with the caller: its SetupData feeds the binding source, its IsDirty flag drives the
    ''' Apply button, and SaveSetupData persists the edits.
    ''' </summary>
    Private _setup As Setup
    ''' <summary>
    ''' Set only by the OK click and read by FormClosing to pick the save path; a failed save or an
    ''' unhandled exception clears it, so the next close is not treated as OK.
    ''' </summary>
    Private _OKbuttonClicked As Boolean
    ''' <summary>
    ''' Holds the method selected on Enter separately from Tag, which the method-change handling may
    ''' overwrite before Validated runs.
    ''' </summary>
    Private _methodOnEnter As Object
#End Region

#Region "Constructor and Destructor"
    ''' <summary>
    ''' The setup is stored before InitializeComponent, and the data source is assigned after it,
    ''' once the designer has created bindingSource.
    ''' </summary>
    Public Sub New(ByRef setup As Setup)
        _OKbuttonClicked = False
        _setup = setup

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        bindingSource.DataSource = _setup.SetupData
    End Sub

#End Region


#Region "Methods"
#Region "UnhandledException DLG"
    Private Sub FormUnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ProcessUnhandledException(CType(e.ExceptionObject, Exception))
    End Sub

    Private Sub FormThreadExceptionHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ProcessUnhandledException(e.Exception)
    End Sub

    ''' <summary>
    ''' Shows the exception message under the resource warning text, logs the full exception text at
    ''' error level, and drops any pending OK so the dialog does not save on its next close.
    ''' </summary>
    Private Sub ProcessUnhandledException(ByVal ex As Exception)
        Dim exMessage As String = My.Resources.UnhandledExceptionWarning & vbCrLf & vbCrLf & "{0}"
        Dim warningMessage As String = String.Format(exMessage, ex.Message)
        MessageBox.Show(warningMessage, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Logger.Log(ex.ToString(), 0, False, Logger.TraceLevel.Error)
        _OKbuttonClicked = False
    End Sub
#End Region


    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click

    End Sub

    Private Sub SetupForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf FormUnhandledExceptionHandler
        RemoveHandler System.Windows.Forms.Application.ThreadException, AddressOf FormThreadExceptionHandler
    End Sub

    Private Sub SetupForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Traces: OK pressed, so the flag is True, and the save fails, so the close is cancelled;
        ' Cancel pressed with no edits, so the form closes silently; window closed after an edit,
        ' so the user is asked whether to save.
        If Not _OKbuttonClicked AndAlso DialogResult = System.Windows.Forms.DialogResult.OK Then
            ' On Mono the OK button's DialogResult closes the form before its Click handler runs;
            ' the handler closes it again and saves.
            e.Cancel = True
        ElseIf _OKbuttonClicked Then
            ' A failed save keeps the dialog open and resets the flag, so the next close attempt
            ' goes through these branches again.
            If Not _setup.SaveSetupData Then
                _OKbuttonClicked = False ' try again
                e.Cancel = True
            End If
        ElseIf (_setup.IsDirty) Then
            ' Cancel button was clicked or the form was closed
            Dim userChoice As System.Windows.Forms.DialogResult
            ' Answering No closes without saving; answering Yes saves, and only a failed save
            ' keeps the form open.
            userChoice = MessageBox.Show(My.Resources.CancelSave, My.Resources.ConnectorName, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If (userChoice = System.Windows.Forms.DialogResult.Yes) Then
                If Not _setup.SaveSetupData() Then
                    e.Cancel = True
                    Return
                End If
            End If
        End If
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        _OKbuttonClicked = True
        Me.Close()
    End Sub

    Private Sub applyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles applyButton.Click
        ' After a successful save the setup counts as clean and Apply is disabled; a failed save
        ' leaves both the dirty flag and the button as they were.
        If _setup.SaveSetupData() Then
            _setup.IsDirty = False
            SetApplyButtonState()
        End If
    End Sub

    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        ShowHelp()
    End Sub

    Private Sub ShowHelp()
        Dim helpTopic As String
        ' Any tab other than the document and general tabs opens the welcome topic.
        If (Me.SetupTabControl.SelectedIndex = Constants.TabPageIndex.DocumentTab) Then
            helpTopic = "c_documentsettingstab.html"
        Else
            If (Me.SetupTabControl.SelectedIndex = Constants.TabPageIndex.GeneralTab) Then
                helpTopic = "c_generalsettingstab.html"
            Else
                helpTopic = "c_welcome.html"
            End If
        End If
        ' The topic file name is appended to the help folder path that GeneralUtil resolves.
        Dim myPath As String = GeneralUtil.GetHelpFilePath("help/PRPC/PRPC_help/") & helpTopic
        Help.ShowHelp(Me.Parent, myPath)
    End Sub

    Private Sub SetupForm_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelp()
        ' Marking the event handled keeps it from also reaching the parent control.
        hlpevent.Handled = True
    End Sub

    Private Sub SetupForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        SetApplyButtonState()
    End Sub

    ''' <summary>
    ''' Re-synced on each activation and after every SetDirty or Apply, so the button always mirrors
    ''' IsDirty.
    ''' </summary>
    Private Sub SetApplyButtonState()
        If (_setup.IsDirty) Then
            Me.applyButton.Enabled = True
        Else
            Me.applyButton.Enabled = False
        End If
    End Sub

    Private Sub documentTAPLinks_RowTextChanged(ByVal row As TAPLinksRow) Handles documentTAPLinks.RowTextChanged
        SetDirty()
    End Sub

    Private Sub SetupForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Moves focus to the missing required attribute, but only when the document tab was the
        ' one checked on load.
        If _setup.MissingRequiredAttributeID <> String.Empty AndAlso _setup.TabIndexBeingVerifiedOnLoad = Constants.TabPageIndex.DocumentTab Then
            _setup.SetControlFocus(documentTab, documentTAPLinks, _setup.MissingRequiredAttributeID)
        End If
    End Sub

    Private Sub methodCombobox_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles methodCombobox.SelectionChangeCommitted
        ' A committed pick is handled at once as well as on Validating, so the document method
        ' change takes effect before focus leaves the combo.
        _setup.HandleDocMethodUserChange()
        SetDirty()
    End Sub

    Private Sub connectorName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles connectorName.TextChanged
        SetDirty()
    End Sub

    Private Sub SetupForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These application-wide handlers are removed again in FormClosed; otherwise the events
        ' would keep calling into the closed form.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf FormUnhandledExceptionHandler
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf FormThreadExceptionHandler
    End Sub

    ' Mono validates every control when the form closes, also those never entered; as on .NET,
    ' only the active control is validated, since the handlers compare with the Tag set on Enter.
    Public Overrides Function ValidateChildren() As Boolean
        ' Returns False when the active control's Validating handler cancels.
        Return Validate()
    End Function

    ''' <summary>
    ''' Every edit path goes through here, so the dirty flag and the Apply button never disagree.
    ''' </summary>
    Private Sub SetDirty()
        _setup.IsDirty = True
        SetApplyButtonState()
    End Sub

    Private Sub wsdlTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles wsdlTextBox.Validating
        ' Asks for confirmation only when linked rows exist and the WSDL text differs from the
        ' value saved on Enter; with no linked rows the change passes without a prompt.
        If (documentTAPLinks.HasLinkedRows) Then
            If (wsdlTextBox.Tag.ToString <> wsdlTextBox.Text) Then
                Dim userChoice As System.Windows.Forms.DialogResult
                userChoice = MessageBox.Show(My.Resources.ChangeWsdl, My.Resources.ConnectorName, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
                If (userChoice <> System.Windows.Forms.DialogResult.OK) Then
                    ' Restoring the saved text makes Text equal Tag again, so Validated then
                    ' treats the field as unchanged and neither marks the setup dirty nor reports
                    ' a connection change.
                    Me.wsdlTextBox.Text = wsdlTextBox.Tag.ToString
                End If
            End If
        End If
    End Sub

    Private Sub wsdlTextBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles wsdlTextBox.Enter
        ' Save the value before it is changed by the user
        wsdlTextBox.Tag = wsdlTextBox.Text
    End Sub

    Private Sub wsdlTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles wsdlTextBox.Validated
        ' For example, entering with one WSDL path and leaving with another marks the setup dirty
        ' and reports a connection change; retyping the same path does neither.
        If (wsdlTextBox.Tag.ToString <> wsdlTextBox.Text) Then
            SetDirty()
            _setup.ConnectionChanged()
        End If
    End Sub

    Private Sub methodCombobox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles methodCombobox.Enter
        ' Tag gets the current item so that the method-change handling can compare against it.
        methodCombobox.Tag = methodCombobox.SelectedItem
        _methodOnEnter = methodCombobox.SelectedItem
    End Sub

    Private Sub methodCombobox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles methodCombobox.Validating
        _setup.HandleDocMethodUserChange()
    End Sub

    Private Sub methodCombobox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles methodCombobox.Validated
        ' Only a method other than the one selected on Enter marks the setup dirty; Validating
        ' may already have moved Tag to the new method.
        If Not Object.Equals(_methodOnEnter, methodCombobox.SelectedItem) Then
            SetDirty()
        End If
    End Sub

    Private Sub userTextBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles userTextBox.Enter
        userTextBox.Tag = userTextBox.Text
    End Sub

    Private Sub userTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles userTextBox.Validated
        ' The user name counts as a connection setting, so a changed value also notifies the
        ' setup.
        If (userTextBox.Tag.ToString <> userTextBox.Text) Then
            SetDirty()
            _setup.ConnectionChanged()
        End If
    End Sub

    Private Sub passwordTextBox_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles passwordTextBox.Enter
        passwordTextBox.Tag = passwordTextBox.Text
    End Sub

    Private Sub passwordTextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles passwordTextBox.Validated
        ' A password change is detected the same way as the user name and also notifies the setup
        ' of a connection change.
        If (passwordTextBox.Tag.ToString <> passwordTextBox.Text) Then
            SetDirty()
            _setup.ConnectionChanged()
        End If
    End Sub

    Private Sub SetupTabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetupTabControl.SelectedIndexChanged
        ' TabChanged compares the index with TabPageIndex, so the order of the tab pages must match
        ' the enum values.
        _setup.TabChanged(SetupTabControl.SelectedIndex)
    End Sub

#End Region

End Class
