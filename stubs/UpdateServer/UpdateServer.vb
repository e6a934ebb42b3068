' STAND-IN for the vendor's update server: serves the folder named on the command line over HTTP
' on 127.0.0.1. A folder answers with an Apache-style listing (subfolders marked [DIR], their link
' text ending in a slash), a file with its bytes, a missing one with 404; download/check_um.php
' appends its query to check_um.log in the served folder and answers OK.
' Usage: UpdateServer.exe FOLDER PORT
Imports System.IO
Imports System.Net
Imports System.Text

Module UpdateServer

    Sub Main(ByVal args As String())
        Dim root As String = Path.GetFullPath(args(0))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        listener.Start()
        Console.WriteLine("Serving " & root & " on http://127.0.0.1:" & args(1) & "/")
        While True
            Dim context = listener.GetContext()
            Try
                Answer(root, context)
            Catch ex As Exception
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        End While
    End Sub

    Private Sub Answer(ByVal root As String, ByVal context As HttpListenerContext)
        Dim urlPath As String = Uri.UnescapeDataString(context.Request.Url.AbsolutePath)
        While urlPath.Contains("//")
            urlPath = urlPath.Replace("//", "/")
        End While
        Dim local As String = Path.Combine(root, urlPath.TrimStart("/"c))
        Dim body As Byte()
        If urlPath.EndsWith("/download/check_um.php") Then
            File.AppendAllText(Path.Combine(root, "check_um.log"), context.Request.Url.Query.TrimStart("?"c) & vbLf)
            body = Encoding.UTF8.GetBytes("OK")
        ElseIf Directory.Exists(local) Then
            Dim html As New StringBuilder("<html><body><h1>Index of " & urlPath & "</h1><pre>" & vbLf)
            For Each folder In Directory.GetDirectories(local)
                Dim name = Path.GetFileName(folder)
                html.Append("<img src=""/icons/folder.gif"" alt=""[DIR]""> <a href=""" & name & "/"">" & name & "/</a>" & vbLf)
            Next
            For Each file In Directory.GetFiles(local)
                Dim name = Path.GetFileName(file)
                html.Append("<a href=""" & name & """>" & name & "</a>" & vbLf)
            Next
            body = Encoding.UTF8.GetBytes(html.Append("</pre></body></html>").ToString)
        ElseIf File.Exists(local) Then
            body = File.ReadAllBytes(local)
        Else
            context.Response.StatusCode = 404
            body = Encoding.UTF8.GetBytes("Not Found")
        End If
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

End Module
