' Stand-in for the update server: serves version.php and update.zip on 127.0.0.1.
' Usage: UpdateServer.exe PORT FOLDER VERSION - version.php answers {"version": VERSION}, update.zip is the zip of FOLDER.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Module Program
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Serving " & args(1) & " as " & args(2) & " on port " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim path As String = context.Request.Url.AbsolutePath
            Dim body As Byte() = Encoding.UTF8.GetBytes("Not found")
            context.Response.StatusCode = 404
            If path.EndsWith("version.php") Then
                body = Encoding.UTF8.GetBytes("{""version"": " & JsonConvert.ToString(args(2)) & "}")
                context.Response.StatusCode = 200
            ElseIf path.EndsWith("update.zip") Then
                Dim zipPath As String = System.IO.Path.GetTempFileName()
                File.Delete(zipPath)
                ZipFile.CreateFromDirectory(args(1), zipPath)
                body = File.ReadAllBytes(zipPath)
                File.Delete(zipPath)
                context.Response.StatusCode = 200
            End If
            context.Response.ContentLength64 = body.Length
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
