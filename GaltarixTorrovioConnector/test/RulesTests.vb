' Unit tests that need no service: they check Retry's choice between retrying and throwing,
' Parameter's text conversion and array filling, and TorrovioResult's search of a reply for error
' messages.
Imports System.ServiceModel

Public Class RulesTests

    <Fact>
    Public Sub Retry_CountsOnlyNetworkFailures()
        ' With two retries left, a timeout or a CommunicationException is retried, while a
        ' WebException is thrown at once.
        Dim retry As New Retry(2)
        Assert.False(retry.ShouldThrow(New TimeoutException()))
        Assert.False(retry.ShouldThrow(New CommunicationException()))
        Assert.True(retry.ShouldThrow(New System.Net.WebException()))
        ' A non-network error is thrown even when many retries remain.
        Assert.True(New Retry(5).ShouldThrow(New InvalidOperationException()))
    End Sub

    <Fact>
    Public Sub Parameter_ConvertsToItsType()
        Dim pages As New Parameter(GetType(Integer), False, "Pages")
        pages.SetValue("42")
        Assert.Equal(42, pages.GetValue())
        ' Empty text clears the value, so GetValue returns Nothing rather than 0.
        pages.SetValue("")
        Assert.Null(pages.GetValue())
        ' Text that cannot be converted to the parameter's type is refused when it is set, not
        ' later when the value is read.
        Assert.Throws(Of InvalidCastException)(Sub() pages.SetValue("many"))
    End Sub

    <Fact>
    Public Sub Parameter_ArrayHoldsOneElementPerIndexSet()
        Dim quantities As New Parameter(GetType(Integer()), True, "Quantity")
        quantities.SetValue("7", 3)
        quantities.SetValue("5", 0)
        ' Index 3 was set before index 0, yet the array holds just the two set values in index
        ' order, with no gaps.
        Assert.Equal(New Integer() {5, 7}, quantities.GetValueArray())
    End Sub

    <Fact>
    Public Sub TorrovioResult_FindsProcessInfoInAPropertyBesideAPublicField()
        Dim message As New ReplyMessage With {.pyErrorMessage = {"Title is required"}}
        ' Builds a reply with the messages at
        ' Body.ProcessInfo.pyErrors().pyMessages().pyErrorMessage().
        Dim reply As New Reply With {.Body = New ReplyBody With {.ProcessInfo = New ReplyInfo With {.pyErrors = {New ReplyError With {.pyMessages = {message}}}}}}
        Dim ex = Assert.Throws(Of Galtarix.Torrovio.ConnectorInterface.Exceptions.ProcessInfoException)(Sub() Call New TorrovioResult(reply).Check())
        Assert.Equal("Title is required", ex.Message)
    End Sub

    Public Class Reply
        ''' <summary>
        ''' The public field stands beside the Body property, and the search must still reach
        ''' ProcessInfo through that property.
        ''' </summary>
        Public ID As String = "7"
        Public Property Body As ReplyBody
    End Class

    Public Class ReplyBody
        Public Property ProcessInfo As ReplyInfo
    End Class

    Public Class ReplyInfo
        Public Property pyErrors As ReplyError()
    End Class

    Public Class ReplyError
        Public Property pyMessages As ReplyMessage()
    End Class

    Public Class ReplyMessage
        Public Property pyErrorMessage As String()
    End Class
End Class
