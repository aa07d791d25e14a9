' Stands in for the Small Basic host's library: named stacks of values.

''' <summary>Stacks that Small Basic programs reach by name.</summary>
Public NotInheritable Class Stack
    Private Shared ReadOnly _stacks As New Dictionary(Of String, Global.System.Collections.Generic.Stack(Of Primitive))

    Private Sub New()
    End Sub

    Private Shared Function Named(StackName As Primitive) As Global.System.Collections.Generic.Stack(Of Primitive)
        Dim Values As Global.System.Collections.Generic.Stack(Of Primitive) = Nothing
        If Not _stacks.TryGetValue(StackName, Values) Then
            Values = New Global.System.Collections.Generic.Stack(Of Primitive)
            _stacks.Add(StackName, Values)
        End If
        Return Values
    End Function

    Public Shared Sub PushValue(StackName As Primitive, Value As Primitive)
        Named(StackName).Push(Value)
    End Sub

    ''' <summary>An empty stack gives an empty value.</summary>
    Public Shared Function PopValue(StackName As Primitive) As Primitive
        Dim Values = Named(StackName)
        Return If(Values.Count = 0, New Primitive(""), Values.Pop())
    End Function

    Public Shared Function GetCount(StackName As Primitive) As Primitive
        Return Named(StackName).Count
    End Function
End Class
