' Starts the service process from its build folder under stubs, deletes its store file first, and
' waits for the first line it writes before any test runs. The test classes share one process
' through IClassFixture, and it is killed on Dispose.
Imports System.Diagnostics
Imports System.IO

''' <summary>
''' Starts the web-service stand-in from stubs/ under Mono for the tests that call it.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' The WSDL address the service answers on, port 8731, which the tests pass to Connect.
    ''' </summary>
    Public Const Wsdl As String = "http://127.0.0.1:8731/svc?wsdl"
    Public ReadOnly StoreFile As String
    Private ReadOnly _process As Process

    Public Sub New()
        ' Five levels up from the test output folder reaches the repository root that holds stubs.
        Dim folder = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/TorrovioService/bin/Debug/net48"))
        StoreFile = Path.Combine(folder, "torrovio-store.txt")
        ' Deleting the store file means the tests read only lines written in this run; they take
        ' the last line as the latest store.
        File.Delete(StoreFile)
        _process = Process.Start(New ProcessStartInfo("mono", "TorrovioService.exe") With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the process writes its first line, which is taken as the sign that it is
        ' ready.
        _process.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the process ends it without a clean shutdown.
        _process.Kill()
    End Sub
End Class
