' Stands in for the Small Basic host's library: the value that Small Basic programs pass around.
Imports System.Globalization
Imports System.Text

''' <summary>
''' A Small Basic value, held as text. Numbers and truth values are read from that text. An array is
''' a run of "index=value;" entries, in the order they were added, where "\", "=" and ";" inside an
''' index or a value are escaped with "\".
''' </summary>
Public Structure Primitive
    Private ReadOnly _text As String

    Public Sub New(Text As String)
        _text = Text
    End Sub

    Public Sub New(Number As Double)
        _text = Number.ToString(CultureInfo.InvariantCulture)
    End Sub

    Public Overrides Function ToString() As String
        Return If(_text, "")
    End Function

    ''' <summary>Text that is not a number counts as 0.</summary>
    Private Function AsNumber() As Double
        Dim Number As Double
        Double.TryParse(ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, Number)
        Return Number
    End Function

    Public Overrides Function Equals(Other As Object) As Boolean
        Return TypeOf Other Is Primitive AndAlso String.Equals(ToString(), Other.ToString(), StringComparison.Ordinal)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ToString().GetHashCode()
    End Function

    Public Shared Function ConvertFromMap(Map As Dictionary(Of Primitive, Primitive)) As Primitive
        Dim Text As New StringBuilder()
        For Each Entry In Map
            Text.Append(Escape(Entry.Key)).Append("="c).Append(Escape(Entry.Value)).Append(";"c)
        Next
        Return New Primitive(Text.ToString())
    End Function

    ''' <summary>Each index of an array with its value, in order; text that is no array gives none.</summary>
    Public Shared Function ConvertToMap(Value As Primitive) As Dictionary(Of Primitive, Primitive)
        Dim Map As New Dictionary(Of Primitive, Primitive)
        Dim Text As String = Value.ToString()
        Dim Part As New StringBuilder()
        Dim Index As String = Nothing
        Dim i As Integer = 0
        While i < Text.Length
            If Text(i) = "\"c AndAlso i + 1 < Text.Length Then
                i += 1
                Part.Append(Text(i))
            ElseIf Text(i) = "="c AndAlso Index Is Nothing Then
                Index = Part.ToString()
                Part.Clear()
            ElseIf Text(i) = ";"c AndAlso Index IsNot Nothing Then
                Map(Index) = Part.ToString()
                Index = Nothing
                Part.Clear()
            Else
                Part.Append(Text(i))
            End If
            i += 1
        End While
        Return Map
    End Function

    Private Shared Function Escape(Value As Primitive) As String
        Return Value.ToString().Replace("\", "\\").Replace("=", "\=").Replace(";", "\;")
    End Function

    Public Shared Widening Operator CType(Value As String) As Primitive
        Return New Primitive(Value)
    End Operator

    Public Shared Widening Operator CType(Value As Double) As Primitive
        Return New Primitive(Value)
    End Operator

    Public Shared Widening Operator CType(Value As Boolean) As Primitive
        Return New Primitive(If(Value, "True", "False"))
    End Operator

    Public Shared Widening Operator CType(Value As Primitive) As String
        Return Value.ToString()
    End Operator

    Public Shared Widening Operator CType(Value As Primitive) As Integer
        Return CInt(Value.AsNumber())
    End Operator

    Public Shared Widening Operator CType(Value As Primitive) As Double
        Return Value.AsNumber()
    End Operator

    Public Shared Widening Operator CType(Value As Primitive) As Boolean
        Return String.Equals(Value.ToString(), "True", StringComparison.OrdinalIgnoreCase)
    End Operator

    ''' <summary>
    ''' This stub always adds as numbers, so "a" + "b" gives 0, unlike Small Basic, where + joins
    ''' the two texts when either side is not a number.
    ''' </summary>
    Public Shared Operator +(Left As Primitive, Right As Primitive) As Primitive
        Return New Primitive(Left.AsNumber() + Right.AsNumber())
    End Operator

    Public Shared Operator -(Left As Primitive, Right As Primitive) As Primitive
        Return New Primitive(Left.AsNumber() - Right.AsNumber())
    End Operator

    Public Shared Operator *(Left As Primitive, Right As Primitive) As Primitive
        Return New Primitive(Left.AsNumber() * Right.AsNumber())
    End Operator

    Public Shared Operator -(Value As Primitive) As Primitive
        Return New Primitive(-Value.AsNumber())
    End Operator

    Public Shared Operator &(Left As Primitive, Right As Primitive) As Primitive
        Return New Primitive(Left.ToString() & Right.ToString())
    End Operator

    Public Shared Operator <(Left As Primitive, Right As Primitive) As Boolean
        Return Left.AsNumber() < Right.AsNumber()
    End Operator

    Public Shared Operator >(Left As Primitive, Right As Primitive) As Boolean
        Return Left.AsNumber() > Right.AsNumber()
    End Operator
End Structure
