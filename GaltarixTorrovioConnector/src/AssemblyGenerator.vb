' Downloads a WSDL with the given credentials, follows every import and schema include it names,
' and collects them all into one MetadataSet. A WsdlImporter turns that set into contract
' descriptions, a ServiceContractGenerator writes a client class for each into a single CodeDOM
' unit, and the C# provider compiles that unit into an in-memory assembly. The importer is kept so
' callers can read it once GenerateProxyAssembly has run; before that call it is Nothing. A failed
' download, a non-warning import error or a compile error is rethrown as an ApplicationException
' that carries the WSDL address.
Imports System.CodeDom.Compiler
Imports System.Net
Imports System.Reflection
Imports System.ServiceModel.Description
Imports Galtarix.Torrovio.ConnectorInterface
Imports WsdlDescription = System.Web.Services.Description.ServiceDescription
Imports XmlSchema = System.Xml.Schema.XmlSchema

''' <summary>
''' Reads a WSDL and the schemas it imports, and compiles a client for its contracts in memory.
''' </summary>
Public Class AssemblyGenerator
    Private _wsdlUri As Uri
    Private _credentials As NetworkCredential
    Private _config As IConfig
    ''' <summary>
    ''' Set by GenerateProxyAssembly and replaced on each call, so it always belongs to the last
    ''' generated assembly.
    ''' </summary>
    Private _wsdlImporter As WsdlImporter

    Public Sub New(ByVal wsdlUri As Uri, ByVal credentials As NetworkCredential, ByVal config As IConfig)
        _wsdlUri = wsdlUri
        _credentials = credentials
        _config = config
    End Sub

    ''' <summary>
    ''' Gives access to the importer of the last generation, including its Errors list, where
    ''' warnings stay after a successful build.
    ''' </summary>
    Public ReadOnly Property WsdlImporter() As WsdlImporter
        Get
            Return _wsdlImporter
        End Get
    End Property

    Public Function GenerateProxyAssembly() As Assembly
        Try
            Dim metadata As New System.ServiceModel.Description.MetadataSet()
            Using client As New WebClient()
                client.Credentials = _credentials
                ' A fresh set for each generation means every address is fetched once per build,
                ' even when documents import each other in a cycle.
                AddDocument(client, _wsdlUri, metadata, New HashSet(Of String))
            End Using
            _wsdlImporter = New WsdlImporter(metadata)
            Dim generator As New ServiceContractGenerator()
            ' ClientClass adds a client class beside each contract interface, which is what
            ' callers of the compiled assembly instantiate.
            generator.Options = ServiceContractGenerationOptions.ClientClass
            For Each contract As ContractDescription In _wsdlImporter.ImportAllContracts()
                generator.GenerateServiceContractType(contract)
            Next
            ' Warnings are ignored here, and only real errors stop the build; their messages are
            ' joined one per line into the exception text.
            Dim importErrors = _wsdlImporter.Errors.Where(Function(e) Not e.IsWarning).Select(Function(e) e.Message).ToArray()
            If importErrors.Length > 0 Then
                Throw New InvalidOperationException(String.Join(Environment.NewLine, importErrors))
            End If

            ' These are the assemblies the generated C# code is compiled against; any type it uses
            ' from another assembly would fail to compile.
            Dim parameters As New CompilerParameters(New String() {"System.dll", "System.ServiceModel.dll", "System.Runtime.Serialization.dll", "System.Xml.dll", "System.Configuration.dll"})
            parameters.GenerateInMemory = True
            Using provider As New Microsoft.CSharp.CSharpCodeProvider()
                ' TargetCompileUnit holds every contract generated above, so all of them end up in
                ' one assembly.
                Dim results = provider.CompileAssemblyFromDom(parameters, generator.TargetCompileUnit)
                If results.Errors.HasErrors Then
                    Throw New InvalidOperationException(String.Join(Environment.NewLine, results.Errors.Cast(Of CompilerError).Select(Function(e) e.ToString())))
                End If
                Return results.CompiledAssembly
            End Using
        Catch ex As Exception
            ' The original exception is kept as InnerException; its message is also placed in the
            ' CreateProxyFailed text, next to the WSDL address.
            Throw New ApplicationException(String.Format(My.Resources.CreateProxyFailed, _wsdlUri, ex.Message), ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds the WSDL or schema at the address, then every WSDL and schema it imports, each once.
    ''' </summary>
    Private Sub AddDocument(ByVal client As WebClient, ByVal address As Uri, ByVal metadata As System.ServiceModel.Description.MetadataSet, ByVal seen As HashSet(Of String))
        ' HashSet.Add returns False for an address already seen, which ends the recursion for
        ' repeated imports and for import cycles.
        If Not seen.Add(address.AbsoluteUri) Then Return
        ' The whole document is downloaded as text with the client's credentials before it is
        ' parsed.
        Using reader = Xml.XmlReader.Create(New IO.StringReader(client.DownloadString(address)))
            reader.MoveToContent()
            ' The namespace of the root element decides the reader: the XML Schema namespace means
            ' a standalone schema, and anything else is read as a WSDL.
            If reader.NamespaceURI = XmlSchema.Namespace Then
                Dim schema = XmlSchema.Read(reader, Nothing)
                metadata.MetadataSections.Add(MetadataSection.CreateFromSchema(schema))
                For Each include As System.Xml.Schema.XmlSchemaExternal In schema.Includes
                    If Not String.IsNullOrEmpty(include.SchemaLocation) Then
                        AddDocument(client, New Uri(address, include.SchemaLocation), metadata, seen)
                    End If
                Next
            Else
                Dim description = WsdlDescription.Read(reader)
                metadata.MetadataSections.Add(MetadataSection.CreateFromServiceDescription(description))
                For Each import As System.Web.Services.Description.Import In description.Imports
                    AddDocument(client, New Uri(address, import.Location), metadata, seen)
                Next
                ' Inline schemas in the WSDL's types section are already part of the description,
                ' so only their external includes are fetched.
                For Each schema As XmlSchema In description.Types.Schemas
                    For Each include As System.Xml.Schema.XmlSchemaExternal In schema.Includes
                        If Not String.IsNullOrEmpty(include.SchemaLocation) Then
                            AddDocument(client, New Uri(address, include.SchemaLocation), metadata, seen)
                        End If
                    Next
                Next
            End If
        End Using
    End Sub
End Class
