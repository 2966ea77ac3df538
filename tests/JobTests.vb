Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Runs the built program as its caller does: from X/A/B under Mono, with the request in X/Temp,
''' and reads the response X/Temp/ResponseNetApp_&lt;GUID&gt;.xml.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test output folder reaches the folder that holds both tests and src.
    ''' For example, .../tests/bin/Debug/net48/ becomes .../src/bin/Debug/net48, so the tests depend
    ''' on the program having been built in Debug first.
    ''' </summary>
    Private Shared ReadOnly ProgramDir As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48"))
    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so each test gets its own fresh tree under the
    ''' system temp folder, and Dispose removes that tree afterwards.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "pnzipper-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly TempDir As String = Path.Combine(Root, "X", "Temp")
    Private ReadOnly Data As String = Path.Combine(Root, "data")
    ''' <summary>
    ''' The same GUID names both the request and the response that Run expects, so a response is
    ''' matched only to this test's request.
    ''' </summary>
    Private ReadOnly RequestGuid As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Run sets this field, and tests read it afterwards to check whether the program deleted or
    ''' kept the request.
    ''' </summary>
    Private RequestFile As String

    Public Sub New()
        Directory.CreateDirectory(TempDir)
        Directory.CreateDirectory(Path.Combine(Data, "sub"))
        ' The program is copied two levels below X, with X/Temp beside A, which rebuilds the
        ' layout the class summary describes.
        Dim exeDir As String = Directory.CreateDirectory(Path.Combine(Root, "X", "A", "B")).FullName
        For Each f As String In Directory.GetFiles(ProgramDir)
            ' Only top-level files are copied, without overwriting; the freshly created folder is
            ' empty, so no copy collides.
            File.Copy(f, Path.Combine(exeDir, Path.GetFileName(f)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>Writes the request with the given fields, runs the program and returns the response, or Nothing.</summary>
    Private Function Run(fields As String, Optional fileName As String = Nothing) As XElement
        ' The optional name lets a test pass a request name that has no GUID; otherwise the name
        ' carries RequestGuid.
        RequestFile = Path.Combine(TempDir, If(fileName, "RequestNetApp_" & RequestGuid & ".xml"))
        ' The fields are inserted as literal XML inside hw2006, so callers pass ready-made element
        ' text.
        File.WriteAllText(RequestFile, "<Request><hw2006>" & fields & "</hw2006></Request>")
        ' UseShellExecute must be False for ArgumentList and Environment to take effect.
        Dim start As New ProcessStartInfo("mono") With {.UseShellExecute = False}
        start.ArgumentList.Add(Path.Combine(Root, "X", "A", "B", "PNZipper.exe"))
        start.ArgumentList.Add(RequestFile)
        ' MONO_IOMAP=all lets Mono resolve paths with either separator and ignore case, for this
        ' child process only.
        start.Environment("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(start)
            ' The program must exit with code 0 even when the request fails, because failures are
            ' reported only in the response XML.
            Assert.True(p.WaitForExit(60000), "the program did not end")
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim response As String = Path.Combine(TempDir, "ResponseNetApp_" & RequestGuid & ".xml")
        ' Nothing means no response file was written, which the no-response tests assert directly.
        Return If(File.Exists(response), XElement.Load(response), Nothing)
    End Function

    Private Function ErrNr(fields As String) As String
        ' This assumes a response exists; if it does not, Element returns Nothing and the chained
        ' call throws.
        Return Run(fields).Element("hw2006").Element("ErrNr").Value
    End Function

    ''' <summary>Builds an archive in the data folder from (name, content) pairs; a name ending in "/" is a folder.</summary>
    Private Function MakeZip(name As String, ParamArray entries As String()) As String
        Dim zipPath As String = Path.Combine(Data, name)
        Using archive As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            ' Arguments come in (name, content) pairs read with Step 2. For example,
            ' "a.txt","alpha","docs/b.txt","beta" gives i = 0 and 2, and an odd count would index
            ' past the end.
            For i As Integer = 0 To entries.Length - 1 Step 2
                ' NoCompression stores each content verbatim, which the CRC test needs to find and
                ' alter its bytes.
                Using w As New StreamWriter(archive.CreateEntry(entries(i), CompressionLevel.NoCompression).Open())
                    w.Write(entries(i + 1))
                End Using
            Next
        End Using
        Return zipPath
    End Function

    Private Function NoZip() As String
        Dim p As String = Path.Combine(Data, "nozip.zip")
        ' This is plain text under a .zip name, so reading it as an archive fails.
        File.WriteAllText(p, "this is no zip file")
        Return p
    End Function

    <Fact>
    Public Sub Zip_PutsEverySourceFileAtTheArchiveRoot()
        File.WriteAllText(Path.Combine(Data, "a.txt"), "alpha")
        File.WriteAllText(Path.Combine(Data, "sub", "b.txt"), "beta")
        Dim dest As String = Path.Combine(Data, "out.zip")
        ' Source files are joined with ";", and b.txt from the sub folder is expected at the root.
        Assert.Equal("0", ErrNr($"<Action>Zip</Action><Zip_SourceFiles>{Data}/a.txt;{Data}/sub/b.txt</Zip_SourceFiles><Zip_DestFile>{dest}</Zip_DestFile>"))
        Assert.False(File.Exists(RequestFile))
        Using archive As ZipArchive = ZipFile.OpenRead(dest)
            ' Sorting removes any dependence on entry order.
            Assert.Equal({"a.txt", "b.txt"}, archive.Entries.Select(Function(en) en.FullName).OrderBy(Function(n) n))
            Using r As New StreamReader(archive.GetEntry("b.txt").Open())
                Assert.Equal("beta", r.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Zip_MissingSourceFileGives4()
        Assert.Equal("4", ErrNr($"<Action>Zip</Action><Zip_SourceFiles>{Data}/missing.txt</Zip_SourceFiles><Zip_DestFile>{Data}/out.zip</Zip_DestFile>"))
    End Sub

    <Fact>
    Public Sub UnZip_ExtractsEntriesWithTheirFolders()
        Dim zipPath As String = MakeZip("in.zip", "a.txt", "alpha", "docs/b.txt", "beta")
        Dim dest As String = Path.Combine(Data, "dest")
        Assert.Equal("0", ErrNr($"<Action>UnZip</Action><Unzip_SourceFile>{zipPath}</Unzip_SourceFile><Unzip_DestFolder>{dest}</Unzip_DestFolder>"))
        Assert.False(File.Exists(RequestFile))
        Assert.Equal("alpha", File.ReadAllText(Path.Combine(dest, "a.txt")))
        Assert.Equal("beta", File.ReadAllText(Path.Combine(dest, "docs", "b.txt")))
    End Sub

    <Fact>
    Public Sub UnZip_FileThatIsNoZipGivesAnError()
        Assert.NotEqual("0", ErrNr($"<Action>UnZip</Action><Unzip_SourceFile>{NoZip()}</Unzip_SourceFile><Unzip_DestFolder>{Data}/dest</Unzip_DestFolder>"))
    End Sub

    <Fact>
    Public Sub ZipAndUnZip_EmptyFieldGetsNoResponseAndStays()
        ' An empty field must produce no response and leave the request in place; the second Run
        ' writes over the same request name.
        Assert.Null(Run($"<Action>Zip</Action><Zip_SourceFiles></Zip_SourceFiles><Zip_DestFile>{Data}/out.zip</Zip_DestFile>"))
        Assert.True(File.Exists(RequestFile))
        Assert.Null(Run($"<Action>UnZip</Action><Unzip_SourceFile>{MakeZip("in.zip", "a.txt", "alpha")}</Unzip_SourceFile><Unzip_DestFolder></Unzip_DestFolder>"))
        Assert.True(File.Exists(RequestFile))
    End Sub

    <Fact>
    Public Sub Content_ListsEveryEntrySplitAtTheLastSlash()
        Dim zipPath As String = MakeZip("in.zip", "a.txt", "alpha", "docs/", "", "docs/b.txt", "beta!")
        Dim rows = Run($"<Action>Content</Action><Unzip_SourceFile>{zipPath}</Unzip_SourceFile>").Elements("FileInfo").
            Select(Function(r) r.Element("Filename").Value & "|" & r.Element("FilePath").Value & "|" & r.Element("FileOriginalSize").Value & "|" & r.Element("FileZipSize").Value)
        ' Rows follow archive order. The "docs/" folder entry gives an empty name with sizes 0|0,
        ' and stored entries have equal original and zipped sizes: "alpha" and "beta!" are 5 bytes
        ' each.
        Assert.Equal({"a.txt||5|5", "|docs/|0|0", "b.txt|docs/|5|5"}, rows)
        Assert.False(File.Exists(RequestFile))
    End Sub

    <Fact>
    Public Sub Content_MissingArchiveGives4()
        Assert.Equal("4", ErrNr($"<Action>Content</Action><Unzip_SourceFile>{Data}/missing.zip</Unzip_SourceFile>"))
        Assert.False(File.Exists(RequestFile))
    End Sub

    <Fact>
    Public Sub CheckZipFile_GoodArchiveGives0AndLeavesNoFileInTemp()
        Dim zipPath As String = MakeZip("in.zip", "a.txt", "alpha", "docs/b.txt", "beta")
        Assert.Equal("0", ErrNr($"<Action>CheckZipFile</Action><Unzip_SourceFile>{zipPath}</Unzip_SourceFile>"))
        ' After a good check, the response is expected to be the only file left anywhere under
        ' Temp, so the request is gone and nothing extracted there remains.
        Assert.Equal({"ResponseNetApp_" & RequestGuid & ".xml"}, Directory.GetFiles(TempDir, "*", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub CheckZipFile_ErrorCodes()
        Dim check As String = "<Action>CheckZipFile</Action><Unzip_SourceFile>{0}</Unzip_SourceFile>"
        Assert.Equal("2", ErrNr(String.Format(check, Path.Combine(Data, "missing.zip"))))
        Assert.Equal("3", ErrNr(String.Format(check, NoZip())))
        ' A stored entry keeps its bytes as they are, so changing one breaks only the CRC.
        Dim zipPath As String = MakeZip("crc.zip", "c.txt", "abcdefgh")
        Dim bytes As Byte() = File.ReadAllBytes(zipPath)
        ' ASCII decoding turns each byte into one character, so the string index equals the byte
        ' offset of the stored content.
        Dim at As Integer = Text.Encoding.ASCII.GetString(bytes).IndexOf("abcdefgh")
        ' Flipping the lowest bit changes "a" to "`" without changing any size, so only the CRC
        ' stops matching.
        bytes(at) = bytes(at) Xor CByte(1)
        File.WriteAllBytes(zipPath, bytes)
        Assert.Equal("1", ErrNr(String.Format(check, zipPath)))
    End Sub

    <Fact>
    Public Sub CheckZipFile_EntryLeavingTempIsNotWritten()
        Dim zipPath As String = MakeZip("slip.zip", "../x.txt", "outside")
        Run($"<Action>CheckZipFile</Action><Unzip_SourceFile>{zipPath}</Unzip_SourceFile>")
        ' Seen from X/Temp, "../x.txt" resolves to X/x.txt; only its absence is asserted, not the
        ' error number.
        Assert.False(File.Exists(Path.Combine(Root, "X", "x.txt")))
    End Sub

    <Fact>
    Public Sub Request_NameWithoutGuidGetsNoResponseAndStays()
        ' A request name without the GUID is expected to get no response, and the request file
        ' stays.
        Assert.Null(Run("<Action>CheckZipFile</Action><Unzip_SourceFile>none.zip</Unzip_SourceFile>", "Request.xml"))
        Assert.True(File.Exists(RequestFile))
        Assert.Empty(Directory.GetFiles(TempDir, "Response*"))
    End Sub
End Class
