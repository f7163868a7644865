' Stand-in for the vendor's update server and for the site that the connection check asks.
' It listens on a local port as the HTTP proxy that the updater's requests go through, and answers
' from a folder of N-upgrade.zip files: /updates/version.asp gives the highest N, /updates/files/NAME
' gives that file (404 when the folder lacks it), and any other address answers 200.
' Usage: mono UpdateServer.exe FOLDER PORT
Imports System.IO
Imports System.Net

Public Module UpdateServer

    Public Sub Main(ByVal sArgs() As String)
        Serve(sArgs(0), CInt(sArgs(1)))
        Console.WriteLine("Update server stand-in listening on port " & sArgs(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ' Starts answering requests on a background thread; stop the returned listener to end it
    Public Function Serve(ByVal Folder As String, ByVal Port As Integer) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & CStr(Port) & "/")
        listener.Start()
        Dim worker As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim context As HttpListenerContext = listener.GetContext()
                        Try
                            Answer(context, Folder)
                        Catch ex As Exception
                            ' the client went away before it had its answer
                        End Try
                    Loop
                Catch ex As Exception
                    ' the listener was stopped
                End Try
            End Sub)
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Answer(ByVal context As HttpListenerContext, ByVal Folder As String)
        Dim sPath As String = context.Request.Url.AbsolutePath
        Dim body() As Byte = New Byte() {}

        If sPath = "/updates/version.asp" Then
            Dim latest As Long = 0
            For Each sFile As String In Directory.GetFiles(Folder, "*-upgrade.zip")
                latest = Math.Max(latest, CLng(Val(Path.GetFileName(sFile))))
            Next
            body = Text.Encoding.ASCII.GetBytes(CStr(latest))
        ElseIf sPath.StartsWith("/updates/files/") Then
            Dim sFile As String = Path.Combine(Folder, Path.GetFileName(sPath))
            If File.Exists(sFile) Then
                body = File.ReadAllBytes(sFile)
            Else
                context.Response.StatusCode = 404
            End If
        End If

        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub

End Module
