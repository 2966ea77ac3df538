Imports Ionic.Zip

''' <summary>
''' Form that extracts every entry of Unzip_SourceFile into Unzip_DestFolder on load, keeping the
''' entries' folders and overwriting existing files, and then closes. list holds the result: 0 on
''' success, 4 with the message on any error. Info stays empty, as WriteResponseXML reads no entries.
''' </summary>
Public Class Unzip
    Inherits Form
    Public Unzip_SourceFile As String
    Public Unzip_DestFolder As String
    Public list As New List(Of ErrorList)
    Public Info As New List(Of InfoList)

    Private Sub Unzip_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Using zip As ZipFile = ZipFile.Read(Unzip_SourceFile)
                For Each entry As ZipEntry In zip.Entries
                    entry.Extract(Unzip_DestFolder, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using
            list.Add(New ErrorList With {.Nr = 0, .Msg = ""})
        Catch ex As Exception
            list.Add(New ErrorList With {.Nr = 4, .Msg = ex.Message})
        End Try
        Me.Close()
    End Sub
End Class
