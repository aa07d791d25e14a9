' Stands in for the Small Basic host's library: the arithmetic that the library calls.

Public NotInheritable Class Math
    Private Sub New()
    End Sub

    Public Shared Function Min(Number1 As Primitive, Number2 As Primitive) As Primitive
        Return Global.System.Math.Min(CDbl(Number1), CDbl(Number2))
    End Function

    ''' <summary>Halves go to the even neighbour, as System.Math.Round does: 2.5 gives 2.</summary>
    Public Shared Function Round(Number As Primitive) As Primitive
        Return Global.System.Math.Round(CDbl(Number))
    End Function
End Class
