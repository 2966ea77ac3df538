' Lists and tests zip archives with the Ionic.Zip library. getZipContent reads each entry's name,
' folder, timestamp and sizes into InfoList objects, copies them into a "FileInfo" table and
' writes that dataset as XML into a Temp folder two levels above the startup folder, named after
' the GUID. CheckZipFile decompresses every entry to surface read and CRC errors. It extracts into
' that Temp folder only entries that IsInsideFolder keeps inside it and that are not already
' there, then deletes them again. Both routines then delete the file named by XML_File, ignoring
' failures.
Imports Ionic.Zip
Imports System.IO

Module ZipContent

#Region "Inhalt eines Zip-Files ermitteln"

   Sub getZipContent(ByVal FileName As String, ByVal GUID As String, ByVal XML_File As String)

       Dim oList As New List(Of InfoList)
       Dim dataset As New DataSet("ZipContent")

       Using zip As ZipFile = ZipFile.Read(FileName)
           For Each entry As ZipEntry In zip.Entries

               ' Entry names use "/" as separator. For "docs/a/b.txt", nLast is 6, so FName
               ' becomes "b.txt" and FPath "docs/a/" with its trailing slash. A folder entry
               ' "docs/" gives an empty FName.
               Dim nLast As Integer = entry.FileName.LastIndexOf("/")

               If nLast > -1 Then

                   Dim FName As String = entry.FileName.Substring(nLast + 1, entry.FileName.Length - (nLast + 1))
                   Dim FPath As String = entry.FileName.Substring(0, nLast + 1)
                   oList.Add(New InfoList With {.Filename = FName, .FileDateTime = entry.LastModified, .FileOriginalSize = entry.UncompressedSize, .FilePath = FPath, .FileZipSize = entry.CompressedSize})
               Else
                   ' Entries without any "/" sit at the archive root and get an empty FilePath.
                   oList.Add(New InfoList With {.Filename = entry.FileName, .FileDateTime = entry.LastModified, .FileOriginalSize = entry.UncompressedSize, .FilePath = "", .FileZipSize = entry.CompressedSize})
               End If
           Next
       End Using

       Dim dcName As DataColumn = New DataColumn("Filename")
       dcName.DataType = System.Type.GetType("System.String")
       Dim dcFileDateTime As DataColumn = New DataColumn("FileDateTime")
       ' The LastModified date goes into a String column, so the XML holds it as text, not as a
       ' typed date.
       dcFileDateTime.DataType = System.Type.GetType("System.String")
       Dim dcFileOriginalSize As DataColumn = New DataColumn("FileOriginalSize")
       ' Both size columns are Int64, matching the long sizes the library reports.
       dcFileOriginalSize.DataType = System.Type.GetType("System.Int64")
       Dim dcFileZipSize As DataColumn = New DataColumn("FileZipSize")
       dcFileZipSize.DataType = System.Type.GetType("System.Int64")
       Dim dcFilePath As DataColumn = New DataColumn("FilePath")
       dcFilePath.DataType = System.Type.GetType("System.String")

       Dim dTable As New DataTable("FileInfo")

       dTable.Columns.Add(dcName)
       dTable.Columns.Add(dcFileDateTime)
       dTable.Columns.Add(dcFileOriginalSize)
       dTable.Columns.Add(dcFileZipSize)
       dTable.Columns.Add(dcFilePath)

       dataset.Tables.Add(dTable)

       For Each oInfo As InfoList In oList
           Dim dRow As DataRow = dTable.NewRow

           dRow.Item("Filename") = oInfo.Filename
           dRow.Item("FileDateTime") = oInfo.FileDateTime
           dRow.Item("FileOriginalSize") = oInfo.FileOriginalSize
           dRow.Item("FileZipSize") = oInfo.FileZipSize
           dRow.Item("FilePath") = oInfo.FilePath

           dTable.Rows.Add(dRow)
       Next

       ' Two parents up from the startup folder: for a startup folder X\bin\Debug, the XML lands
       ' in X\Temp.
       Dim oSI As New DirectoryInfo(Application.StartupPath)
       Dim oD_P As DirectoryInfo = oSI.Parent
       Dim oD_PP As DirectoryInfo = oD_P.Parent

       dataset.WriteXml(oD_PP.FullName & "\Temp\" & "ResponseNetApp_" & GUID & ".xml")

       'Existing XML-Files delete
       Try
           ' Any failure while deleting the old XML file is swallowed, so it never stops the
           ' listing.
           Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
           xmlData.Delete()
       Catch ex As Exception

       End Try


   End Sub

#End Region

#Region "Zip-File prüfen"

   ''' <summary>
   ''' Always returns exactly one ErrorList. Nr 0 means success, 1 a CRC error, 2 a missing file, 3
   ''' a read or zip error, and 4 any other exception, with its message.
   ''' </summary>
   Function CheckZipFile(ByVal FileName As String, ByVal GUID As String, ByVal XML_File As String) As List(Of ErrorList)
       Dim aRet As New List(Of ErrorList)

       Try
           Dim oSI As New DirectoryInfo(Application.StartupPath)
           Dim oD_P As DirectoryInfo = oSI.Parent
           Dim oD_PP As DirectoryInfo = oD_P.Parent

           ' A missing archive returns Nr 2 before the archive is opened or XML_File is deleted.
           If File.Exists(FileName) = False Then
               aRet.Add(New ErrorList With {.Nr = 2, .Msg = "Zip-File nicht vorhanden"})
               Return aRet
           End If


           ' Records only the names this call extracted, so the cleanup never deletes files that
           ' were in Temp beforehand.
           Dim Extracted As New HashSet(Of String)
           Using zip As ZipFile = ZipFile.Read(FileName)
               Try
                   For Each entry As ZipEntry In zip.Entries
                       ' Entries whose path would leave Temp, or whose file already exists there, are
                       ' still decompressed, but only into Stream.Null, so CRC and read errors still
                       ' show up while nothing outside Temp or already in it is written.
                       If IsInsideFolder(oD_PP.FullName & "\Temp", entry.FileName) AndAlso File.Exists(oD_PP.FullName & "\Temp\" & entry.FileName) = False Then
                           Extracted.Add(entry.FileName)
                           ' Overwriting is harmless here, because the file was just checked to be
                           ' absent.
                           entry.Extract(oD_PP.FullName & "\Temp", ExtractExistingFileAction.OverwriteSilently)
                       Else
                           entry.Extract(Stream.Null)
                       End If
                   Next

               Finally
                   ' Second pass removes only the files the first pass extracted, also after an
                   ' error; folders created by extraction stay in Temp.
                   For Each sName As String In Extracted
                       ' Extraction may have failed partway, so each recorded file is checked
                       ' before it is deleted.
                       If File.Exists(oD_PP.FullName & "\Temp\" & sName) = True Then
                           File.Delete(oD_PP.FullName & "\Temp\" & sName)
                       End If
                   Next
               End Try
           End Using
           Try
               Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
               xmlData.Delete()
           Catch ex As Exception

           End Try

       Catch ex As Ionic.Zip.BadReadException
           Try
               Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
               xmlData.Delete()
           Catch ex_I As Exception

           End Try
           aRet.Add(New ErrorList With {.Nr = 3, .Msg = "Fehler beim Lesen des Zip-Streams; Fehlerhafte oder unvollständige Daten"})
           Return aRet

       Catch ex As Ionic.Zip.BadCrcException
           Try
               Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
               xmlData.Delete()
           Catch ex_I As Exception

           End Try
           ' This catch precedes the general ZipException catch, so CRC failures report Nr 1
           ' rather than Nr 3.
           aRet.Add(New ErrorList With {.Nr = 1, .Msg = "Beim Entpacken ist ein CRC-Fehler des einzelnen Entry des Zip-Pakets entstanden"})
           Return aRet

       Catch ex As ZipException
           Try
               Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
               xmlData.Delete()
           Catch ex_I As Exception

           End Try
           aRet.Add(New ErrorList With {.Nr = 3, .Msg = "Fehler beim Lesen des Zip-Streams; Fehlerhafte oder unvollständige Daten"})
           Return aRet

       Catch ex As Exception
           Try
               Dim xmlData As System.IO.FileInfo = New System.IO.FileInfo(XML_File)
               xmlData.Delete()
           Catch ex_I As Exception

           End Try
           aRet.Add(New ErrorList With {.Nr = 4, .Msg = ex.Message})
           Return aRet
       End Try

       ' Reached only when every entry decompressed without an exception.
       aRet.Add(New ErrorList With {.Nr = 0, .Msg = ""})
       Return aRet

   End Function

   Private Function IsInsideFolder(ByVal BaseFolder As String, ByVal EntryName As String) As Boolean
       Try
           ' Forces exactly one trailing separator, so a sibling such as "Temp2" cannot pass the
           ' prefix test for "Temp".
           Dim sBase As String = Path.GetFullPath(BaseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
           ' GetFullPath resolves ".." segments, so an entry such as "../x.txt" resolves outside
           ' the base and fails the test.
           Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, EntryName))
           Return sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
       Catch ex As Exception
           ' Names that Path cannot parse count as outside, so those entries are only
           ' test-decompressed.
           Return False
       End Try
   End Function

#End Region

End Module
