Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Checks AppInfo.Parse against small JSON catalogues. An entry whose cadtools is a string is
''' dropped and the other entries are kept. An array whose only entry fails gives Nothing, not an
''' empty array. The Video link depends on key order: when video is read before path, the path part
''' comes out empty. An entry whose GUID has both an App folder and a Reg file under
''' CommonConstant.InstallPath starts selected, and a fresh GUID does not.
''' </summary>
Public Class AppInfoTests
    <Fact>
    Public Sub Parse_DropsABadEntry_KeepsTheOthers()
        Dim apps = AppInfo.Parse(JArray.Parse("[{""name"": ""A"", ""cadtools"": ""maybe""}, {""name"": ""B"", ""cadtools"": true, ""essential"": true}]"))
        Assert.Equal("B", apps.Single.Name)
        Assert.True(apps(0).Essential)
        Assert.Null(AppInfo.Parse(JArray.Parse("[{""vip"": ""x""}]")))
    End Sub

    <Fact>
    Public Sub Parse_VideoBeforePathGivesAnEmptyPathPart()
        Dim before = AppInfo.Parse(JObject.Parse("{""video"": ""v.mp4"", ""path"": ""Tools""}"))
        Dim after = AppInfo.Parse(JObject.Parse("{""path"": ""Tools"", ""video"": ""v.mp4""}"))
        Assert.EndsWith("appvideo.ashx?path=%5Cv.mp4", before.Video)
        Assert.EndsWith("appvideo.ashx?path=Tools%5Cv.mp4", after.Video)
    End Sub

    <Fact>
    Public Sub Parse_InstalledEntriesStartSelected()
        Dim installed = Guid.NewGuid.ToString
        Directory.CreateDirectory(CommonConstant.InstallPath & "App\" & installed)
        WriteFile(CommonConstant.InstallPath & "Reg\" & installed, "<installinfo><name>A</name></installinfo>")
        Dim apps = AppInfo.Parse(JArray.Parse("[{""guid"": """ & installed & """}, {""guid"": """ & Guid.NewGuid.ToString & """}]"))
        Assert.Equal({True, False}, apps.Select(Function(a) a.IsSelected))
    End Sub
End Class
