' Stand-in for the product's servers (the API and files under CommonConstant.HttpAPIUrl, the
' update API and the workshop download), which can't be had: it serves a folder on 127.0.0.1.
'   GET  <path>                      the file <folder>\<path>
'   GET  <dir>/ResourceList.ashx     JSON array "<dir-relative path>:<FileTimeUtc>" of the files
'                                    under <folder>\<dir>\Resources
'   POST <dir>/SetupUpdate.ashx      action=getupdatemd5: {"md5": ...} of <folder>\<dir>\CalsaRex.exe,
'                                    as published when the server started; action=getupdate: that file
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Module Program
    ''' <summary>
    ''' CalsaRexServer.exe &lt;port&gt; &lt;folder&gt;
    ''' </summary>
    Sub Main(args As String())
        Dim server = StandInServer.Start(CInt(args(0)), args(1))
        Console.WriteLine("Serving " & server.Root & " at " & server.Prefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Class StandInServer
    Public ReadOnly Property Root As String
    Public ReadOnly Property Prefix As String
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly PublishedMD5 As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Sub New(port As Integer, folder As String)
        Root = Path.GetFullPath(folder)
        Prefix = "http://127.0.0.1:" & port & "/"
        For Each update In Directory.GetFiles(Root, "CalsaRex.exe", SearchOption.AllDirectories)
            Using md5 = System.Security.Cryptography.MD5.Create(), stream = File.OpenRead(update)
                PublishedMD5(update) = String.Concat(md5.ComputeHash(stream).Select(Function(b) b.ToString("x2")))
            End Using
        Next
        Listener.Prefixes.Add(Prefix)
    End Sub

    Public Shared Function Start(port As Integer, folder As String) As StandInServer
        Dim server As New StandInServer(port, folder)
        server.Listener.Start()
        server.Listener.BeginGetContext(AddressOf server.Serve, Nothing)
        Return server
    End Function

    Public Sub [Stop]()
        Listener.Close()
    End Sub

    ''' <summary>
    ''' Answers one request, having asked for the next; a stopped server asks for none.
    ''' </summary>
    Private Sub Serve(result As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = Listener.EndGetContext(result)
        Catch ex As Exception
            Return
        End Try
        Listener.BeginGetContext(AddressOf Serve, Nothing)
        Dim response = context.Response
        Try
            Dim local = Path.Combine(Root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            Dim dir = Path.GetDirectoryName(local)
            Select Case Path.GetFileName(local).ToLower
                Case "resourcelist.ashx"
                    Dim resources = Path.Combine(dir, "Resources")
                    Dim entries = Directory.GetFiles(resources, "*", SearchOption.AllDirectories).Select(
                        Function(f) """" & HttpUtility.JavaScriptStringEncode(f.Substring(dir.Length + 1).Replace("\", "/") & ":" & File.GetLastWriteTimeUtc(f).ToFileTimeUtc) & """")
                    Send(response, Encoding.UTF8.GetBytes("[" & String.Join(",", entries) & "]"))
                Case "setupupdate.ashx"
                    Dim form = HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
                    Dim update = Path.Combine(dir, "CalsaRex.exe")
                    Select Case form("action")
                        Case "getupdatemd5"
                            Send(response, Encoding.UTF8.GetBytes("{""md5"": """ & PublishedMD5(update) & """}"))
                        Case "getupdate"
                            Send(response, File.ReadAllBytes(update))
                        Case Else
                            response.StatusCode = 400
                    End Select
                Case Else
                    Send(response, File.ReadAllBytes(local))
            End Select
        Catch ex As Exception
            response.StatusCode = 404
        End Try
        response.Close()
    End Sub

    Private Shared Sub Send(response As HttpListenerResponse, body As Byte())
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub
End Class
