Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Controls

''' <summary>
''' Installs apps of the catalogue into App\&lt;GUID&gt; with their Reg file.
''' </summary>
Public Class Install
    ''' <summary>
    ''' Installs the essential apps that are missing or out of date, showing each one's name in
    ''' text. One that fails doesn't stop the others.
    ''' </summary>
    Public Shared Sub InstallApps(einfo As ExtraInfo, text As TextBlock)
        For Each app In If(AppInfo.Parse(HttpAPI.GetAppList()), New AppInfo() {}).Where(Function(a) a.Essential)
            text.Dispatcher.Invoke(Sub() text.Text = "正在安装 " & app.Name)
            InstallApp(app, If(einfo Is Nothing, "", einfo.Company))
        Next
    End Sub

    ''' <summary>
    ''' Downloads the app's package, unpacks it into its folder and writes its Reg file, the source
    ''' being who it was installed for. An app that is current is left alone. True when the app is
    ''' installed afterwards.
    ''' </summary>
    Public Shared Function InstallApp(app As AppInfo, source As String) As Boolean
        Dim info = app.InstallInfo
        If info.Installed AndAlso Not info.NeedUpdate Then Return True
        Dim url = New Uri(New Uri(CommonConstant.HttpAPIUrl), app.PackageUrl).AbsoluteUri
        Dim download As New DownloadFileHelper(app.GUID & ".zip", url, CommonConstant.DownloadCacheDir, "") With {.ForceRedownload = True}
        download.Start(True)
        If download.CurrentStage <> DownloadFileHelper.Stage.Finish Then Return False
        Try
            Using package = ZipFile.OpenRead(download.CacheFilePath)
                For Each entry In package.Entries
                    Dim target = Path.Combine(info.Dir, entry.FullName)
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    If entry.Name <> "" Then entry.ExtractToFile(target, True)
                Next
            End Using
        Catch ex As Exception
            Return False
        Finally
            File.Delete(download.CacheFilePath)
        End Try
        If Not info.Installed Then info.Index = InstallInfo.GetAllInstallGUID().Length
        info.oldmd5 = app.md5
        info.version = app.Version
        info.backColor = app.backcolor
        info.Path = app.Path
        info.Name = app.Name
        info.ResourceFrom = source
        Directory.CreateDirectory(CommonConstant.InstallPath & "Reg")
        info.Update()
        Return info.Installed
    End Function
End Class
