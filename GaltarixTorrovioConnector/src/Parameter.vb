' Holds the values of one named, typed parameter, indexed by integer, and converts each value to
' the parameter's element type as it is stored. Values go into a dictionary, so indexes can be set
' in any order and with gaps. GetValue reads index 0 for single use, and GetValueArray builds a
' typed array in index order. When the constructor gets an array type, Type reports its element
' type, so conversion and array creation both work on elements.
Imports System.Collections.Generic
Imports Galtarix.Torrovio.ConnectorInterface

Public Class Parameter
    Implements IParameter


    ''' <summary>
    ''' Sparse map from index to converted value. Indexes 0 and 5 give two entries, with no slots
    ''' between them.
    ''' </summary>
    Private _value As New Dictionary(Of Integer, Object)
    Private _type As Type
    Private _name As String
    ''' <summary>
    ''' Kept apart from _type and only reported through IsArray; Type checks _type.IsArray instead.
    ''' </summary>
    Private _isArray As Boolean

    Public Sub New(ByVal type As System.Type, ByVal isArray As Boolean, ByVal name As String)
        _type = type
        _isArray = isArray
        _name = name
    End Sub

    Public ReadOnly Property Name() As String Implements ConnectorInterface.IParameter.Name
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property IsArray() As Boolean Implements ConnectorInterface.IParameter.IsArray
        Get
            Return _isArray
        End Get
    End Property

    ''' <summary>
    ''' For an array type the element type is tested, so String() counts as basic. Byte, SByte, Char
    ''' and Object give False. An enum is judged by its underlying type code.
    ''' </summary>
    Public Shared Function IsBasic(ByVal testType As Type) As Boolean
        Dim typeCode = Type.GetTypeCode(If(testType.IsArray, testType.GetElementType(), testType))
        Return _
            typeCode = TypeCode.Boolean OrElse typeCode = TypeCode.Int16 OrElse
            typeCode = TypeCode.UInt16 OrElse typeCode = TypeCode.Int32 OrElse
            typeCode = TypeCode.UInt32 OrElse typeCode = TypeCode.Int64 OrElse
            typeCode = TypeCode.UInt64 OrElse typeCode = TypeCode.Single OrElse
            typeCode = TypeCode.Double OrElse typeCode = TypeCode.Decimal OrElse
            typeCode = TypeCode.DateTime OrElse typeCode = TypeCode.String
    End Function

    ''' <summary>
    ''' Constructed with Integer(), this returns Integer, which is the type that ConvertValue and
    ''' GetValueArray use.
    ''' </summary>
    Public ReadOnly Property Type() As System.Type Implements ConnectorInterface.IParameter.Type
        Get
            If Not _type.IsArray Then
                Return _type
            End If
            Return _type.GetElementType()
        End Get
    End Property

    ''' <summary>
    ''' Setting the same index again overwrites it. A new index is added as Nothing before
    ''' conversion runs, so if conversion throws, that index keeps Nothing.
    ''' </summary>
    Public Sub SetValue(ByVal value As Object, ByVal index As Integer) Implements ConnectorInterface.IParameter.SetValue
        If Not _value.ContainsKey(index) Then
            _value.Add(index, Nothing)
        End If
        _value(index) = ConvertValue(value)
    End Sub

    Public Sub SetValue(value As Object)
        SetValue(value, 0)
    End Sub

    ''' <summary>
    ''' Throws KeyNotFoundException if index 0 was never set.
    ''' </summary>
    Friend Function GetValue() As Object
        Return _value(0)
    End Function

    ''' <summary>
    ''' Length is the number of entries, not the highest index plus one. Values set at indexes 0 and
    ''' 5 give a two-element array in key order.
    ''' </summary>
    Friend Function GetValueArray() As System.Array
        Dim returnValue As Array = Array.CreateInstance(Type, _value.Values.Count)
        ' An empty value of a value type (Nothing) takes the type's default.
        Dim empty As Object = If(Type.IsValueType, Activator.CreateInstance(Type), Nothing)
        ' For an Integer parameter, an empty string stored at index 1 becomes Nothing, and here
        ' becomes 0.
        Array.Copy(_value.OrderBy(Function(v) v.Key).Select(Function(v) If(v.Value, empty)).ToArray(), returnValue, returnValue.Length)
        Return returnValue
    End Function

    ''' <summary>
    ''' Nothing and empty strings both become Nothing. Other values go through Visual Basic's
    ''' conversion operators, so "12" becomes 12 for Int32, and 2.5 becomes 2 because CInt rounds to
    ''' even.
    ''' </summary>
    Protected Function ConvertValue(ByVal val As Object) As Object
        If val Is Nothing Then
            Return Nothing
        ElseIf TypeOf val Is String AndAlso String.IsNullOrEmpty(CStr(val)) Then
            Return Nothing
        End If

        ' Uses the element type. Type codes not listed, such as Byte or Object, fall through and
        ' return the value unchanged.
        Select Case Type.GetTypeCode(Type)
            Case TypeCode.Boolean
                Return CBool(val)
            Case TypeCode.Decimal
                Return CDec(val)
            Case TypeCode.Double
                Return CDbl(val)
            Case TypeCode.Int16
                Return CShort(val)
            Case TypeCode.Int32
                Return CInt(val)
            Case TypeCode.Int64
                Return CLng(val)
            Case TypeCode.Single
                Return CSng(val)
            Case TypeCode.String
                Return CStr(val)
            Case TypeCode.UInt16
                Return CUShort(val)
            Case TypeCode.UInt32
                Return CUInt(val)
            Case TypeCode.UInt64
                Return CULng(val)
            Case TypeCode.DateTime
                Return CDate(val)
        End Select
        Return val
    End Function
End Class
