Imports Galtarix.TAPCommon
Imports Galtarix.TAPCommon.TAPLib
Imports Galtarix.TAPCommon.TAPLib.Logger
Imports Galtarix.TAPCommon.TAPLib.CustomPropsUtil
Imports Galtarix.ReleaseLib
''' <summary>
''' Coordinates the export setup dialog: owns the setup data, the connector and the document and
''' general setup helpers, and tracks unsaved changes.
''' </summary>
Public Class Setup

    Private Const CP_USER_UPGRADED As String = "USER_UPGRADED"

    Private _setupData As IReleaseSetupDataNet
    Private _connector As ConnectorInterface.IConnector
    Private _documentSetup As DocumentSetup
    Private _generalSetup As GeneralSetup
    Private _setupForm As SetupForm
    Private _dirty As Boolean
    Private _destinationIsDirty As Boolean
    Private _breakLinks As Boolean
    Private _newSetup As Boolean
    Private _tabIndexBeingVerifiedOnLoad As Constants.TabPageIndex
    Private _indexDeleteDirty As Boolean = False
    Private _missingReqAttrID As String = String.Empty
    Private _invalidWorkingFolder As Boolean

    'Property IsDirty
    'Returns/sets state of Setup dialog - True means we have unsaved changes
    Public Property IsDirty() As Boolean
        Get
            Return Me._dirty
        End Get
        Set(ByVal value As Boolean)
            Me._dirty = value
        End Set
    End Property

    'Property InvalidWorkingFolder
    'Returns/sets state of Setup dialog - True means Working Folder is invalid
    Public Property InvalidWorkingFolder() As Boolean
        Get
            Return Me._invalidWorkingFolder
        End Get
        Set(ByVal value As Boolean)
            Me._invalidWorkingFolder = value
        End Set
    End Property

    'Property MissingRequiredAttributeID
    'Returns/sets the ID of a required attribute that is missing
    Public Property MissingRequiredAttributeID() As String
        Get
            Return Me._missingReqAttrID
        End Get
        Set(ByVal value As String)
            Me._missingReqAttrID = value
        End Set
    End Property

    'Property IsNewSetup
    'Returns/sets state of setup - True means performing a fresh setup
    Public Property IsNewSetup() As Boolean
        Get
            Return Me._newSetup
        End Get
        Set(ByVal value As Boolean)
            Me._newSetup = value
        End Set
    End Property

    'Property BreakLinks
    'Returns/sets state of setup - True means break all links
    Friend Property BreakLinks() As Boolean
        Get
            Return Me._breakLinks
        End Get
        Set(ByVal value As Boolean)
            Me._breakLinks = value
        End Set
    End Property

    'Property TabIndexBeingVerifiedOnLoad
    'Returns the ID of the tab page that is being verified at before loading setup data (if verification fails)
    Friend ReadOnly Property TabIndexBeingVerifiedOnLoad() As Integer
        Get
            Return Me._tabIndexBeingVerifiedOnLoad
        End Get
    End Property

    'Function ShowForm(ByVal setupData As IReleaseSetupDataNet) As KfxReturnValue
    'Displays the Export Setup dialog and returns with the user's selection
    Public Function ShowForm(ByVal setupData As IReleaseSetupDataNet, Optional ByVal actionEventHandler As ActionEventHandler = Nothing) As KfxReturnValue
        'Initialize Action Event Dirty on entry
        If actionEventHandler Is Nothing Then
            ' Without a handler, the pending-delete state starts false and comes only from the
            ' stored custom property.
            Me._indexDeleteDirty = False
        Else
            Me._indexDeleteDirty = actionEventHandler.IndexDeleteDirty
        End If
        Try
            'Validate incoming setup data
            If setupData Is Nothing Then
                Throw New ArgumentException("Null ReleaseSetupData in frmSetup.ShowForm", "oSetupData")
            Else
                Me._setupData = setupData
            End If
            'Set up logger
            InitReleaseSetupData(Me._setupData, My.Resources.ConnectorName)
            ' A nonzero New value means the batch class has no saved setup yet.
            Me._newSetup = (Me._setupData.New <> 0)

            'Instantiate connector and various setup objects
            If Me._connector Is Nothing Then
                Me._connector = New Global.Galtarix.Torrovio.Connector.Connector
            End If
            ConstructSetupClasses(Me._connector, Me._setupData)
            'Check for ActionEvent dirty
            Dim actionEventDirty As String = ReadCustomProperty(Me._setupData.CustomProperties, "ActionEvent_Dirty")
            ' A pending index delete is stored as the custom property "ActionEvent_Dirty" =
            ' "True", so it survives a cancelled session and marks the next session dirty.
            If Not Me._indexDeleteDirty AndAlso (actionEventDirty = "True") Then
                Me._indexDeleteDirty = True
            End If
            If Me._indexDeleteDirty Then
                Me._dirty = True
            End If
            'Show the Setup form
            Dim setupResult As DialogResult
            Me._setupForm = New SetupForm(Me)
            Using Me._setupForm
                InitForm()
                LoadSetupData()
                'Display the form modally
                setupResult = _setupForm.ShowDialog()
            End Using
            ' Using has disposed the form. The reference is dropped so no disposed form is reached
            ' later. Finally also covers the exception path.
            Me._setupForm = Nothing
            'Process result of modal call
            If setupResult = DialogResult.Abort Then
                ' Abort is the only result reported as an error to the caller.
                Return KfxReturnValue.KFX_ERROR         'Error occurred
            ElseIf setupResult = DialogResult.Cancel Then
                'Write out Action Event Dirty if need be (Verify change in User Assignment may force us to cancel the Setup form.)
                If Me._indexDeleteDirty Then
                    ' The pending index delete is persisted on cancel, because nothing else is
                    ' saved and the next open must still treat the setup as changed.
                    WriteCustomProperty(Me._setupData.CustomProperties, "ActionEvent_Dirty", "True")
                    Me._setupData.Apply()
                End If
                Return KfxReturnValue.KFX_SUCCESS       'User canceled without saving
            Else
                ' Any result other than Abort or Cancel counts as a save.
                Return KfxReturnValue.KFX_SUCCESS       'User chose to save updated setup data
            End If
        Finally
            Me._setupForm = Nothing
        End Try
    End Function

    'Method HandleDocMethodUserChange()
    'Called by the setup form, responds to change of selection of the user setting of the Method To Use control on the Document tab
    Friend Sub HandleDocMethodUserChange()
        _documentSetup.HandleMethodUserChange()
    End Sub

    'Method InitForm()
    'Initialize the form; hand the form's controls to the setup classes
    Private Sub InitForm()
        'Initialize the form
        Me._setupForm.documentTAPLinks.RequiredAttributePrefix = "*"
        ' The helpers act on these form controls, so this must run before LoadSetupData.
        Me._documentSetup.DocumentTAPLinks = Me._setupForm.documentTAPLinks
        Me._documentSetup.MethodsComboBox = Me._setupForm.methodCombobox
        Me._generalSetup.WsdlTextBox = Me._setupForm.wsdlTextBox
        Me._generalSetup.UserTextBox = Me._setupForm.userTextBox
        Me._generalSetup.PasswordTextBox = Me._setupForm.passwordTextBox
    End Sub

    'Method LoadSetupData()
    'Initializes the setup form based on whether we have existing setup data
    'On input, caller may set BreakLinks to True (indicating user is breaking links).
    Friend Sub LoadSetupData()
        ' The order matters: a new setup takes defaults, breaking links reloads only the general
        ' tab and forces a save, and otherwise saved data is loaded and checked.
        If Me._newSetup Then
            'Prevent dialog from being dirty if we find bogus stuff below (such as ITEMID with no ITEMTABLE)
            Me._generalSetup.InitGeneralTab()
            Me._dirty = False
        ElseIf Me._breakLinks Then
            Me._generalSetup.LoadGeneralTab()
            Me._dirty = True
        Else
            Me.LoadSavedData()
        End If
    End Sub

    'Property SetupData
    'Returns the release setup data
    ReadOnly Property SetupData() As IReleaseSetupDataNet
        Get
            Return Me._setupData
        End Get
    End Property

    'Method SaveSetupData()
    'Transfers setup data from the appropriate forms to the ReleaseSetupData object
    Public Function SaveSetupData() As Boolean
        'Nothing to do if dialog isn't dirty
        If Not Me.IsDirty Then
            ' An unchanged setup is accepted without verification.
            Return True
        End If
        'Verify data before saving it
        If Not VerifySetupData() Then
            Return False
        End If
        'Delete any old custom properties and links
        Me._setupData.CustomProperties.RemoveAll()
        Me._setupData.Links.RemoveAll()
        'Save the setup data
        Me._documentSetup.SaveDocumentTab()
        Me._generalSetup.SaveGeneralTab()
        'Add custom properties
        Me._setupData.CustomProperties.Add("CURRENT_SCRIPT_VERSION", "1.00")
        Me._setupData.CustomProperties.Add(CP_USER_UPGRADED, "False")
        'Remove ActionEvent_Dirty if set
        DeleteCustomProperty(Me._setupData.CustomProperties, "ActionEvent_Dirty")
        ' Cleared so a later cancel in the same session does not write the flag back.
        Me._indexDeleteDirty = False
        Me._setupData.Apply()
        'Reset dirty flag, since dialog data is saved
        Me.IsDirty = False
        Return True
    End Function

    Public Sub SetControlFocus(ByVal tab As TabPage, ByVal ctl As Control, ByVal destinationID As String)
        'Activate the Setup dialog tab containing the control
        If tab IsNot Nothing Then
            Me._setupForm.SetupTabControl.SelectedTab = tab
        End If
        ' ctl must not be Nothing. tab may be Nothing to leave the current tab selected.
        ctl.Focus()
        'Select text if appropriate (text box) and set focus to link field for specified link
        If TypeOf ctl Is TextBox Then
            CType(ctl, TextBox).SelectionStart = 0
            CType(ctl, TextBox).SelectionLength = ctl.Text.Length
        End If
        ' A non-empty destinationID requires ctl to be a TAPLinks control, or the cast throws
        ' InvalidCastException.
        If destinationID <> String.Empty Then
            Dim tapLink As TAPControls.TAPLinks = CType(ctl, TAPControls.TAPLinks)
            tapLink.SetLinkFocus(destinationID)
        End If
    End Sub

    'Method VerifySetupData()
    'Verifies setup data on all setup tabs, providing user feedback for any errors found.
    Friend Function VerifySetupData() As Boolean
        If Not Me.VerifyDocumentTab(False) Then
            Me.SetControlFocus(Me._setupForm.documentTab, Me._setupForm.documentTAPLinks, Me._missingReqAttrID)
            Return False
        End If
        If Not Me.VerifyGeneralTabOnLoad() Then
            Me._setupForm.SetupTabControl.SelectedTab = Me._setupForm.SetupTabControl.TabPages(Constants.TabPageIndex.GeneralTab)
            Return False
        End If
        Return True
    End Function

    'Method VerifyGeneralTabOnLoad()
    'Verifies whether the data on the general tab is valid. This method is called by
    'LoadSavedData() to detect problems with the setup data before attempting to load the
    ' setup form.
    Private Function VerifyGeneralTabOnLoad() As Boolean
        Try
            Me._generalSetup.VerifyGeneralTab()
            Return True
        Catch exceptionObj As Exception
            Logger.Log(exceptionObj.Message)
            MessageBox.Show(exceptionObj.Message, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Marked dirty so the user must save the corrected data.
            Me._dirty = True
            Return False
        End Try
    End Function

    Private Function VerifyDocumentTab(ByVal onLoad As Boolean) As Boolean
        ' Recorded before verifying so callers can tell which tab failed.
        Me._tabIndexBeingVerifiedOnLoad = Constants.TabPageIndex.DocumentTab
        Try
            Me._documentSetup.VerifyDocumentTab()
            Return True
        Catch ex As MissingMethodException
            'For missing method, log error but let dialog open and do nothing
            Logger.Log(My.Resources.MissingMethodError)
            MessageBox.Show(My.Resources.MissingMethodError, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me._dirty = True
            Return False
        Catch ex As TAPControls.RequiredAttributeMissingException
            Logger.Log(ex.Details)
            MessageBox.Show(My.Resources.RequiredColumnMissingError, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Kept so VerifySetupData can move focus to the offending link.
            Me._missingReqAttrID = ex.OffendingItemID
            Me._dirty = True
            Return False
        Catch ex As Exceptions.RepositoryIdMissingException
            ' A missing repository ID does not fail verification. The warning is shown only
            ' outside of loading.
            If Not onLoad Then
                'During load of the setup dialog, this exception is ignored and the repository is set
                Logger.Log(My.Resources.RepositoryIdMissing)
                MessageBox.Show(My.Resources.RepositoryIdMissing, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Me._missingReqAttrID = String.Empty
            Return True
        Catch ex As Exceptions.InvalidTableMappingException
            Dim errorMessage As String = String.Format(My.Resources.InvalidTableMappingError, ex.ElementName)
            Logger.Log(errorMessage)
            MessageBox.Show(errorMessage, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me._dirty = True
            Return False
        End Try
    End Function

    'Method LoadSavedData()
    'Loads the setup form with data from the release layer
    Private Sub LoadSavedData()
        'Load the general tab
        Me.LoadGeneralTab()
        ' Each step stops the chain on failure, so later tabs are not loaded from data known to be
        ' invalid.
        If Not Me.VerifyGeneralTabOnLoad() Then Exit Sub        'Errors are logged and displayed
        'Call the other tabs
        If Not Me.LoadDocumentTab() Then Exit Sub
        ' onLoad = True suppresses the missing repository warning while the dialog opens.
        If Not Me.VerifyDocumentTab(True) Then Exit Sub
    End Sub

    Private Function LoadDocumentTab() As Boolean
        Try
            Me._documentSetup.LoadDocumentTab()
            Return True
        Catch ex As TAPControls.LinkedAttributeDeletedException
            'The Document Category got deleted after our custom properties were refreshed, this should
            'rarely happen
            Logger.Log(ex.Details)
            MessageBox.Show(My.Resources.DeletedLinkedAttribute, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me._dirty = True
            ' Loading continues despite the deleted attribute. The dirty flag forces the user to
            ' save the corrected mapping.
            Return True
        End Try
    End Function

    Private Sub LoadGeneralTab()
        Me._generalSetup.LoadGeneralTab()
    End Sub

    'Method ConnectionChanged()
    'Performs the processing associated with a connection change
    Public Sub ConnectionChanged()
        Me._generalSetup.ConnectionChanged()
    End Sub

    'Method TabChanged()
    'Performs the processing associated with a dialog tab change
    '    selectedIndex = index of the selected tab
    Public Sub TabChanged(ByVal selectedIndex As Integer)
        ' Leaving the general tab verifies it before reloading the document tab. Exceptions
        ' from VerifyGeneralTab are not caught here and reach the caller.
        If selectedIndex <> Constants.TabPageIndex.GeneralTab Then
            Me._generalSetup.VerifyGeneralTab()
            Me._documentSetup.LoadDocumentTab()
        End If
    End Sub

    ' DEBUG-mode-only methods have been exposed so that the Tester
    ' Form can set instance members indirectly.
    <Diagnostics.Conditional("DEBUG")> _
    Friend Sub SetSetupDataDebug(ByVal setupData As IReleaseSetupDataNet)
        Me._setupData = setupData
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Friend Sub SetSetupFormDebug(ByVal setupForm As SetupForm)
        Me._setupForm = setupForm
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Friend Sub SetDocumentSetupDebug(ByVal documentSetup As DocumentSetup)
        Me._documentSetup = documentSetup
    End Sub

    <Diagnostics.Conditional("DEBUG")> _
    Friend Sub SetGeneralSetupDebug(ByVal generalSetup As GeneralSetup)
        Me._generalSetup = generalSetup
    End Sub

    Private Sub ConstructSetupClasses(ByVal connector As ConnectorInterface.IConnector, ByVal setupData As IReleaseSetupDataNet)
        Me._connector = connector
        Me._documentSetup = New DocumentSetup(connector, setupData)
        Me._generalSetup = New GeneralSetup(connector, setupData)
    End Sub

    Friend ReadOnly Property Connector() As ConnectorInterface.IConnector
        Get
            Return Me._connector
        End Get
    End Property

End Class
