Imports System.IO
Imports System.Net

''' <summary>
''' Downloads one file into CacheDir, reporting the position as it reads; once it is whole, copies
''' it to DesPath (when one is given) and, with Delete set, removes the cached copy.
''' </summary>
Public Class DownloadFileHelper
    Enum Stage
        Ready
        Downloading
        Copying
        Finish
        Failed
    End Enum

    Public Event ReportPosition(sender As Object, pos As Long)

    Public Property FileName As String
    Public Property Url As String
    Public Property CacheDir As String
    Public Property DesPath As String
    Public Property Delete As Boolean
    ''' <summary>
    ''' Without it, a file already in the cache is taken as it is.
    ''' </summary>
    Public Property ForceRedownload As Boolean
    ''' <summary>
    ''' Resumes a partly cached file where it ends, when the server answers the range.
    ''' </summary>
    Public Property ContinueDownLoad As Boolean
    Public Property ContentLength As Long
    Public Property CurrentStage As Stage = Stage.Ready
    Protected CacheFileName As String

    ''' <param name="fileName">"" takes the name from the URL.</param>
    Public Sub New(fileName As String, url As String, cacheDir As String, desPath As String)
        Me.FileName = If(fileName = "", Path.GetFileName(New Uri(url).LocalPath), fileName)
        Me.Url = url
        Me.CacheDir = cacheDir
        Me.DesPath = desPath
        CacheFileName = Me.FileName
    End Sub

    Public ReadOnly Property CacheFilePath As String
        Get
            Return Path.Combine(CacheDir, CacheFileName)
        End Get
    End Property

    ''' <param name="rangeFrom">Above 0, asks for the rest of the file from there.</param>
    Protected Overridable Function CreateRequest(rangeFrom As Long) As HttpWebRequest
        Dim request As HttpWebRequest = WebRequest.Create(Url)
        If rangeFrom > 0 Then request.AddRange(rangeFrom)
        Return request
    End Function

    Public Sub Start(wait As Boolean)
        If wait Then
            Download()
        Else
            Dim t As New Threading.Thread(AddressOf Download) With {.IsBackground = True}
            t.Start()
        End If
    End Sub

    Private Sub Download()
        Try
            CurrentStage = Stage.Downloading
            Directory.CreateDirectory(CacheDir)
            If ForceRedownload OrElse ContinueDownLoad OrElse Not File.Exists(CacheFilePath) Then
                Dim pos As Long = 0
                If ContinueDownLoad AndAlso File.Exists(CacheFilePath) Then pos = New FileInfo(CacheFilePath).Length
                Using response As HttpWebResponse = CreateRequest(pos).GetResponse()
                    If response.StatusCode <> HttpStatusCode.PartialContent Then pos = 0
                    ContentLength = pos + response.ContentLength
                    Using input = response.GetResponseStream(), output As New FileStream(CacheFilePath, If(pos = 0, FileMode.Create, FileMode.Append))
                        Dim buffer(65535) As Byte
                        Dim count = input.Read(buffer, 0, buffer.Length)
                        While count > 0
                            output.Write(buffer, 0, count)
                            pos += count
                            RaiseEvent ReportPosition(Me, pos)
                            count = input.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                    If response.ContentLength >= 0 AndAlso pos < ContentLength Then Throw New IOException("download cut short")
                End Using
            End If
            If DesPath <> "" Then
                CurrentStage = Stage.Copying
                Directory.CreateDirectory(DesPath)
                File.Copy(CacheFilePath, Path.Combine(DesPath, FileName), True)
                If Delete Then File.Delete(CacheFilePath)
            End If
            CurrentStage = Stage.Finish
        Catch ex As Exception
            CurrentStage = Stage.Failed
        End Try
    End Sub
End Class

''' <summary>
''' A DownloadFileHelper that posts the fields to the URL and caches under a fixed file name.
''' </summary>
Public Class DownloadFileHelper2
    Inherits DownloadFileHelper
    Private ReadOnly PostFields As Dictionary(Of String, String)

    Public Sub New(fileName As String, url As String, cacheDir As String, postFields As Dictionary(Of String, String), desPath As String, cacheFileName As String)
        MyBase.New(fileName, url, cacheDir, desPath)
        Me.PostFields = postFields
        Me.CacheFileName = cacheFileName
    End Sub

    Protected Overrides Function CreateRequest(rangeFrom As Long) As HttpWebRequest
        Return Http.GetPOSTWebRequest(Url, PostFields, New String() {}, rangeFrom)
    End Function
End Class
