''' <summary>
''' One archive entry: its name, folder path ending in "/", date and sizes.
''' </summary>
Public Class InfoList
    Public Property Filename As String
    Public Property FileDateTime As Date
    Public Property FileOriginalSize As Long
    Public Property FileZipSize As Long
    Public Property FilePath As String
End Class
