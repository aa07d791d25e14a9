''' <summary>
''' Small helpers that the library's modules share.
''' </summary>
Friend Module FCExtensions
    ''' <summary>
    ''' Runs S on a background thread, Times times (-1 for no end), waiting TimeToWait milliseconds
    ''' between runs.
    ''' </summary>
    Friend Class ThreadStart
        Public S As Action
        Public Times As Integer
        Public TimeToWait As Integer

        Public Sub Start()
            Dim Runner As New System.Threading.Thread(AddressOf Run)
            ' A background thread does not keep the program alive once the program ends.
            Runner.IsBackground = True
            Runner.Start()
        End Sub

        Private Sub Run()
            Dim Done As Integer = 0
            While Times = -1 OrElse Done < Times
                S()
                Done += 1
                System.Threading.Thread.Sleep(TimeToWait)
            End While
        End Sub
    End Class
End Module
