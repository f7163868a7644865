Imports System.IO
Imports System.Net

' Downloads a file over HTTP into a local file, reporting its size and progress through events
Public Class WebFileDownloader

    Public Event FileDownloadSizeObtained(ByVal iFileSize As Long)
    Public Event AmountDownloadedChanged(ByVal iNewProgress As Long)
    Public Event FileDownloadComplete()
    Public Event FileDownloadFailed(ByVal ex As System.Exception)

    ' DownloadFileWithProgress
    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Try
            Using response As WebResponse = WebRequest.Create(URL).GetResponse()
                ' ContentLength is passed on as the server sent it; without a Content-Length
                ' header it is -1, so handlers can see -1 instead of a size.
                RaiseEvent FileDownloadSizeObtained(response.ContentLength)

                Using responseStream As Stream = response.GetResponseStream(), _
                      destinationFile As New FileStream(Location, FileMode.Create, FileAccess.Write)
                    Dim buff(4096) As Byte
                    Dim bytes_read As Int32
                    Dim total_read As Long = 0

                    ' Read may return fewer bytes than asked, so only bytes_read bytes are written
                    ' each time, and a return of zero marks the end of the stream.
                    bytes_read = responseStream.Read(buff, 0, 4096)
                    While bytes_read > 0
                        destinationFile.Write(buff, 0, bytes_read)
                        total_read += bytes_read
                        ' Raised after every chunk with the running total, on the thread doing the
                        ' download.
                        RaiseEvent AmountDownloadedChanged(total_read)
                        bytes_read = responseStream.Read(buff, 0, 4096)
                    End While
                End Using
            End Using
            ' Raised only once both Using blocks have closed the stream and the file, and not when
            ' an exception reached the Catch.
            RaiseEvent FileDownloadComplete()

        Catch ex As Exception
            RaiseEvent FileDownloadFailed(ex)
        End Try
    End Sub

    ' FormatFileSize
    Public Shared Function FormatFileSize(ByVal Size As Long) As String
        If Size < 1024 Then
            Return CStr(Size) & " bytes"
        ElseIf Size < 1024 * 1024 Then
            ' The / operator gives a Double, so 1536 becomes 1.5 and is formatted as "1.50 KB"
            ' using the current culture's decimal separator.
            Return Format(Size / 1024, "0.00") & " KB"
        Else
            Return Format(Size / (1024 * 1024), "0.00") & " MB"
        End If
    End Function

End Class
