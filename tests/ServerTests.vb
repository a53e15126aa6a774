Imports System.IO
Imports Xunit

''' <summary>
''' The jobs that reach the product's servers, against the stand-in server.
''' </summary>
Public Class ServerTests
    <Fact>
    Public Sub Install_ListsTheResources_EachFileLandsWithItsTime()
        Dim site = NewFolder()
        Dim stamps As New Dictionary(Of String, Date)
        For Each name In {"telleza.cui", "TELLEZA Store.exe"}
            Dim served = Path.Combine(site, "telleza", "Resources", name)
            WriteFile(served, "content of " & name)
            ' stamps.Count + 1 gives the first file day 1 and the second day 2, so the two times
            ' differ; they are read back so the comparison uses what the file system kept.
            File.SetLastWriteTimeUtc(served, New Date(2024, 3, stamps.Count + 1, 8, 0, 0, DateTimeKind.Utc))
            stamps(name) = File.GetLastWriteTimeUtc(served)
        Next
        Dim server = StartServer(site)
        Dim list = HttpAPI.GetResourceList()
        Assert.Equal(2, list.Count)

        ' As InstallThread downloads each entry.
        For Each entry In list
            ' Each entry is a relative path, a colon, then the file's time as a FILETIME number.
            Dim ent As String() = entry.Split(":")
            Dim fileUrl As String = CommonConstant.HttpAPIUrl & ent(0)
            Dim positions As New List(Of Long)
            ' ForceRedownload ignores any cached copy, and Delete removes the cache file once the
            ' file is in the install folder, as the checks below confirm.
            Dim acDown As New DownloadFileHelper(Path.GetFileName(fileUrl), fileUrl, CommonConstant.DownloadCacheDir, CommonConstant.InstallPath) With {.Delete = True, .ForceRedownload = True}
            AddHandler acDown.ReportPosition, Sub(s, pos) positions.Add(pos)
            ' The stage is checked as soon as Start(True) returns, so the test relies on True
            ' making the call wait for the download.
            acDown.Start(True)
            Assert.Equal(DownloadFileHelper.Stage.Finish, acDown.CurrentStage)
            Assert.Equal(acDown.ContentLength, positions.Last)
            Assert.False(File.Exists(acDown.CacheFilePath))
            Dim installed As New FileInfo(Path.Combine(acDown.DesPath, acDown.FileName))
            ' The install step sets the time from the list; it must come out equal to the served
            ' file's time.
            installed.LastWriteTimeUtc = DateTime.FromFileTimeUtc(CLng(ent(1)))
            Assert.Equal(stamps(installed.Name), File.GetLastWriteTimeUtc(installed.FullName))
            Assert.Equal("content of " & installed.Name, File.ReadAllText(installed.FullName))
        Next
        server.Stop()
        ' With the server stopped the list is empty rather than an exception.
        Assert.Empty(HttpAPI.GetResourceList())
    End Sub

    <Fact>
    Public Sub Workshop_DownloadsNamedFromTheUrl_NeverFinishesWhenMissingOrNoServer()
        Dim site = NewFolder()
        WriteFile(Path.Combine(site, "TELLEZA", "TELLEZAWorkshop", "TELLEZAWorkshop.exe"), "workshop")
        Dim server = StartServer(site)
        ' The empty file name makes the helper take the name from the URL's last segment; with no
        ' destination and Delete False, the file stays in this folder and CacheFilePath points at
        ' it.
        Dim temp = NewFolder()
        ' As SetupWorkshop_Click does.
        Dim dfh As New DownloadFileHelper("", server.Prefix & "TELLEZA/TELLEZAWorkshop/TELLEZAWorkshop.exe", temp, "") With {.Delete = False, .ForceRedownload = True}
        dfh.Start(True)
        Assert.Equal(DownloadFileHelper.Stage.Finish, dfh.CurrentStage)
        Assert.Equal("workshop", File.ReadAllText(Path.Combine(temp, "TELLEZAWorkshop.exe")))
        Assert.Equal(Path.Combine(temp, "TELLEZAWorkshop.exe"), dfh.CacheFilePath)

        Dim missing As New DownloadFileHelper("", CommonConstant.HttpAPIUrl & "Resources/none.dll", NewFolder(), NewFolder())
        missing.Start(True)
        Assert.Equal(DownloadFileHelper.Stage.Failed, missing.CurrentStage)
        server.Stop()
        Dim down As New DownloadFileHelper("", server.Prefix & "TELLEZAWorkshop.exe", NewFolder(), "")
        down.Start(True)
        Assert.Equal(DownloadFileHelper.Stage.Failed, down.CurrentStage)
    End Sub

    <Fact>
    Public Sub Download_PostsFieldsAndResumesACachedPart()
        Dim site = NewFolder()
        WriteFile(Path.Combine(site, "Install2025", "CalsaRex.exe"), "new build of the wizard")
        Dim server = StartServer(site)
        Dim cache = NewFolder()
        ' The cache already holds a prefix of the served text; with ContinueDownLoad the helper
        ' resumes after it, and the result holds the whole text once, not the prefix twice.
        File.WriteAllText(Path.Combine(cache, "CalsaRex.Update"), "new build")
        Dim fields As New Dictionary(Of String, String) From {{"action", "getupdate"}}
        ' The action field is posted to SetupUpdate.ashx, and what comes back is the file put at
        ' Install2025\CalsaRex.exe.
        Dim download As New DownloadFileHelper2("", server.Prefix & "Install2025/SetupUpdate.ashx", cache, fields, "", "CalsaRex.Update") With {.ContinueDownLoad = True}
        download.Start(True)
        Assert.Equal(DownloadFileHelper.Stage.Finish, download.CurrentStage)
        Assert.Equal("new build of the wizard", File.ReadAllText(download.CacheFilePath))
        server.Stop()
    End Sub

    <Fact>
    Public Sub SelfUpdate_DeletesADownloadWhoseMD5IsNotTheServers_AndOldBuilds()
        Dim site = NewFolder()
        Dim update = Path.Combine(site, "Install2025", "CalsaRex.exe")
        WriteFile(update, "published build")
        Dim server = StartServer(site)
        ' Rewriting the file after the server has started makes the download differ from the
        ' published build, so its MD5 check fails.
        File.WriteAllText(update, "corrupted build")
        Dim cached = Path.Combine(Path.GetTempPath, "CalsaRex.Update")
        ' A cached update that must be gone once the check ends.
        File.WriteAllText(cached, "stale")
        Dim self = GetType(UpdateModel).Assembly.Location
        Dim selfMD5 = MD5.CalFileMD5(self)
        ' A name with an underscore and a 17-digit stamp counts as an old build and is removed;
        ' CalsaRex_1 doesn't fit that shape and stays.
        Dim oldBuild = Path.Combine(Path.GetDirectoryName(self), "CalsaRex_20240101120000123")
        Dim otherFile = Path.Combine(Path.GetDirectoryName(self), "CalsaRex_1")
        File.WriteAllText(oldBuild, "")
        File.WriteAllText(otherFile, "")
        UpdateModel._AlviRaUpdateAPIUrl = server.Prefix & "Install2025/SetupUpdate.ashx"

        Dim model As New UpdateModel(True)
        ' True starts the check in the background; SpinUntil waits up to 20 seconds for IsChecking
        ' to clear and returns False on timeout.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not model.IsChecking, 20000))
        Assert.False(model.UpdateIsReady)
        Assert.False(File.Exists(cached))
        ' The running assembly's MD5 is unchanged, so the rejected download replaced nothing.
        Assert.Equal(selfMD5, MD5.CalFileMD5(self))
        ' Old builds are removed apart from the check, hence a second wait.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not File.Exists(oldBuild), 10000))
        Assert.True(File.Exists(otherFile))
        File.Delete(otherFile)
        server.Stop()
    End Sub
End Class
