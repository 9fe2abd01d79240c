Namespace Utils

    Public Class Time

        ''' <summary>
        ''' Blocks the calling thread for the given number of milliseconds.
        ''' </summary>
        Public Shared Sub Wait(ByVal Milliseconds As Integer)
            System.Threading.Thread.Sleep(Milliseconds)
        End Sub

    End Class

End Namespace
