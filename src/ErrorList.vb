''' <summary>
''' One response line: Nr 0 means success, any other number an error described by Msg.
''' </summary>
Public Class ErrorList
    Public Property Nr As Integer
    Public Property Msg As String
End Class
