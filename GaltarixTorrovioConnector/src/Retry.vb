' Counts network failures against a limit to decide whether a caller should retry or rethrow. The
' count is never reset, so one instance serves one operation.
Imports System.ServiceModel

Class Retry
    Private _maxRetries As Integer
    Private _retryCount As Integer

    Public Sub New(ByVal maxRetries As Integer)
        _maxRetries = maxRetries
    End Sub

    ''' <summary>
    ''' With maxRetries 2, the first two network failures return False and the third returns True.
    ''' Any other exception returns True at once and is not counted.
    ''' </summary>
    Public Function ShouldThrow(ByVal ex As Exception) As Boolean
        If IsNetworkException(ex) Then
            _retryCount += 1
            If _retryCount <= _maxRetries Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Function IsNetworkException(ex As Exception) As Boolean
        ' TypeOf also matches derived types, so FaultException and EndpointNotFoundException,
        ' which derive from CommunicationException, count as network failures.
        Return TypeOf ex Is TimeoutException Or TypeOf ex Is CommunicationException Or TypeOf ex Is System.Net.WebException
    End Function

End Class
