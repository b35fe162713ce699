' Builds a callable service client from a WSDL. The constructor generates a proxy assembly and
' matches each imported contract to its generated interface and its ClientBase-derived client
' class. It then picks a working endpoint for each client class and wraps each interface method in
' a Method, keyed by name. Execute calls a method through a fresh client on the stored endpoint,
' retries network failures up to the configured limit, and can log the request and response to the
' debug folder. Execute needs the endpoint that FindValidEndpoint stored for its client type.
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Galtarix.Torrovio.ConnectorInterface

Public Class WsdlParser
    ''' <summary>
    ''' Keyed by each Method's Name. Dictionary.Add throws if two contracts produce the same name.
    ''' </summary>
    Private _methods As New Dictionary(Of String, IMethod)
    ''' <summary>
    ''' Stays Nothing when no username is given, and then CreateInstance leaves binding security
    ''' untouched.
    ''' </summary>
    Private _networkCredentials As NetworkCredential
    ''' <summary>
    ''' One chosen endpoint per client class, written by FindValidEndpoint and read by every
    ''' Execute.
    ''' </summary>
    Private _endpoint As New Dictionary(Of Type, ServiceEndpoint)
    Private _config As IConfig

    ''' <summary>
    ''' Increments only while debugging, to number log files for this instance.
    ''' </summary>
    Dim _callNumber As Integer

    ''' <summary>
    ''' With an empty username the password is ignored. Construction connects to the service, so it
    ''' throws if no endpoint opens.
    ''' </summary>
    Public Sub New(ByVal wsdlPath As Uri, username As String, password As String, config As IConfig)
        _config = config
        If Not String.IsNullOrEmpty(username) Then
            _networkCredentials = New NetworkCredential(username, password)
        End If
        Dim generator = New AssemblyGenerator(wsdlPath, _networkCredentials, _config)
        Dim generatedAssembly = generator.GenerateProxyAssembly()

        For Each contractDescription As ContractDescription In generator.WsdlImporter.ImportAllContracts()
            ' Matches the contract name against the interface's
            ' ServiceContractAttribute.ConfigurationName.
            Dim interfacePortType As Type = FindInterface(generatedAssembly.GetExportedTypes(), contractDescription.Name) '/ Get the interface
            Dim clientType As Type = FindClass(generatedAssembly.GetExportedTypes(), interfacePortType) '/ Get the class
            FindValidEndpoint(wsdlPath, generator.WsdlImporter, clientType)
            For Each interfaceMethod As MethodInfo In interfacePortType.GetMethods()
                ' Keeps only methods that the port interface itself declares.
                If interfaceMethod.DeclaringType.Name = interfacePortType.Name Then
                    Dim newMethod = New Method(interfaceMethod, Me, clientType)
                    _methods.Add(newMethod.Name, newMethod)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Picks classes whose base type name starts with ClientBase and contains the interface name,
    ''' as in ClientBase(Of IFoo). A substring match could also hit IFooBar, so the class must also
    ''' implement an interface with exactly that name. Returns Nothing if none does.
    ''' </summary>
    Private Function FindClass(exportedTypes As Type(), interfacePortType As Type) As Type
        If interfacePortType Is Nothing Then Return Nothing

        Dim types As IEnumerable(Of Type) = From t In exportedTypes Where t.IsClass AndAlso t.BaseType.FullName.StartsWith("System.ServiceModel.ClientBase") AndAlso t.BaseType.FullName.Contains(interfacePortType.Name) Select t
        If types IsNot Nothing Then
            For Each classType In types
                Dim portInterface = (From t In classType.GetInterfaces() Where t.Name.Equals(interfacePortType.Name)).FirstOrDefault()
                If portInterface IsNot Nothing Then
                    Return classType
                End If
            Next
        End If
        Return Nothing
    End Function

    Private Function FindInterface(exportedTypes As Type(), serviceContractName As String) As Type
        For Each exportedType As Type In exportedTypes
            ' The attribute is matched by type full name, then cast.
            Dim attribute = (From a In exportedType.GetCustomAttributes(True) Where a.GetType().FullName = "System.ServiceModel.ServiceContractAttribute" Select a).FirstOrDefault()

            If attribute IsNot Nothing Then
                Dim contractAttribute = CType(attribute, ServiceContractAttribute)

                If contractAttribute.ConfigurationName = serviceContractName Then
                    Return exportedType
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the client through its (Binding, EndpointAddress) constructor. With credentials on a
    ''' BasicHttpBinding, an https address uses Transport security and anything else uses
    ''' TransportCredentialOnly, both with Basic authentication. The same credential fills the
    ''' digest, username and Windows slots, so whichever one the binding uses finds it.
    ''' </summary>
    Private Function CreateInstance(ByVal instanceType As Type, ByVal binding As Binding, ByVal endpointAddress As EndpointAddress) As System.ServiceModel.ICommunicationObject
        Dim instance As ICommunicationObject = CType(Activator.CreateInstance(instanceType, New Object() {binding, endpointAddress}), ICommunicationObject)
        If _networkCredentials IsNot Nothing Then
            If TypeOf binding Is BasicHttpBinding Then
                Dim httpBinding = CType(binding, BasicHttpBinding)
                If endpointAddress.Uri.Scheme = "https" Then
                    httpBinding.Security.Mode = BasicHttpSecurityMode.Transport
                Else
                    httpBinding.Security.Mode = BasicHttpSecurityMode.TransportCredentialOnly

                End If
                httpBinding.Security.Transport.ClientCredentialType = System.ServiceModel.HttpClientCredentialType.Basic
            End If
            Dim prop = instance.GetType().GetProperty("ClientCredentials", GetType(ClientCredentials))
            Dim credentials As ClientCredentials = DirectCast(prop.GetValue(instance, Nothing), ClientCredentials)
            credentials.HttpDigest.ClientCredential = _networkCredentials
            credentials.UserName.UserName = _networkCredentials.UserName
            credentials.UserName.Password = _networkCredentials.Password
            credentials.Windows.AllowedImpersonationLevel = TokenImpersonationLevel.Impersonation
            credentials.Windows.ClientCredential = _networkCredentials
        End If
        ' The binding object belongs to the endpoint, so these settings persist across calls.
        ' RequestTimeoutSeconds 90 gives 1 minute 30.
        binding.SendTimeout = New TimeSpan(0, 0, _config.RequestTimeoutSeconds)
        binding.ReceiveTimeout = New TimeSpan(0, 0, _config.RequestTimeoutSeconds)
        Return instance

    End Function

    Public Function GetMethods() As Dictionary(Of String, IMethod)
        Return _methods
    End Function

    ''' <summary>
    ''' params must hold at least one element; params(0) is used only as the logged request. A new
    ''' Retry per call means MaxRetries 3 allows up to four attempts. Reflection wraps service
    ''' exceptions in TargetInvocationException, so the inner exception is what Retry judges and
    ''' what is rethrown.
    ''' </summary>
    Public Function Execute(ByVal instanceType As Type, ByVal methodInfo As MethodInfo, ByVal params() As Object) As Object
        Dim request = params(0)
        Dim result As Object = Nothing

        Try
            Dim retryCounter As Retry = New Retry(_config.MaxRetries)
            Do While True
                Try
                    result = Me.Invoke(instanceType, _endpoint(instanceType), methodInfo, params)
                    Return result
                Catch ex As Exception
                    ' Keeps the first failure. If every attempt fails, the debug output is the
                    ' first exception, not the last.
                    If result Is Nothing Then
                        result = ex
                    End If
                    If retryCounter.ShouldThrow(If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex)) Then
                        If TypeOf ex Is TargetInvocationException Then
                            Throw ex.InnerException
                        Else
                            Throw
                        End If
                    End If
                End Try
            Loop
        Finally
            ' Runs once per Execute, after the final attempt, whether it succeeded or threw.
            DebugLog(request, result)
        End Try
    End Function

    ''' <summary>
    ''' Each metadata endpoint is inserted at position 0, so resolved endpoints A and B end up in
    ''' the order B, A, ahead of the WSDL endpoints. Metadata resolution failures are ignored.
    ''' </summary>
    Private Sub FindValidEndpoint(wsdlPath As Uri, wsdlImporter As WsdlImporter, instanceType As Type)
        '/ Build a collection of endpoints, with published and configfile endpoints
        '/ first, followed by a default based on the WSDL location.

        Dim serviceEndpoints As ServiceEndpointCollection = wsdlImporter.ImportAllEndpoints()
        Try
            Dim metadataEndpoints As ServiceEndpointCollection = MetadataResolver.Resolve(
                instanceType, wsdlPath, MetadataExchangeClientMode.HttpGet)
            For Each endpoint As ServiceEndpoint In metadataEndpoints
                serviceEndpoints.Insert(0, endpoint)
            Next
        Catch
        End Try

        Dim address = wsdlPath.AbsoluteUri
        Dim queryIndex = address.IndexOf("?")
        If queryIndex > 0 Then
            address = address.Substring(0, queryIndex)
        End If

        serviceEndpoints.Add(New ServiceEndpoint(
            New ContractDescription("wsdlBased"),
            New BasicHttpBinding(),
            New EndpointAddress(address)
            ))

        '/ Run the endpoints, returning as soon as one successfully connects.
        '/ If none connect, re-throw the last exception. This ensures that
        '/ the "best" exception is filtered to the user.
        For i As Integer = 0 To serviceEndpoints.Count - 1
            Try
                Invoke(instanceType, serviceEndpoints(i), Nothing, Nothing)
                _endpoint(instanceType) = serviceEndpoints(i)
                Exit For
            Catch ex As Exception
                ' The fallback endpoint is always last, so the list is never empty. Earlier
                ' failures are dropped, and only the last endpoint's exception is rethrown,
                ' unwrapped.
                If (i + 1) = serviceEndpoints.Count Then
                    If TypeOf ex Is TargetInvocationException Then
                        Throw ex.InnerException
                    End If
                    Throw
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Creates, opens and closes a new client on every call. On timeout, communication or
    ''' invocation errors it aborts the client instead of closing it. Other exceptions pass through
    ''' without Abort. With methodInfo Nothing it only checks that a connection opens.
    ''' </summary>
    Private Function Invoke(ByVal instanceType As Type, ByVal endpoint As ServiceEndpoint, ByVal methodInfo As MethodInfo, ByVal params() As Object) As Object
        Dim instance = CreateInstance(instanceType, endpoint.Binding, endpoint.Address)
        Try
            instance.Open()
            If methodInfo IsNot Nothing Then
                Dim result = methodInfo.Invoke(instance, params)
                instance.Close()
                Return result
            Else
                '/ Open-Close is intended to check the credentials if no method has been specified.
                instance.Close()
                Return Nothing
            End If
        Catch ex As TimeoutException
            instance.Abort()
            Throw
        Catch ex As CommunicationException
            instance.Abort()
            Throw
        Catch ex As TargetInvocationException
            instance.Abort()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' File names are the call number padded to eight digits plus "in" or "out", so the third call
    ''' writes 00000003in.xml and 00000003out.xml. The count starts again for each instance, and
    ''' FileMode.Create overwrites earlier files of the same name.
    ''' </summary>
    Private Sub DebugLog(ByVal input As Object, ByVal output As Object)
        If _config.Debug Then
            Directory.CreateDirectory(_config.DebugFolder)
            _callNumber += 1
            Dim fileNamePrefix As String = _callNumber.ToString("d8")
            Serialize(fileNamePrefix & "in", input)
            Serialize(fileNamePrefix & "out", output)
        End If
    End Sub

    ''' <summary>
    ''' An exception is written as its ToString text. Any other value is serialized by its runtime
    ''' type into indented UTF-8 XML, with no byte order mark.
    ''' </summary>
    Private Sub Serialize(ByVal fileName As String, ByVal value As Object)
        Dim filePath = Path.Combine(_config.DebugFolder, fileName & ".xml")

        Using fs As New FileStream(filePath, FileMode.Create)
            If TypeOf value Is Exception Then
                Using sw As New StreamWriter(fs, New UTF8Encoding)
                    sw.Write(value.ToString())
                End Using

            ElseIf value IsNot Nothing Then
                ' Nothing, such as an element left empty, leaves the file empty.
                Using writer As New XmlTextWriter(fs, New UTF8Encoding) With {
                    .Formatting = Formatting.Indented
                }
                    Dim serializer As New XmlSerializer(value.GetType())
                    serializer.Serialize(writer, value)
                End Using
            End If
        End Using
    End Sub
End Class
