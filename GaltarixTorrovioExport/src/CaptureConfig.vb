' Implements IConfig for the export from CaptureConfig.txt in the assembly's own folder, reading
' the file once in the constructor. Keys are matched without regard to case, a later line with the
' same key wins, and lines starting with # or with no name before "=" are skipped. Debug,
' DebugFolder, MaxRetries and RequestTimeoutSeconds must be present, or the constructor throws.
' Data-type settings are parsed again on each lookup, under a "Field." or "Type." prefix.
Imports System.IO
Imports Galtarix.Torrovio.ConnectorInterface

''' <summary>
''' The export's settings, read from CaptureConfig.txt beside the assembly: one "Name=Value" line
''' each; data types as "Field.name" or "Type.name" = "ManagedTypeName|ToUniversal|Format".
''' </summary>
Public Class CaptureConfig
    Implements IConfig

    ''' <summary>
    ''' Matching without regard to case lets "debug=true" satisfy the "Debug" key.
    ''' </summary>
    Private ReadOnly _settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        ' CodeBase gives the assembly's own location, so the file is found beside the assembly
        ' whatever the process's current folder is.
        Dim folder = Path.GetDirectoryName(New Uri(GetType(CaptureConfig).Assembly.CodeBase).LocalPath)
        For Each line In File.ReadAllLines(Path.Combine(folder, "CaptureConfig.txt"))
            Dim pos = line.IndexOf("="c)
            ' The line is split at the first "=", so a value may itself contain "="; for example,
            ' "Format=a=b" gives the key Format the value "a=b".
            If pos > 0 AndAlso Not line.StartsWith("#") Then _settings(line.Substring(0, pos)) = line.Substring(pos + 1)
        Next
        Debug = Boolean.Parse(_settings("Debug"))
        ' A relative DebugFolder is taken from the assembly folder, while an absolute one replaces
        ' it through Path.Combine.
        DebugFolder = Path.Combine(folder, _settings("DebugFolder"))
        MaxRetries = Integer.Parse(_settings("MaxRetries"))
        RequestTimeoutSeconds = Integer.Parse(_settings("RequestTimeoutSeconds"))
    End Sub

    Public Property Debug() As Boolean Implements IConfig.Debug
    Public Property DebugFolder() As String Implements IConfig.DebugFolder
    Public Property MaxRetries() As Integer Implements IConfig.MaxRetries
    Public Property RequestTimeoutSeconds() As Integer Implements IConfig.RequestTimeoutSeconds

    Public Function GetDataTypeConfigByFieldName(ByVal name As String) As IDataTypeConfig Implements IConfig.GetDataTypeConfigByFieldName
        ' A field named Received, for example, is looked up as "Field.Received".
        Return GetDataTypeConfig("Field." & name)
    End Function

    Public Function GetDataTypeConfigByType(ByVal typeName As String) As IDataTypeConfig Implements IConfig.GetDataTypeConfigByType
        Return GetDataTypeConfig("Type." & typeName)
    End Function

    Private Function GetDataTypeConfig(ByVal key As String) As IDataTypeConfig
        Dim value As String = Nothing
        If Not _settings.TryGetValue(key, value) Then Return Nothing
        ' The value needs three parts separated by "|"; for example, "System.DateTime|True|s"
        ' gives the type System.DateTime, universal time on and the format "s".
        Dim parts = value.Split("|"c)
        Return New DataTypeConfig With {._managedTypeName = parts(0), ._toUniversal = Boolean.Parse(parts(1)), ._format = parts(2)}
    End Function

    ''' <summary>
    ''' Filled directly through its public fields by GetDataTypeConfig, and read-only through the
    ''' interface.
    ''' </summary>
    Private Class DataTypeConfig
        Implements IDataTypeConfig

        Public _managedTypeName As String
        Public _toUniversal As Boolean
        Public _format As String

        Public ReadOnly Property ManagedTypeName() As String Implements IDataTypeConfig.ManagedTypeName
            Get
                Return _managedTypeName
            End Get
        End Property

        Public ReadOnly Property ToUniversal() As Boolean Implements IDataTypeConfig.ToUniversal
            Get
                Return _toUniversal
            End Get
        End Property

        Public ReadOnly Property Format() As String Implements IDataTypeConfig.Format
            Get
                Return _format
            End Get
        End Property
    End Class
End Class
