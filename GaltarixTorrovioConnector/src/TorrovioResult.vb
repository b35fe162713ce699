' Finds a ProcessInfo object anywhere inside a service result by reflection. It then walks the
' nested pyErrors, pyMessages and pyErrorMessage arrays and joins every innermost element's text
' into one exception. Any level that is missing, Nothing or not an array is skipped, so a result
' without errors, or with another shape, passes Check without throwing.
Imports System.Reflection
Imports Galtarix.Torrovio.ConnectorInterface.Exceptions

'/ Examines results returned from Torrovio service calls. Throws an exception if there are error messages present.
Class TorrovioResult
    ''' <summary>
    ''' Held as Object because its shape is discovered only by reflection.
    ''' </summary>
    Private _result As Object

    Public Sub New(ByVal result As Object)
        _result = result
    End Sub

    '/ Check the results for error messages, throwing an exception if any are found.
    Public Sub Check()
        If _result Is Nothing Then Return

        ' If no ProcessInfo is found, this is Nothing, and GetArrayNamed then returns Nothing, so
        ' Check returns.
        Dim processInfo = FindProcessInfoObject(_result)
        Dim pyErrors = GetArrayNamed(processInfo, "pyErrors")
        If pyErrors Is Nothing Then Return 'Invalid, or can't find name

        Dim sb = New Text.StringBuilder()

        For i As Integer = 0 To pyErrors.Length - 1
            Dim pyError = pyErrors.GetValue(i) '/ ProcessInfo-Errors-pyError
            Dim pyMessages = GetArrayNamed(pyError, "pyMessages")
            If pyMessages Is Nothing Then Continue For

            For j As Integer = 0 To pyMessages.Length - 1
                Dim pyErrorMessage = pyMessages.GetValue(j) '/ ProcessInfo-Errors-pyError-pyMessages-pyErrorMessage
                Dim pyErrorMessages = GetArrayNamed(pyErrorMessage, "pyErrorMessage")
                If pyErrorMessages Is Nothing Then Continue For

                For k As Integer = 0 To pyErrorMessages.Length - 1
                    Dim data = pyErrorMessages.GetValue(k) '/ ProcessInfo-Errors-pyError-pyMessages-pyErrorMessage-pyErrorMessage
                    ' Puts a line break between messages but not before the first, so messages "A"
                    ' and "B" give "A", a newline, then "B".
                    If sb.Length > 0 Then sb.AppendLine()
                    sb.Append(data.ToString())
                Next
            Next
        Next

        ' The exception is thrown only if at least one message added text.
        If sb.Length > 0 Then
            Throw New ProcessInfoException(sb.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Property lookup is case-sensitive and public only. A property that is missing, not an array,
    ''' or holds Nothing yields Nothing.
    ''' </summary>
    Private Function GetArrayNamed(ByVal instance As Object, ByVal name As String) As Array
        If instance Is Nothing Then Return Nothing

        Dim propInfo = instance.GetType().GetProperty(name)
        If propInfo IsNot Nothing AndAlso propInfo.PropertyType.IsArray Then
            Return DirectCast(propInfo.GetValue(instance, Nothing), Array)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches depth-first. Public instance fields are recursed into first, whatever their type.
    ''' Properties come next: a property named ProcessInfo in any casing ends the search for this
    ''' object, and its value is returned even when Nothing.
    ''' </summary>
    Private Function FindProcessInfoObject(ByVal result As Object) As Object
        If result Is Nothing Then Return Nothing

        '/ Recursively search for the Torrovio ProcessInfo Object
        For Each field As FieldInfo In result.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public)
            Dim processInfo = FindProcessInfoObject(field.GetValue(result))
            If processInfo IsNot Nothing Then Return processInfo
        Next

        For Each prop As PropertyInfo In result.GetType().GetProperties()
            If 0 = String.Compare("ProcessInfo", prop.Name, True) Then
                Return prop.GetValue(result, Nothing)
            ElseIf prop.PropertyType.IsClass AndAlso prop.PropertyType.Assembly.FullName = result.GetType().Assembly.FullName Then
                Dim processInfo = FindProcessInfoObject(prop.GetValue(result, Nothing))
                If processInfo IsNot Nothing Then Return processInfo
            End If
        Next
        Return Nothing
    End Function
End Class
