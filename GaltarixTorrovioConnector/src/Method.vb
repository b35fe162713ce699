Imports System.Reflection
Imports Galtarix.Torrovio.ConnectorInterface

''' <summary>
''' One operation of the service. Its parameters are the members of the request, plain types and
''' arrays of them as they are, and the members of an array of a class as "Element().Member".
''' </summary>
Public Class Method
    Implements IMethod

    Private _methodInfo As MethodInfo
    Private _parser As WsdlParser
    Private _instanceType As Type
    Private _parameters As List(Of Parameter)

    Public Sub New(ByVal methodInfo As MethodInfo, ByVal parser As WsdlParser, ByVal instanceType As Type)
        _methodInfo = methodInfo
        _parser = parser
        _instanceType = instanceType
        _parameters = CreateParameters()
    End Sub

    Public ReadOnly Property Name() As String Implements IMethod.Name
        Get
            Return _methodInfo.Name
        End Get
    End Property

    Public ReadOnly Property Parameters() As IEnumerable(Of IParameter) Implements IMethod.Parameters
        Get
            Return _parameters
        End Get
    End Property

    ''' <summary>
    ''' The writable public properties of a generated class, leaving out the serializer's own.
    ''' </summary>
    Private Shared Function Members(ByVal t As Type) As IEnumerable(Of PropertyInfo)
        Return From p In t.GetProperties()
               Where p.CanWrite AndAlso p.PropertyType IsNot GetType(Runtime.Serialization.ExtensionDataObject)
    End Function

    Private Shared Function IsClassArray(ByVal t As Type) As Boolean
        Return t.IsArray AndAlso Not Parameter.IsBasic(t) AndAlso t.GetElementType().IsClass AndAlso Not t.GetElementType().IsArray
    End Function

    Private Function CreateParameters() As List(Of Parameter)
        Dim list As New List(Of Parameter)
        For Each member In _methodInfo.GetParameters()
            If Parameter.IsBasic(member.ParameterType) Then
                list.Add(New Parameter(member.ParameterType, member.ParameterType.IsArray, member.Name))
            ElseIf IsClassArray(member.ParameterType) Then
                For Each element In Members(member.ParameterType.GetElementType())
                    If Parameter.IsBasic(element.PropertyType) AndAlso Not element.PropertyType.IsArray Then
                        list.Add(New Parameter(element.PropertyType, True, member.Name & "()." & element.Name))
                    End If
                Next
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' Throws for an operation with output parameters, and for a member nested deeper than an
    ''' array of a class of plain members.
    ''' </summary>
    Public Sub Validate() Implements IMethod.Validate
        For Each member In _methodInfo.GetParameters()
            If member.ParameterType.IsByRef Then
                Throw New NotSupportedException(String.Format(My.Resources.UnsupportedMethodError, Name))
            End If
            If Parameter.IsBasic(member.ParameterType) Then Continue For
            If Not IsClassArray(member.ParameterType) OrElse
               Members(member.ParameterType.GetElementType()).Any(Function(e) Not Parameter.IsBasic(e.PropertyType) OrElse e.PropertyType.IsArray) Then
                Throw New NotSupportedException(String.Format(My.Resources.UnsupportedNestingError, Name, member.Name))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the request from the values set on the parameters, calls the service and checks its
    ''' answer. The values are cleared afterwards, so the next call starts empty.
    ''' </summary>
    Public Function Execute() As Object Implements IMethod.Execute
        Validate()
        Dim values = _parameters.ToDictionary(Function(p) p.Name)
        _parameters = CreateParameters()
        Dim request As New List(Of Object)

        For Each member In _methodInfo.GetParameters()
            Dim value As Object = Nothing
            If Parameter.IsBasic(member.ParameterType) Then
                Dim param = values(member.Name)
                If member.ParameterType.IsArray Then
                    value = param.GetValueArray()
                ElseIf param.GetValueArray().Length > 0 Then
                    value = param.GetValue()
                End If
            Else
                Dim elementType = member.ParameterType.GetElementType()
                Dim columns = Members(elementType).ToDictionary(Function(e) e, Function(e) values(member.Name & "()." & e.Name).GetValueArray())
                Dim rows = Array.CreateInstance(elementType, If(columns.Count = 0, 0, columns.Values.Max(Function(c) c.Length)))
                For i As Integer = 0 To rows.Length - 1
                    Dim row = Activator.CreateInstance(elementType)
                    For Each column In columns
                        If i < column.Value.Length AndAlso column.Value.GetValue(i) IsNot Nothing Then column.Key.SetValue(row, column.Value.GetValue(i), Nothing)
                    Next
                    rows.SetValue(row, i)
                Next
                value = rows
            End If
            ' A value type left empty takes its default, since the call cannot pass Nothing.
            If value Is Nothing AndAlso member.ParameterType.IsValueType Then value = Activator.CreateInstance(member.ParameterType)
            request.Add(value)
        Next

        Dim result = _parser.Execute(_instanceType, _methodInfo, request.ToArray())
        Call New TorrovioResult(result).Check()
        Return result
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other = TryCast(obj, Method)
        Return other IsNot Nothing AndAlso other.Name = Name
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Name.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
