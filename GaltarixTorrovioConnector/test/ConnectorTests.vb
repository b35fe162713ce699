' Runs the connector against the service that ServiceFixture starts, sharing one process across
' the class through IClassFixture. The tests check the operations listed, the flattening of array
' members into "Items().Member" parameters, the values the service stores, the numbered debug
' files and service errors raised as ProcessInfoException. They also check retries on a request
' that times out and a refused login.
Imports System.IO
Imports Galtarix.Torrovio.ConnectorInterface

Public Class ConnectorTests
    Implements IClassFixture(Of ServiceFixture)

    Private ReadOnly _service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        _service = service
    End Sub

    Private Function Connect() As IConnector
        Dim connector As IConnector = New Global.Galtarix.Torrovio.Connector.Connector
        connector.Connect("torrovio", "secret", ServiceFixture.Wsdl)
        Return connector
    End Function

    ''' <summary>Connects again with each call written to debugFolder.</summary>
    Private Function ConnectWithDebug(debugFolder As String) As IConnector
        Dim connector = Connect()
        connector.Config.Debug = True
        connector.Config.DebugFolder = debugFolder
        ' Connects again so the new parser is built from the config that now has Debug on, since
        ' the first Connect ran with the defaults.
        connector.Connect("torrovio", "secret", ServiceFixture.Wsdl)
        Return connector
    End Function

    <Fact>
    Public Sub Connect_ListsOperationsWithParameters()
        Dim methods = Connect().GetMethods()
        ' Sorted so the test does not depend on the order the service declares its operations in.
        Assert.Equal({"LookupDocument", "StoreDocument"}, methods.Keys.OrderBy(Function(k) k))
        Dim names = methods("StoreDocument").Parameters.Select(Function(p) p.Name).ToArray()
        ' Plain members keep their names, and each member of the Items class array becomes its own
        ' parameter with an "Items()." prefix.
        Assert.Equal({"DocumentId", "Title", "Pages", "Received", "Tags", "Items().Name", "Items().Quantity"}, names)
        ' A flattened member is an array parameter that holds one value per row.
        Assert.True(methods("StoreDocument").Parameters.Single(Function(p) p.Name = "Items().Name").IsArray)
    End Sub

    <Fact>
    Public Sub Execute_StoresValuesAndWritesDebugPair()
        ' A new folder per test keeps the debug files numbered from 00000001.
        Dim debugFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim method = ConnectWithDebug(debugFolder).GetMethods()("StoreDocument")
        Dim params = method.Parameters.ToDictionary(Function(p) p.Name)
        params("DocumentId").SetValue("DOC-7", 0)
        params("Title").SetValue("Invoice", 0)
        ' Values are given as text and converted to each parameter's type, so "3" becomes the
        ' integer 3.
        params("Pages").SetValue("3", 0)
        params("Received").SetValue("2026-12-24 10:00:00", 0)
        params("Items().Name").SetValue("Bolt", 0)
        ' Index 1 adds a second Items row; Quantity is set only for row 0, so row 1 is stored with
        ' the default 0.
        params("Items().Name").SetValue("Nut", 1)
        params("Items().Quantity").SetValue("5", 0)
        method.Execute()

        Dim stored = File.ReadAllLines(_service.StoreFile).Last()
        Assert.Contains("DocumentId=DOC-7", stored)
        Assert.Contains("Title=Invoice", stored)
        Assert.Contains("Pages=3", stored)
        ' The stored value shows the text was sent in xs:dateTime form, with a T between date and
        ' time.
        Assert.Contains("Received=2026-12-24T10:00:00", stored)
        Assert.Contains("Items=Name:Bolt,Quantity:5|Name:Nut,Quantity:0", stored)
        ' One in/out pair is written per call, numbered in call order.
        Assert.True(File.Exists(Path.Combine(debugFolder, "00000001in.xml")))
        Assert.True(File.Exists(Path.Combine(debugFolder, "00000001out.xml")))
    End Sub

    <Fact>
    Public Sub Execute_EmptyFirstFieldWithDebug_ThrowsServiceMessageAndWritesDebugPair()
        Dim debugFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim method = ConnectWithDebug(debugFolder).GetMethods()("StoreDocument")
        ' Only Title is set, so DocumentId goes out empty and the service answers with an error
        ' message instead of storing.
        method.Parameters.Single(Function(p) p.Name = "Title").SetValue("Invoice", 0)
        ' The service's message becomes the exception text, and the debug pair is still written
        ' for the failed call.
        Dim ex = Assert.Throws(Of Exceptions.ProcessInfoException)(Function() method.Execute())
        Assert.Equal("DocumentId is required", ex.Message)
        Assert.True(File.Exists(Path.Combine(debugFolder, "00000001in.xml")))
        Assert.True(File.Exists(Path.Combine(debugFolder, "00000001out.xml")))
    End Sub

    <Fact>
    Public Sub Execute_ServiceTimesOut_RetriesEachNetworkFailure()
        ' The stand-in's WSDL, pointed at a listener that takes each call and never answers.
        Dim wsdl = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".wsdl")
        ' Copies the service's WSDL next to the store file with ADDRESS pointing at port 8738, so
        ' the call goes to the listener below.
        File.WriteAllText(wsdl, File.ReadAllText(Path.Combine(Path.GetDirectoryName(_service.StoreFile), "TorrovioService.wsdl")).Replace("ADDRESS", "http://127.0.0.1:8738/svc"))
        ' The listener accepts each connection but never reads or answers it, so every attempt
        ' waits out the request timeout.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8738)
        Dim calls = 0
        listener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do
                                         listener.AcceptTcpClient()
                                         calls += 1
                                     Loop
                                 End Sub)
        Dim connector As IConnector = New Global.Galtarix.Torrovio.Connector.Connector
        ' A one-second timeout keeps the three attempts short.
        connector.Config.RequestTimeoutSeconds = 1
        connector.Connect("", "", New Uri(wsdl).AbsoluteUri)
        Assert.Throws(Of TimeoutException)(Function() connector.GetMethods()("LookupDocument").Execute())
        listener.Stop()
        ' Three connections are the first attempt plus the default MaxRetries of 2.
        Assert.Equal(3, calls)
    End Sub

    <Fact>
    Public Sub Connect_WrongPassword_Fails()
        Dim connector As IConnector = New Global.Galtarix.Torrovio.Connector.Connector
        ' Connect itself fails on bad credentials, before any method is listed.
        Assert.ThrowsAny(Of Exception)(Sub() connector.Connect("torrovio", "wrong", ServiceFixture.Wsdl))
    End Sub
End Class
