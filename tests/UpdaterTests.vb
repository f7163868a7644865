Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

' Form1 keeps its works folder in shared state, so the tests run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test uses fresh temp folders and sets WebRequest.DefaultWebProxy either to the local
''' UpdateServer listener or to a port nothing listens on, so no outside host is reached.
''' </summary>
Public Class UpdaterTests

    Private Shared Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ' Writes a zip of name, content pairs
    Private Shared Sub MakeZip(ByVal ZipPath As String, ByVal ParamArray Entries() As String)
        ' Entries alternate name and content, so an odd count makes Entries(i + 1) fall outside
        ' the array; each content is stored as its ASCII bytes.
        Using zipOut As New ZipOutputStream(File.Create(ZipPath))
            For i As Integer = 0 To Entries.Length - 1 Step 2
                Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(Entries(i + 1))
                zipOut.PutNextEntry(New ZipEntry(Entries(i)))
                zipOut.Write(bytes, 0, bytes.Length)
            Next
        End Using
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick an unused port, and the probe is stopped at once so a later
        ' listener can take it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' Runs the updater on a works folder at version 100, its requests going to the update server stand-in
    ' serving zips 100 and 101, each with a text file in a folder, another file and one named to climb out
    Private Shared Function RunUpdater(ByVal Prepare As Action(Of String)) As String
        Dim sZips As String = NewFolder()
        ' Code page 28591 maps each byte to one character and back, so the round trip below leaves
        ' every other byte unchanged, and swapping / for \ keeps the length, so the sizes and
        ' offsets recorded in the zip stay valid.
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        For Each n As String In {"100", "101"}
            Dim sZip As String = Path.Combine(sZips, n & "-upgrade.zip")
            MakeZip(sZip, "notes/readme" & n & ".txt", "notes " & n, "data/file.bin", "data " & n, "../climb.bin", "climb")
            ' the zip writer turns \ into /, so the backslash is put back in the written name
            File.WriteAllBytes(sZip, latin1.GetBytes(latin1.GetString(File.ReadAllBytes(sZip)).Replace("../climb", "..\climb")))
        Next
        Dim sWorks As String = NewFolder()
        File.WriteAllText(Path.Combine(sWorks, "version.dat"), "100")
        ' Prepare gets the UPDATES path before the updater runs, so a test can seed it; the folder
        ' may not exist yet.
        Prepare(Path.Combine(sWorks, "UPDATES"))

        Dim port As Integer = FreePort()
        Dim server As HttpListener = UpdateServer.UpdateServer.Serve(sZips, port)
        ' UpdateServer answers by path alone, so every request sent through this proxy reaches it
        ' whatever host it names.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        Try
            TorleLix.Form1.Main({sWorks})
        Finally
            ' Stopping the listener makes its pending GetContext throw, which ends the server's
            ' background loop.
            server.Stop()
        End Try
        Return Path.Combine(sWorks, "UPDATES")
    End Function

    <Fact>
    Public Sub UpdatesFromInstalledToLatestAreDownloadedAndUnpacked()
        Dim sUpdates As String = RunUpdater(Sub(s) Return)

        For Each n As String In {"100", "101"}
            Dim sDir As String = Path.Combine(sUpdates, n & "-upgrade")
            ' The readme from each zip's notes folder is expected as update.txt at the top of its
            ' N-upgrade folder, not under notes.
            Assert.Equal("notes " & n, File.ReadAllText(Path.Combine(sDir, "update.txt")))
            Assert.Equal("data " & n, File.ReadAllText(Path.Combine(sDir, "file.bin")))
            Assert.True(File.Exists(Path.Combine(sDir, "climb.bin")))
        Next
        ' The ..\climb.bin entry must land inside its N-upgrade folder and not in UPDATES itself;
        ' the zips are expected to be gone and latest.dat to hold 101, the highest N the server
        ' reports.
        Assert.False(File.Exists(Path.Combine(sUpdates, "climb.bin")))
        Assert.Empty(Directory.GetFiles(sUpdates, "*.zip"))
        Assert.Equal("101", File.ReadAllText(Path.Combine(sUpdates, "latest.dat")))
    End Sub

    <Fact>
    Public Sub UpdateAlreadyDownloadedIsLeftAsItIs()
        Dim sUpdates As String = RunUpdater(Sub(s) File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(s, "100-upgrade")).FullName, "mine.txt"), "mine"))

        ' An existing 100-upgrade folder is expected to keep only the seeded file, with nothing
        ' from zip 100 added.
        Assert.Equal({"mine.txt"}, Directory.GetFiles(Path.Combine(sUpdates, "100-upgrade")).Select(Function(f) Path.GetFileName(f)))
        Assert.Equal("notes 101", File.ReadAllText(Path.Combine(sUpdates, "101-upgrade", "update.txt")))
    End Sub

    <Fact>
    Public Sub NoConnectionLeavesUpdatesFolderAndNoLatest()
        Dim sWorks As String = NewFolder()
        File.WriteAllText(Path.Combine(sWorks, "version.dat"), "100")
        ' Nothing listens on the freed port, so every request through this proxy fails to connect.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & FreePort())

        TorleLix.Form1.Main({sWorks})

        Assert.True(Directory.Exists(Path.Combine(sWorks, "UPDATES")))
        Assert.False(File.Exists(Path.Combine(sWorks, "UPDATES", "latest.dat")))
    End Sub

    <Fact>
    Public Sub ExtractArchiveKeepsEachEntryUnderItsFolder()
        Dim sDir As String = NewFolder()
        MakeZip(Path.Combine(sDir, "a.zip"), "top.txt", "top", "docs/readme.txt", "read me", "docs/sub/deep.txt", "deep", "../outside.txt", "outside")

        Using form As New TorleLix.Form1()
            form.ExtractArchive(Path.Combine(sDir, "a.zip"), Path.Combine(sDir, "out"))
        End Using

        Assert.Equal("top", File.ReadAllText(Path.Combine(sDir, "out", "top.txt")))
        Assert.Equal("read me", File.ReadAllText(Path.Combine(sDir, "out", "docs", "readme.txt")))
        Assert.Equal("deep", File.ReadAllText(Path.Combine(sDir, "out", "docs", "sub", "deep.txt")))
        Assert.False(File.Exists(Path.Combine(sDir, "outside.txt")))
    End Sub

    <Fact>
    Public Sub ArchiveCutShortAfterItsFirstEntryFailsToUnzip()
        Dim sZip As String = Path.Combine(NewFolder(), "cut.zip")
        MakeZip(sZip, "first.bin", "first", "second.bin", "second")
        Dim bytes() As Byte = File.ReadAllBytes(sZip)
        ' PK followed by bytes 3 and 4 is the zip local file header signature, and searching from
        ' index 1 skips the first entry's header; ASCII decoding gives one character per byte, so
        ' the index is a byte offset.
        Dim second As Integer = Text.Encoding.ASCII.GetString(bytes).IndexOf("PK" & ChrW(3) & ChrW(4), 1)
        ' Keeping 10 bytes past that offset cuts the second entry's header off partway.
        File.WriteAllBytes(sZip, bytes.Take(second + 10).ToArray())

        Using form As New TorleLix.Form1()
            Assert.ThrowsAny(Of Exception)(Sub() form.ExtractArchiveNoFolders(sZip, sZip & "-out"))
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadRaisesFailedAndNotComplete()
        Dim downloader As New TorleLix.WebFileDownloader()
        Dim failure As Exception = Nothing
        Dim completed As Boolean = False
        AddHandler downloader.FileDownloadFailed, Sub(ex) failure = ex
        AddHandler downloader.FileDownloadComplete, Sub() completed = True

        ' Nothing is started on this port, so the request fails and the Catch raises
        ' FileDownloadFailed.
        downloader.DownloadFileWithProgress("http://127.0.0.1:" & FreePort() & "/updates/version.asp", Path.Combine(NewFolder(), "version.asp"))

        Assert.NotNull(failure)
        Assert.False(completed)
    End Sub

    <Fact>
    Public Sub FormatFileSizeGivesBytesKilobytesAndMegabytes()
        ' Format follows the thread's culture, so the invariant culture makes the decimal
        ' separator a dot.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Assert.Equal("1023 bytes", TorleLix.WebFileDownloader.FormatFileSize(1023))
        ' 1023 is the last value shown in bytes and 1024 the first in KB, while 2 * 1024 * 1024
        ' reaches the MB branch.
        Assert.Equal("1.00 KB", TorleLix.WebFileDownloader.FormatFileSize(1024))
        Assert.Equal("1.50 KB", TorleLix.WebFileDownloader.FormatFileSize(1536))
        Assert.Equal("2.00 MB", TorleLix.WebFileDownloader.FormatFileSize(2 * 1024 * 1024))
    End Sub

End Class
