Imports Ionic.Zip

''' <summary>
''' Form that writes the archive DestFile from Files on load, each file at the archive's root under
''' its own name, and then closes. list holds the result: 0 on success, 4 with the message on any
''' error.
''' </summary>
Public Class Zip
    Inherits Form
    Public Files() As String
    Public DestFile As String
    Public list As New List(Of ErrorList)

    Private Sub Zip_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Using archive As New ZipFile
                For Each sFile As String In Files
                    archive.AddFile(sFile, "")
                Next
                archive.Save(DestFile)
            End Using
            list.Add(New ErrorList With {.Nr = 0, .Msg = ""})
        Catch ex As Exception
            list.Add(New ErrorList With {.Nr = 4, .Msg = ex.Message})
        End Try
        Me.Close()
    End Sub
End Class
