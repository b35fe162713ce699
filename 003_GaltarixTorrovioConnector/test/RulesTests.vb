Imports System.ServiceModel

Public Class RulesTests

    <Fact>
    Public Sub Retry_CountsOnlyNetworkFailures()
        Dim retry As New Retry(2)
        Assert.False(retry.ShouldThrow(New TimeoutException()))
        Assert.False(retry.ShouldThrow(New CommunicationException()))
        Assert.True(retry.ShouldThrow(New System.Net.WebException()))
        Assert.True(New Retry(5).ShouldThrow(New InvalidOperationException()))
    End Sub

    <Fact>
    Public Sub Parameter_ConvertsToItsType()
        Dim pages As New Parameter(GetType(Integer), False, "Pages")
        pages.SetValue("42")
        Assert.Equal(42, pages.GetValue())
        pages.SetValue("")
        Assert.Null(pages.GetValue())
        Assert.Throws(Of InvalidCastException)(Sub() pages.SetValue("many"))
    End Sub

    <Fact>
    Public Sub Parameter_ArrayHoldsOneElementPerIndexSet()
        Dim quantities As New Parameter(GetType(Integer()), True, "Quantity")
        quantities.SetValue("5", 0)
        quantities.SetValue("7", 3)
        Assert.Equal(New Integer() {5, 7}, quantities.GetValueArray())
    End Sub
End Class
