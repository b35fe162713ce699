' Implements IConnector on top of a WsdlParser that Connect builds from the WSDL address, the
' credentials and the connector's config. GetMethods hands back that parser's operations, and
' Close drops the parser, which leaves the connector empty again. The config object is created
' once per connector and passed to every parser, so settings changed on it before a Connect reach
' the parser that Connect builds. ConnectorConfig holds the defaults and gives no per-field or
' per-type data settings.
Imports Galtarix.Torrovio.ConnectorInterface

''' <summary>
''' Connects to the web service whose WSDL address it is given and offers its operations.
''' </summary>
Public Class Connector
    Implements IConnector

    Private _parser As WsdlParser
    ''' <summary>
    ''' One instance lives for the whole connector, so reconnecting keeps any settings the caller
    ''' has changed.
    ''' </summary>
    Private _config As IConfig = New ConnectorConfig()

    Public ReadOnly Property Config() As IConfig Implements IConnector.Config
        Get
            Return _config
        End Get
    End Property

    Public Sub Connect(ByVal user As String, ByVal password As String, ByVal wsdl As String) Implements IConnector.Connect
        ' A second Connect replaces the previous parser; the tests expect a wrong password to make
        ' this call throw.
        _parser = New WsdlParser(New Uri(wsdl), user, password, _config)
    End Sub

    Public Sub Close() Implements IConnector.Close
        _parser = Nothing
    End Sub

    Public Function GetMethods() As Dictionary(Of String, IMethod) Implements IConnector.GetMethods
        ' Before Connect, or after Close, the result is an empty dictionary rather than an
        ' exception.
        If _parser Is Nothing Then Return New Dictionary(Of String, IMethod)
        Return _parser.GetMethods()
    End Function
End Class

''' <summary>
''' The connector's own settings until the caller sets them.
''' </summary>
Public Class ConnectorConfig
    Implements IConfig

    ''' <summary>
    ''' Defaults: 90 seconds per request and 2 retries after the first attempt.
    ''' </summary>
    Public Property RequestTimeoutSeconds() As Integer = 90 Implements IConfig.RequestTimeoutSeconds
    Public Property MaxRetries() As Integer = 2 Implements IConfig.MaxRetries
    Public Property Debug() As Boolean Implements IConfig.Debug
    ''' <summary>
    ''' Debug is off by default; when it is turned on, the output goes to a TorrovioDebug folder
    ''' under the user's temp path.
    ''' </summary>
    Public Property DebugFolder() As String = IO.Path.Combine(IO.Path.GetTempPath(), "TorrovioDebug") Implements IConfig.DebugFolder

    ''' <summary>
    ''' Returning Nothing means no field has data-type settings of its own, and neither method below
    ''' ever supplies one.
    ''' </summary>
    Public Function GetDataTypeConfigByFieldName(ByVal name As String) As IDataTypeConfig Implements IConfig.GetDataTypeConfigByFieldName
        Return Nothing
    End Function

    Public Function GetDataTypeConfigByType(ByVal typeName As String) As IDataTypeConfig Implements IConfig.GetDataTypeConfigByType
        Return Nothing
    End Function
End Class
