' Defines the contract between the connector and its hosts. An IConnector hands out IMethod
' objects by name, and each lists IParameter objects whose values are set by index before Validate
' and Execute. IConfig supplies the request timeout, the retry count, the debug output and
' data-type settings looked up by field name or type name; IDataTypeConfig carries those settings.
' ProcessInfoException carries the error messages a service answer reported.
Namespace Global.Galtarix.Torrovio.ConnectorInterface

    ''' <summary>
    ''' A connection to a web service described by a WSDL, offering its operations as methods.
    ''' </summary>
    Public Interface IConnector
        Sub Connect(ByVal user As String, ByVal password As String, ByVal wsdl As String)
        Sub Close()
        ''' <summary>
        ''' The dictionary is keyed by operation name.
        ''' </summary>
        Function GetMethods() As Dictionary(Of String, IMethod)
        ReadOnly Property Config() As IConfig
    End Interface

    Public Interface IMethod
        ReadOnly Property Name() As String
        ReadOnly Property Parameters() As IEnumerable(Of IParameter)
        Sub Validate()
        Function Execute() As Object
    End Interface

    Public Interface IParameter
        ReadOnly Property Name() As String
        ReadOnly Property IsArray() As Boolean
        ReadOnly Property Type() As System.Type
        ''' <summary>
        ''' For an array parameter the index is the element's position; the tests use 0 for a single
        ''' value.
        ''' </summary>
        Sub SetValue(ByVal value As Object, ByVal index As Integer)
    End Interface

    Public Interface IConfig
        Property RequestTimeoutSeconds() As Integer
        Property MaxRetries() As Integer
        Property Debug() As Boolean
        Property DebugFolder() As String
        ''' <summary>
        ''' Both lookups return Nothing when no setting exists for that field or type.
        ''' </summary>
        Function GetDataTypeConfigByFieldName(ByVal name As String) As IDataTypeConfig
        Function GetDataTypeConfigByType(ByVal typeName As String) As IDataTypeConfig
    End Interface

    ''' <summary>
    ''' Names a managed type, says whether values are converted to universal time, and gives a
    ''' format string.
    ''' </summary>
    Public Interface IDataTypeConfig
        ReadOnly Property ManagedTypeName() As String
        ReadOnly Property ToUniversal() As Boolean
        ReadOnly Property Format() As String
    End Interface

    Namespace Exceptions
        ''' <summary>
        ''' The service answered with error messages in its ProcessInfo.
        ''' </summary>
        Public Class ProcessInfoException
            Inherits Exception

            ''' <summary>
            ''' The message is the service's error text itself, which the tests compare directly.
            ''' </summary>
            Public Sub New(ByVal message As String)
                MyBase.New(message)
            End Sub
        End Class
    End Namespace
End Namespace
