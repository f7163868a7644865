Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip

Public Class Form1

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Every download in this form goes through this one instance, which Form1_Shown creates.
    ''' Because the field is WithEvents, the four handlers below receive its size, progress,
    ''' completion and failure events.
    ''' </summary>
    Private WithEvents _Downloader As WebFileDownloader

    ''' <summary>
    ''' The total size arrives before any progress reports, so the bar is reset here and its Maximum
    ''' is set in bytes. Later Value assignments then stay within range.
    ''' </summary>
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles _Downloader.FileDownloadSizeObtained
        ProgBar.Value = 0
        ProgBar.Maximum = Convert.ToInt32(iFileSize)

    End Sub

    ''' <summary>
    ''' Fills the bar on completion, even if the last progress report fell short of the total.
    ''' </summary>
    Private Sub _Downloader_FileDownloadComplete() Handles _Downloader.FileDownloadComplete
        ProgBar.Value = ProgBar.Maximum

    End Sub

    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles _Downloader.FileDownloadFailed
        MessageBox.Show("An error has occured during download: " & ex.Message)

    End Sub

    ''' <summary>
    ''' The label reuses m_FileName and strips its backslash, so "\105-upgrade.zip" shows as
    ''' "105-upgrade.zip". DoEvents lets the form repaint while the download is still running on
    ''' this thread.
    ''' </summary>
    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles _Downloader.AmountDownloadedChanged
        ProgBar.Value = Convert.ToInt32(iNewProgress)
        lblProgress.Text = Replace(m_FileName, "\", "") & " - " & _
                               WebFileDownloader.FormatFileSize(iNewProgress) & " of " & _
                               WebFileDownloader.FormatFileSize(ProgBar.Maximum) & _
                               " downloaded"
        System.Windows.Forms.Application.DoEvents()

    End Sub


#End Region

    ''' <summary>
    ''' The first argument must be the works directory, and a trailing backslash is added so later
    ''' paths can be built by plain concatenation. With no argument the message is shown and End
    ''' stops the process before any form is created.
    ''' </summary>
    <STAThread()> _
    Public Overloads Shared Sub Main(ByVal sArgs() As String)
        If sArgs.Length = 0 Then
            MsgBox("No Works Directory Found.", vbExclamation, "Updater Error")
            End
        End If
        m_WorksDir = sArgs(0) & "\"
        System.Windows.Forms.Application.EnableVisualStyles()
        System.Windows.Forms.Application.DoEvents()
        Application.Run(New Form1())
        Application.Exit()
    End Sub 'Main

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' These are Shared so Main can set the works directory before the form exists. m_FileName is
    ''' read by the progress handler to label the current download.
    ''' </summary>
    Private Shared m_WorksDir As String
    Private Shared m_FileName As String

    ''' <summary>
    ''' The whole update run happens in Shown rather than Load, so the window and its status box are
    ''' visible while the work proceeds. EndTimer closes the application afterwards.
    ''' </summary>
    Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim LatestVersion As Long
        Dim WorksVersion As Long
        Dim i As Integer
        Dim Conn As Boolean = False
        Dim sErrInfo As String

        _Downloader = New WebFileDownloader()

        Me.Visible = True
        System.Windows.Forms.Application.DoEvents()

        Status("Initialising Settings...")
        ' Downloads, extracted update folders and latest.dat all live under UPDATES inside the
        ' works directory.
        m_ExtractPath = m_WorksDir & "UPDATES\"
        If Not Directory.Exists(m_ExtractPath) Then
            Me.Status("Updates directory doesn not exist, creating...")
            Directory.CreateDirectory(m_ExtractPath)
        End If

        Me.Status("Checking internet connection...")
        Conn = IsConnectionAvailable()

        If Conn Then
            Me.Status("Checking for updates...")
            ' GetLatestVersion does not set m_FileName, so the progress label shows this text
            ' while the version page downloads.
            m_FileName = "Version Information"
            LatestVersion = GetLatestVersion()
            WorksVersion = GetWorksVersion()
            ' GetWorksVersion turns missing or non-numeric content into 0 through Val, and any
            ' result below 100 ends the run here.
            If WorksVersion < 100 Then ' _works version was retreived incorrectly
                MsgBox("Update Error: Current Works version not found.")
                Application.Exit()
                Exit Sub
            End If
            ' The range includes the current works version itself. For example, works 105 and
            ' latest 107 request 105, 106 and 107. If latest is below works, the loop does not
            ' run. DownloadUpdate skips any number that already has an extracted folder.
            For i = WorksVersion To CInt(LatestVersion)
                DownloadUpdate(i)
            Next
            Try
                ' LatestVersion is converted to text implicitly. A False return is turned into an
                ' IOException so that the single Catch reports the reason held in sErrInfo.
                If Not Me.SaveTextToFile(LatestVersion, Me.m_ExtractPath & "latest.dat", sErrInfo) Then Throw New IOException(sErrInfo)
            Catch ex As Exception
                MsgBox("Error Saving 'latest.dat', contact Support" + vbCrLf + vbCrLf + ex.Message, vbExclamation, "Error")
            End Try
        Else
            Me.Status("Internet Connection Not Available.")
        End If


        lblProgress.Text = "Finished."
        Me.Status("Downloading Upgrades Complete. Exiting.")
        EndTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' If appending to the status box fails, the application exits instead of continuing without a
    ''' log.
    ''' </summary>
    Private Sub Status(ByVal p_Mess As String)
        Try
            txtStatus.AppendText(Me.DateStamp & " " & p_Mess & vbCrLf)
        Catch ex As System.Exception
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the "hh" pattern, which is the 12-hour clock with no AM/PM marker.
    ''' </summary>
    Private Function DateStamp() As String
        Return "[" & Format(Date.Now, "dd/MM/yyyy hh:mm") & "]"
    End Function

    ''' <summary>
    ''' Any exception from the request, whether DNS, timeout or an HTTP error status, counts as no
    ''' connection. The response is closed to release the underlying connection.
    ''' </summary>
    Public Function IsConnectionAvailable() As Boolean
        ' Just so we have a valid URI we can make a test request to
        ' I know that "http://www.google.com/" is valid, so use that one
        Dim uriTest As New Uri("http://www.google.com/")

        ' Create the request for the URI
        Dim wrWebRequest As WebRequest = WebRequest.Create(uriTest)

        ' If we have an error, there is no connection
        Try
            ' Attempt to get a response
            ' using a WebResponse object
            Dim response As WebResponse = wrWebRequest.GetResponse()
            response.Close()
            wrWebRequest = Nothing

            Return True

        Catch e As Exception
            ' Error, could not get a response to the request
            wrWebRequest = Nothing
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Each update is downloaded as "&lt;number&gt;-upgrade.zip" into the extract path and
    ''' flattened into "&lt;number&gt;-upgrade". The zip is then deleted and its first text file is
    ''' normalised to update.txt. An existing folder is taken to mean the update was already
    ''' received.
    ''' </summary>
    Public Sub DownloadUpdate(ByVal p_UpdateNo As Long)
        Dim DownloadFrom As String
        If Me.FolderExists(m_ExtractPath & CStr(p_UpdateNo) & "-upgrade") Then
            Me.Status("Update " & CStr(p_UpdateNo) & " Already Downloaded.")
            Exit Sub
        End If

        DownloadFrom = "http://www.vendor.example/updates/files/" & CStr(p_UpdateNo) & "-upgrade.zip"
        ' Setting m_FileName before the download starts lets the progress label name this update's
        ' file.
        m_FileName = GetFileNameFromURL(DownloadFrom)

        Me.Status("Downloading Update " & CStr(p_UpdateNo) & "...")
        _Downloader.DownloadFileWithProgress(DownloadFrom, m_ExtractPath & GetFileNameFromURL(DownloadFrom))

        Me.Status("Unzipping Update " & CStr(p_UpdateNo) & "...")
        Try
            Me.ExtractArchiveNoFolders(m_ExtractPath & CStr(p_UpdateNo) & "-upgrade.zip", m_ExtractPath & CStr(p_UpdateNo) & "-upgrade")
        Catch ex As Exception
            ' A failed extraction removes the partly written folder, so the next run will try this
            ' update again instead of skipping it. The zip file is left in place in that case.
            MsgBox("Error Unzipping Update " & CStr(p_UpdateNo) & vbCrLf & vbCrLf & ex.Message, vbExclamation, "Error")
            If Me.FolderExists(m_ExtractPath & CStr(p_UpdateNo) & "-upgrade") Then Directory.Delete(m_ExtractPath & CStr(p_UpdateNo) & "-upgrade", True)
            Exit Sub
        End Try

        Me.Status("Removing zip file...")
        File.Delete(m_ExtractPath & CStr(p_UpdateNo) & "-upgrade.zip")

        Me.RenameAllTextFiles(p_UpdateNo)

        Me.Status("Update " & CStr(p_UpdateNo) & " Received.")
    End Sub

    ' GetFileNameFromURL
    Private Function GetFileNameFromURL(ByVal URL As String) As String

        Dim nPos As Integer
        ' check if URL contains a "/"
        nPos = URL.IndexOf("/")

        If nPos = -1 Then
            Return String.Empty
        Else
            ' strip off file anem using last wack
            Return "\" & URL.Substring(URL.LastIndexOf("/") + 1)
        End If

    End Function

    ' ExtractArchive
    Public Sub ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String)

        Dim zipInFile As ZipInputStream
        Dim destinationFile As System.IO.FileStream
        Dim zipEntry As ZipEntry

        '***get the archive to be unzipped
        zipInFile = New ZipInputStream(New FileStream(zipFilename, FileMode.Open, FileAccess.Read))

        Try
            '***look at the first entry in the archive
            zipEntry = zipInFile.GetNextEntry

            System.IO.Directory.CreateDirectory(ExtractDir)

            '***keep going while there's a entry to look at
            Do Until zipEntry Is Nothing
                ' An entry is skipped if any "/" or "\" separated segment of its name is exactly
                ' "..". This keeps writes inside ExtractDir.
                If Array.IndexOf(zipEntry.Name.Split("/"c, "\"c), "..") <> -1 Then
                    '***skip an entry whose name climbs out of ExtractDir
                ElseIf zipEntry.IsDirectory Then
                    ' Entry names keep their folder structure under ExtractDir, which is different
                    ' from ExtractArchiveNoFolders.
                    System.IO.Directory.CreateDirectory(ExtractDir & "\" & zipEntry.Name)
                Else
                    'If the output directory doesn't exist then create it
                    If System.IO.Directory.Exists(ExtractDir & "\" & System.IO.Path.GetDirectoryName(zipEntry.Name)) = False Then
                        System.IO.Directory.CreateDirectory(ExtractDir & "\" & System.IO.Path.GetDirectoryName(zipEntry.Name))
                    End If

                    '***setup the files
                    destinationFile = New System.IO.FileStream(ExtractDir & "\" & zipEntry.Name, System.IO.FileMode.Create, System.IO.FileAccess.Write)

                    Dim buff(4096) As Byte
                    Dim bytes_read As Int32

                    '***start reading the buffer with some arbitrary size
                    bytes_read = zipInFile.Read(buff, 0, 4096)
                    While bytes_read > 0
                        '***write the buffer to the filestream
                        destinationFile.Write(buff, 0, bytes_read)
                        '***read the file until there is no more!
                        bytes_read = zipInFile.Read(buff, 0, 4096)
                    End While

                    '***release the resources
                    destinationFile.Close()
                End If

                '***read the next file!
                zipEntry = zipInFile.GetNextEntry
            Loop
        Finally
            '***release the zip input stream resources
            If Not zipInFile Is Nothing Then
                ' The Finally runs on both success and exception, so the archive stream and any
                ' open output file are released. Closing an already closed FileStream again has no
                ' effect.
                zipInFile.Close()
            End If

            '***release the resources
            If Not destinationFile Is Nothing Then
                destinationFile.Close()
            End If
        End Try

    End Sub

    ' ExtractArchiveNoFolders
    Public Sub ExtractArchiveNoFolders(ByVal zipFilename As String, ByVal ExtractDir As String)

        Dim sFileName As String
        Dim zipInFile As ZipInputStream
        Dim destinationFile As System.IO.FileStream
        Dim zipEntry As ZipEntry

        '***get the archive to be unzipped
        zipInFile = New ZipInputStream(New FileStream(zipFilename, FileMode.Open, FileAccess.Read))

        Try
            '***look at the first entry in the archive
            zipEntry = zipInFile.GetNextEntry
            System.IO.Directory.CreateDirectory(ExtractDir)

            '***keep going while there's a entry to look at
            Do Until zipEntry Is Nothing
                If zipEntry.IsDirectory = False Then
                    sFileName = zipEntry.Name
                    If sFileName.IndexOfAny("/\".ToCharArray()) <> -1 Then
                        ' Keeps only the text after the last "/" or "\", so "docs/readme.txt"
                        ' becomes "readme.txt".
                        sFileName = sFileName.Substring(sFileName.LastIndexOfAny("/\".ToCharArray()) + 1)
                    End If
                    '***setup the files
                    destinationFile = New System.IO.FileStream(ExtractDir & "\" & sFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write)

                    Dim buff(4096) As Byte
                    Dim bytes_read As Int32

                    '***start reading the buffer with some arbitrary size
                    bytes_read = zipInFile.Read(buff, 0, 4096)
                    While bytes_read > 0
                        '***write the buffer to the filestream
                        destinationFile.Write(buff, 0, bytes_read)
                        '***read the file until there is no more!
                        bytes_read = zipInFile.Read(buff, 0, 4096)
                    End While

                    '***release the resources
                    destinationFile.Close()
                End If

                '***read the next file!
                zipEntry = zipInFile.GetNextEntry
            Loop
        Finally
            '***release the zip input stream resources
            If Not zipInFile Is Nothing Then
                zipInFile.Close()
            End If

            '***release the resources
            If Not destinationFile Is Nothing Then
                destinationFile.Close()
            End If
        End Try

    End Sub

    ' GetWorksVersion
    Public Function GetWorksVersion() As Long
        Dim sfilecontents As String
        Dim sErrInfo As String
        sfilecontents = Me.GetFileContents(m_WorksDir & "version.dat", sErrInfo)
        Return CLng(Val(sfilecontents))
    End Function

    ' GetFileContents
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As StreamReader

        Try
            objReader = New StreamReader(FullPath)
            strContents = objReader.ReadToEnd()
            objReader.Close()
            Return strContents
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
    End Function

    ' SaveTextToFile
    Public Function SaveTextToFile(ByVal strData As String, _
    ByVal FullPath As String, _
    Optional ByRef ErrInfo As String = "") As Boolean
        Dim bAns As Boolean = False
        Dim objWriter As StreamWriter
        Try
            objWriter = New StreamWriter(FullPath)
            objWriter.Write(strData)
            objWriter.Close()
            bAns = True
        Catch Ex As Exception
            ErrInfo = Ex.Message
        Finally
            ' Closing in Finally also releases the writer when Write throws after the file was
            ' opened.
            If Not objWriter Is Nothing Then objWriter.Close()
        End Try
        Return bAns
    End Function

    ' FolderExists
    Public Function FolderExists(ByVal FolderPath As String) As Boolean
        Dim fo As New IO.DirectoryInfo(FolderPath)
        Return fo.Exists
    End Function

    ''' <summary>
    ''' EndTimer is enabled only at the end of Form1_Shown, so the final status stays on screen for
    ''' one timer interval before the application quits.
    ''' </summary>
    Private Sub EndTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndTimer.Tick
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Set at the start of Form1_Shown and ends with a backslash. Every download, extraction and
    ''' latest.dat path is built from it.
    ''' </summary>
    Private m_ExtractPath As String

    ''' <summary>
    ''' The version page is saved to a temporary file in the extract path, read back, and deleted.
    ''' Its leading number, parsed by Val, is the newest update available.
    ''' </summary>
    Private Function GetLatestVersion() As Long
        Dim DownloadFrom As String
        Dim sFileContents As String
        DownloadFrom = "http://www.vendor.example/updates/version.asp"
        _Downloader.DownloadFileWithProgress(DownloadFrom, m_ExtractPath & GetFileNameFromURL(DownloadFrom))
        sFileContents = Me.GetFileContents(m_ExtractPath & GetFileNameFromURL(DownloadFrom))
        File.Delete(m_ExtractPath & GetFileNameFromURL(DownloadFrom))
        Return CLng(Val(sFileContents))
    End Function

    ''' <summary>
    ''' If the extracted folder has no update.txt, the first .txt file returned by GetFiles is moved
    ''' to that name. The Exit For limits this to one file, and when there are no text files nothing
    ''' happens.
    ''' </summary>
    Private Sub RenameAllTextFiles(ByVal p_UpdateNo As Long)
        Dim sFiles() As String
        Dim sFullPath As String
        Dim i As Long
        sFullPath = m_ExtractPath & CStr(p_UpdateNo) & "-upgrade"
        sFiles = System.IO.Directory.GetFiles(sFullPath, "*.txt")
        If Not File.Exists(sFullPath & "\update.txt") Then
            For i = 0 To sFiles.Length - 1
                File.Delete(sFullPath & "\update.txt")
                File.Move(sFiles(i), sFullPath & "\update.txt")
                Exit For
            Next
        End If
    End Sub

    Private Sub txtStatus_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStatus.TextChanged

    End Sub

    ''' <summary>
    ''' End terminates the process immediately, even in the middle of a download or extraction, so
    ''' latest.dat may not be written.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim ans As MsgBoxResult
        ans = MsgBox("Are you sure you want to cancel?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Confirm Cancel")
        If ans = MsgBoxResult.Yes Then
            End
        End If
    End Sub

    Private Sub ProgBar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgBar.Click

    End Sub
End Class
