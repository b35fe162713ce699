' Ties the general tab's text boxes to the connection settings: loading copies the stored connect
' string, user name and password into the boxes, saving copies them back, and verifying connects
' with the current box values. All three boxes must be assigned before any tab method runs, since
' each method uses them directly. ConnectionChanged closes the connector when the user edits the
' settings.
Imports System.Windows.Forms
Imports Galtarix.Torrovio.ConnectorInterface
Imports Galtarix.TAPCommon.TAPLib

Public Class GeneralSetup

    Private _connector As IConnector
    Private _setupData As IReleaseSetupDataNet
    Private _wsdlTextBox As TextBox
    Private _userTextBox As TextBox
    Private _passwordTextBox As TextBox

    Public Sub New(ByVal connector As IConnector, ByVal setupData As IReleaseSetupDataNet)
        Me._connector = connector
        Me._setupData = setupData
    End Sub

#Region "Controls handler"

    Public WriteOnly Property WsdlTextBox() As TextBox
        Set(ByVal value As TextBox)
            _wsdlTextBox = value
        End Set
    End Property

    Public WriteOnly Property UserTextBox() As TextBox
        Set(ByVal value As TextBox)
            _userTextBox = value
        End Set
    End Property

    Public WriteOnly Property PasswordTextBox() As TextBox
        Set(ByVal value As TextBox)
            _passwordTextBox = value
        End Set
    End Property

#End Region

    Friend Sub InitGeneralTab()
    End Sub

    ''' <summary>
    ''' Values are stored exactly as typed; no check is made here, so VerifyGeneralTab is the step
    ''' that tries them.
    ''' </summary>
    Friend Sub SaveGeneralTab()
        '
        ' Store general connection settings
        '
        _setupData.ConnectString = _wsdlTextBox.Text
        _setupData.UserName = _userTextBox.Text
        _setupData.Password = _passwordTextBox.Text

    End Sub

    Friend Sub LoadGeneralTab()
        '
        ' Read general connection settings
        '
        _wsdlTextBox.Text = _setupData.ConnectString
        _userTextBox.Text = _setupData.UserName
        _passwordTextBox.Text = _setupData.Password
    End Sub

    Friend Sub VerifyGeneralTab()
        ' Uses the box values rather than the saved setup, so unsaved edits are tested.
        _connector.Connect(_userTextBox.Text, _passwordTextBox.Text, _wsdlTextBox.Text)
    End Sub

    Public Sub ConnectionChanged()
        _connector.Close()
    End Sub

End Class
