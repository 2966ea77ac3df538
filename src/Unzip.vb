Imports Ionic.Zip

''' <summary>
''' Form that extracts every entry of Unzip_SourceFile into Unzip_DestFolder on load, keeping the
''' entries' folders and overwriting existing files, and then closes. Info lists the entries; list
''' holds the result: 0 on success, 4 with the message on any error.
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
                    ' Split at the last "/" as getZipContent does: "docs/a.txt" gives "a.txt" and "docs/".
                    Dim nLast As Integer = entry.FileName.LastIndexOf("/")
                    Info.Add(New InfoList With {.Filename = entry.FileName.Substring(nLast + 1), .FileDateTime = entry.LastModified, .FileOriginalSize = entry.UncompressedSize, .FilePath = entry.FileName.Substring(0, nLast + 1), .FileZipSize = entry.CompressedSize})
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
