' Runs one zip-related request described by an XML file whose path is the first command-line
' argument, then closes. GetCommandLines must run before getXML_Data, because it sets _FileXML and
' the GUID that later steps read from the shared fields. getXML_Data fills the Action and path
' fields, and Main_Load then runs the matching action. For the Zip and UnZip actions it shows a
' dialog, and every branch that answers passes an error list to WriteResponseXML, which writes a
' response file keyed by the GUID and deletes the request file.
Imports System.IO

Public Class Main
    Dim ErrorMsg As String
    Dim Action As String
    Dim XML_File As String
    Dim _FileXML As FileInfo
    ''' <summary>
    ''' Taken from the request file name and used both in the response file name and in the calls to
    ''' ZipContent.
    ''' </summary>
    Dim GUID As String
    Dim Zip_SourceFiles As String
    Dim Zip_DestFile As String
    Dim Unzip_SourceFile As String
    Dim Unzip_DestFolder As String
    ''' <summary>
    ''' The whole request is handled during Load, and the form closes whether or not any step
    ''' succeeds.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim XmlOK As Boolean = False
        If GetCommandLines() = True Then
            If getXML_Data() = True Then
                Select Case Action
                    Case "Zip"
                        Dim Zip As New Zip
                        ' A field whose column was missing stays Nothing, which VB compares as
                        ' equal to "", so it counts as empty here.
                        If Zip_SourceFiles <> "" Then
                            XmlOK = True
                            ' A value such as "a.txt;b.txt" gives the dialog two source paths.
                            Zip.Files = Zip_SourceFiles.Split(";"c)
                        Else
                            XmlOK = False
                        End If
                        If XmlOK AndAlso Zip_DestFile <> "" Then
                            XmlOK = True
                            Zip.DestFile = Zip_DestFile
                        Else
                            XmlOK = False
                        End If

                        If XmlOK Then
                            ' ShowDialog blocks until the dialog closes, so Zip.list is complete
                            ' when the response is written.
                            Zip.ShowDialog()
                            WriteResponseXML(Zip.list, Nothing)
                            Me.Close()
                        End If
                    Case "UnZip"
                        Dim Unzip As New Unzip
                        If Unzip_DestFolder <> "" Then
                            XmlOK = True
                        Else
                            XmlOK = False
                        End If
                        If XmlOK AndAlso Unzip_SourceFile <> "" Then
                            ' Unzip needs a non-empty destination folder and an existing source
                            ' file; if either check fails, no response file is written at all.
                            If File.Exists(Unzip_SourceFile) Then
                                XmlOK = True
                            Else
                                XmlOK = False
                            End If
                        Else
                            XmlOK = False
                        End If

                        If XmlOK Then
                            Unzip.Unzip_DestFolder = Unzip_DestFolder
                            Unzip.Unzip_SourceFile = Unzip_SourceFile
                            Unzip.ShowDialog()
                            WriteResponseXML(Unzip.list, Unzip.Info)
                            Me.Close()
                        End If

                    Case "Content"
                        ' Only a failure is answered here. getZipContent receives the GUID and request
                        ' path itself and writes the entry list.
                        Try
                            ZipContent.getZipContent(Unzip_SourceFile, GUID, XML_File)
                        Catch ex As Exception
                            WriteResponseXML(New List(Of ErrorList) From {New ErrorList With {.Nr = 4, .Msg = ex.Message}}, Nothing)
                        End Try

                    Case "CheckZipFile"
                        ' CheckZipFile's returned error list is written straight into the
                        ' response.
                        WriteResponseXML(ZipContent.CheckZipFile(Unzip_SourceFile, GUID, XML_File), Nothing)
                End Select

            End If
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a "Response" DataSet with one "hw2006" table holding one ErrNr/ErrMsg row per list
    ''' item, so an empty list yields a table with no rows.
    ''' </summary>
    Private Sub WriteResponseXML(list As List(Of ErrorList), InfoList As List(Of InfoList))
        Try
            Dim dataset As New DataSet("Response")
            Dim ErrNr_col As New DataColumn("ErrNr")
            ErrNr_col.DataType = GetType(String)
            Dim ErrMsg_col As New DataColumn("ErrMsg")
            ErrMsg_col.DataType = GetType(String)

            Dim table As New DataTable("hw2006")
            table.Columns.Add(ErrNr_col)
            table.Columns.Add(ErrMsg_col)
            dataset.Tables.Add(table)
            For Each itm As ErrorList In list
                Dim newRow As DataRow = table.NewRow()
                newRow("ErrNr") = itm.Nr
                newRow("ErrMsg") = itm.Msg
                table.Rows.Add(newRow)
            Next
            ' With a startup path of D:\A\B\C, dirZipper is D:\A\B, dirNDS is D:\A, and the file
            ' becomes D:\A\Temp\ResponseNetApp_<GUID>.xml.
            Dim dirAppInfo As New DirectoryInfo(Application.StartupPath)
            Dim dirZipper As DirectoryInfo = dirAppInfo.Parent
            Dim dirNDS As DirectoryInfo = dirZipper.Parent
            dataset.WriteXml(String.Format("{0}\Temp\ResponseNetApp_{1}.xml", dirNDS.FullName, GUID))
            ' The request file is deleted only after the response was written; a failed delete is
            ' ignored.
            Try
                Dim fileInfo As New IO.FileInfo(XML_File)
                fileInfo.Delete()
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the argument at index 1 is used, and any later arguments are ignored. The function
    ''' returns True only when that file exists and the GUID could be cut from its name.
    ''' </summary>
    Private Function GetCommandLines() As Boolean
        Dim CheckNo As Boolean = False
        Try
            If Environment.GetCommandLineArgs.Count <> 1 Then
                Dim i As Integer = 0

                For Each strCmdLine As String In System.Environment.GetCommandLineArgs
                    If i = 1 Then
                        XML_File = strCmdLine
                    End If
                    i += 1
                Next
            Else
                ' Close does not stop this method. XML_File stays Nothing, so the FileInfo
                ' constructor throws and the method returns False.
                Me.Close()
            End If
            _FileXML = New FileInfo(XML_File)
            If _FileXML.Exists Then
                CheckNo = True
            Else
                CheckNo = False
            End If
            Dim indexOfFirstUnderScore As Integer
            indexOfFirstUnderScore = _FileXML.Name.IndexOf("_")
            ' The GUID is the 36 characters after the first underscore. If the name has no
            ' underscore, IndexOf gives -1 and the cut starts at 0. A name too short for the cut
            ' makes Substring throw, giving False even when the file exists.
            GUID = _FileXML.Name.Substring(indexOfFirstUnderScore + 1, 36)
            Return CheckNo


        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function getXML_Data() As Boolean
        Try
            ' The reader prohibits DTDs and has no resolver, so no external content is fetched
            ' while the request is read.
            If File.Exists(_FileXML.FullName) Then
                Dim dataset As New DataSet
                Dim settings As New System.Xml.XmlReaderSettings()
                settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
                settings.XmlResolver = Nothing
                Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(_FileXML.FullName, settings)
                    dataset.ReadXml(reader)
                End Using
                ' Only the first row of the first table is read. A file that produces no table
                ' makes Item(0) throw, which is caught and gives False.
                If dataset.Tables.Item(0).Rows.Count > 0 Then
                    Dim dataRow As DataRow = dataset.Tables.Item(0).Rows(0)
                    If dataRow.Table.Columns.Contains("Action") Then
                        Action = dataRow.Item("Action").ToString
                    End If
                    If dataRow.Table.Columns.Contains("Zip_SourceFiles") Then
                        Zip_SourceFiles = dataRow.Item("Zip_SourceFiles").ToString
                    End If
                    If dataRow.Table.Columns.Contains("Zip_DestFile") Then
                        Zip_DestFile = dataRow.Item("Zip_DestFile").ToString
                    End If
                    If dataRow.Table.Columns.Contains("Unzip_SourceFile") Then
                        Unzip_SourceFile = dataRow.Item("Unzip_SourceFile").ToString
                    End If
                    If dataRow.Table.Columns.Contains("Unzip_DestFolder") Then
                        Unzip_DestFolder = dataRow.Item("Unzip_DestFolder").ToString
                    End If
                    dataset.Dispose()
                    Return True
                Else
                    dataset.Dispose()
                    Return False
                End If
            End If
            Return False
        Catch ex As Exception
            ErrorMsg += ex.Message & " " & ex.StackTrace
            Return False
        End Try
    End Function

End Class
