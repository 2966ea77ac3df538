''' <summary>
''' Start of the program: runs the hidden form Main, which handles the request named on the command
''' line.
''' </summary>
Module Program
    Sub Main()
        Try
            Application.Run(New Main)
        Catch ex As ObjectDisposedException
            ' Mono touches the minimized Main again after it closed itself in Load; the request is done.
        End Try
    End Sub
End Module
