Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports Newtonsoft.Json.Linq

''' <summary>
''' 自更新
''' </summary>
Public Class UpdateModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Path of the running assembly: DeleteOld scans its folder for leftovers, CheckUpdate hashes
    ''' it against the server's value, and Update renames it and moves the downloaded file into its
    ''' place.
    ''' </summary>
    Private _appPath As String = Assembly.GetExecutingAssembly().Location '本程序所在路径
    Friend Shared _AlviRaUpdateAPIUrl As String = "https://updates.example/Install2025/SetupUpdate.ashx" '更新API

    ''' <summary>
    ''' Set only after the candidate file's hash has matched the server's hash, and always just
    ''' before UpdateIsReady becomes True, so Update sees the verified path.
    ''' </summary>
    Private TargetUpdateFile As String '更新文件路径

    ''' <summary>
    ''' Starts True so a bound view shows checking from construction on; it is cleared by the
    ''' constructor when no update is requested, or else by the Finally block of the CheckUpdate
    ''' thread.
    ''' </summary>
    Private _IsChecking As Boolean = True '正在检查更新
    Public Property IsChecking As Boolean
        Get
            Return _IsChecking
        End Get
        Set(value As Boolean)
            If value = _IsChecking Then Return
            _IsChecking = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsChecking"))
        End Set
    End Property

    ''' <summary>
    ''' Has no PropertyChanged notification; assigning True is what triggers the update itself.
    ''' </summary>
    Private _UpdateIsReady As Boolean
    Public Property UpdateIsReady As Boolean
        Get
            Return _UpdateIsReady
        End Get
        Set(value As Boolean)
            ' Because equal values return early, Update runs once per False-to-True change; Update
            ' resets the flag to False on failure so a later True can try again.
            If value = _UpdateIsReady Then Return
            _UpdateIsReady = value
            ' Update runs synchronously on the setter's thread, which is the CheckUpdate
            ' background thread when set from there.
            If value Then
                Update()
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Both calls start background threads and return at once, so the constructor never waits for
    ''' the check or the cleanup.
    ''' </summary>
    Sub New(update As Boolean)
        If update Then
            CheckUpdate()
            DeleteOld()
        Else
            IsChecking = False
        End If

    End Sub

    ''' <summary>
    ''' 准备自删除
    ''' </summary>
    Private Sub DeleteOld()
        Dim t As New Threading.Thread(Sub()
                                          ' The two-second pause gives a process that just
                                          ' launched this one time to exit and release its renamed
                                          ' file before deletion is attempted.
                                          Thread.Sleep(2000)
                                          Dim _appDir As String = Directory.GetParent(_appPath).FullName
                                          ' Matches the names Update gives the replaced file: the
                                          ' prefix plus yyyyMMddhhmmssfff, which is 4+2+2+2+2+2+3
                                          ' = 17 digits.
                                          Dim r As New Regex("^CalsaRex_\d{17}$", RegexOptions.IgnoreCase)
                                          For Each item In IO.Directory.GetFiles(_appDir, "*", SearchOption.TopDirectoryOnly)
                                              If r.IsMatch(Path.GetFileName(item)) Then
                                                  '提交删除名字匹配的文件
                                                  For ii = 0 To 10
                                                      If Not IO.File.Exists(item) Then Exit For
                                                      Try
                                                          Dim fi As New IO.FileInfo(item)
                                                          ' File.Delete throws on read-only files, so the
                                                          ' attribute is cleared first.
                                                          fi.IsReadOnly = False
                                                          IO.File.Delete(item)
                                                      Catch ex As Exception
                                                          Thread.Sleep(500)
                                                      End Try
                                                  Next
                                              End If

                                          Next

                                      End Sub)
        t.IsBackground = True
        t.Start()
    End Sub
    Private Sub CheckUpdate()
        Dim t As New Threading.Thread(Sub()
                                          Dim updateMD5 As String = New String("0"c, 32)
                                          Dim fileMD5 As String = ""
                                          ' Lower-cased so it compares equal to the server hash
                                          ' and the cache hash, which are also compared in lower
                                          ' case on the local side.
                                          fileMD5 = MD5.CalFileMD5(_appPath).ToLower

                                          Try


                                              Dim p As New Dictionary(Of String, String) From
                                              {
                                                  {"action", "getupdatemd5"},
                                                  {"FixedReferrerID", ""}
                                              }
                                              Dim wr As HttpWebRequest = Http.GetPOSTWebRequest(_AlviRaUpdateAPIUrl, p, New String() {})
                                              Dim resp As HttpWebResponse = wr.GetResponse()
                                              Dim respStr As String = Http.GetResponseAsString(resp, Text.Encoding.UTF8)
                                              Dim json As JObject = JObject.Parse(respStr)
                                              ' Only the md5 field of the JSON reply is used; any
                                              ' failure in the request or parsing falls to the
                                              ' Catch below.
                                              updateMD5 = json("md5")
                                          Catch ex As Exception
                                              ' No answer: taken as up to date, so nothing is downloaded.
                                              updateMD5 = fileMD5
                                          End Try

                                          Try
                                              ' Exit Try still runs the Finally, so IsChecking is
                                              ' cleared when no update is needed.
                                              If fileMD5 = updateMD5 Then Exit Try

                                              ' The same temp name is the download target below,
                                              ' so a verified file from an earlier run is reused
                                              ' without downloading again.
                                              Dim cacheFile As String = Path.Combine(Path.GetTempPath, "CalsaRex.Update")
                                              If IO.File.Exists(cacheFile) Then

                                                  ' A zero-length file is neither used nor deleted
                                                  ' here; it falls through to a fresh download.
                                                  If New IO.FileInfo(cacheFile).Length > 0 Then

                                                      If MD5.CalFileMD5(cacheFile).ToLower = updateMD5 Then
                                                          '是合法的更新文件
                                                          TargetUpdateFile = cacheFile
                                                          ' On success Update exits the process, so nothing
                                                          ' after this line runs.
                                                          UpdateIsReady = True
                                                          Exit Try
                                                      Else
                                                          Try
                                                              IO.File.Delete(cacheFile)
                                                          Catch ex As Exception

                                                          End Try
                                                      End If

                                                  End If
                                              End If

                                              ' Unlike the first request, this one sends the
                                              ' current file's hash along with the getupdate
                                              ' action.
                                              Dim dic As New Dictionary(Of String, String) From
                                                     {
                                                          {"md5", fileMD5},
                                                          {"action", "getupdate"},
                                                          {"FixedReferrerID", ""}
                                                      }
                                              ' Downloads into the temp folder under the same name
                                              ' checked above, so the result lands at cacheFile.
                                              Dim dwn As New DownloadFileHelper2("", _AlviRaUpdateAPIUrl, Path.GetTempPath, dic, "", "CalsaRex.Update") With {
                                                .ContinueDownLoad = False
                                            }

                                              dwn.Start(True)
                                              ' Only the Finish stage is acted on; any other stage
                                              ' leaves whatever was written in place.
                                              If dwn.CurrentStage = DownloadFileHelper2.Stage.Finish Then
                                                  ' The downloaded file is hashed again; a partial or
                                                  ' different file is deleted rather than installed.
                                                  If IO.File.Exists(dwn.CacheFilePath) AndAlso MD5.CalFileMD5(dwn.CacheFilePath).ToLower = updateMD5 Then
                                                      TargetUpdateFile = dwn.CacheFilePath
                                                      UpdateIsReady = True
                                                  Else
                                                      Try
                                                          IO.File.Delete(dwn.CacheFilePath)
                                                      Catch ex As Exception

                                                      End Try
                                                  End If
                                              End If

                                          Catch ex As Exception

                                          Finally
                                              ' Runs on every path, including exceptions swallowed
                                              ' by the empty Catch, and raises PropertyChanged on
                                              ' this background thread.
                                              IsChecking = False
                                          End Try


                                      End Sub)

        t.IsBackground = True
        t.Start()
    End Sub


    Friend Sub Update()
        ' The timestamp gives the old file a name that DeleteOld's 17-digit pattern will find on
        ' the next start.
        Dim oldPath As String = Path.Combine(Path.GetDirectoryName(_appPath), "CalsaRex_" & Now.ToString("yyyyMMddhhmmssfff"))
        Try
            If File.Exists(TargetUpdateFile) Then
                ' Renaming first frees the original path, so the verified file can be moved there
                ' under the name the program was started with.
                My.Computer.FileSystem.RenameFile(_appPath, Path.GetFileName(oldPath))
                System.IO.File.Move(TargetUpdateFile, _appPath)
                ' Relaunches the new file with the original arguments, each wrapped in quotes,
                ' plus a trailing selfupdate argument.
                Process.Start(_appPath, String.Join(" ", Common.Args.Select(Function(a) """" & a & """")) & " selfupdate")
                Environment.Exit(0)


            End If
        Catch ex As Exception
            ' Rolls back only when the move never happened (nothing at the app path) and the
            ' renamed file still exists; if the move succeeded but the launch failed, the new file
            ' stays.
            If Not File.Exists(_appPath) AndAlso File.Exists(oldPath) Then File.Move(oldPath, _appPath)
            ' Resetting the flag lets a later assignment of True retry the update.
            UpdateIsReady = False
        End Try

    End Sub
End Class
