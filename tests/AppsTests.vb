Imports System.IO
Imports System.IO.Compression
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Installing apps of the catalogue that the stand-in server serves.
''' </summary>
Public Class AppsTests
    ''' <summary>
    ''' A site whose catalogue holds one app a GUID, the first essential, each with a zip package
    ''' holding tool.lsp, or, given as text other than "", that text.
    ''' </summary>
    Private Shared Function MakeSite(ParamArray packages As String()) As String
        Dim site = NewFolder()
        Dim catalogue As New JArray
        For i = 0 To packages.Length - 1
            Dim guid = System.Guid.NewGuid.ToString
            ' InstallApp resolves the relative packageurl against CommonConstant.HttpAPIUrl, the
            ' base that AppList.json is fetched from, so packages sit in a folder beside the
            ' catalogue.
            Dim zip = Path.Combine(site, "telleza", "packages", guid & ".zip")
            ' An empty string asks for a real zip; any other text is written as the package's raw
            ' bytes, as in the broken-package test.
            If packages(i) = "" Then
                Dim content = NewFolder()
                File.WriteAllText(Path.Combine(content, "tool.lsp"), "(defun c:hello () (princ ""hello""))")
                Directory.CreateDirectory(Path.GetDirectoryName(zip))
                ' tool.lsp lands at the zip's root, so InstallApp unpacks it straight into the
                ' app's folder.
                ZipFile.CreateFromDirectory(content, zip)
            Else
                WriteFile(zip, packages(i))
            End If
            ' The md5 is the package's own hash, which InstallApp records as oldmd5; only the
            ' first app is essential.
            catalogue.Add(New JObject From {{"guid", guid}, {"name", "App " & i}, {"version", "1.2"}, {"essential", i = 0},
                          {"md5", MD5.CalFileMD5(zip)}, {"packageurl", "packages/" & guid & ".zip"}})
        Next
        WriteFile(Path.Combine(site, "telleza", "AppList.json"), catalogue.ToString)
        Return site
    End Function

    Private Shared Function Catalogue() As AppInfo()
        Return AppInfo.Parse(HttpAPI.GetAppList())
    End Function

    <Fact>
    Public Sub InstallApp_InstallsAnApp_LeavesItAloneWhenCurrent()
        Dim site = MakeSite("")
        Dim server = StartServer(site)
        Dim app = Catalogue().Single
        Assert.True(app.Essential)
        Assert.True(Install.InstallApp(app, "某公司"))
        Assert.True(File.Exists(Path.Combine(app.InstallInfo.Dir, "tool.lsp")))
        Assert.Contains(app.GUID, InstallInfo.GetAllInstallGUID())
        Dim reg = File.ReadAllText(app.InstallInfo.RegFile)
        Assert.Contains("<resourcefrom>某公司</resourcefrom>", reg)
        ' A new InstallInfo given only the GUID reads back what the Reg file holds.
        Dim back As New InstallInfo With {.GUID = app.GUID}
        Assert.Equal({"App 0", "1.2", app.md5}, {back.Name, back.version, back.oldmd5})

        ' With the package gone, success here shows that a current app returns True before any
        ' download.
        File.Delete(Path.Combine(site, "telleza", "packages", app.GUID & ".zip"))
        Assert.True(Install.InstallApp(Catalogue().Single, ""))
        Dim catalogueFile = Path.Combine(site, "telleza", "AppList.json")
        ' A changed md5 marks the installed app as out of date, so InstallApp downloads again,
        ' finds no package and returns False.
        File.WriteAllText(catalogueFile, File.ReadAllText(catalogueFile).Replace(app.md5, "0123"))
        Dim changed = Catalogue().Single
        Assert.True(changed.InstallInfo.NeedUpdate)
        Assert.False(Install.InstallApp(changed, ""))
        server.Stop()
    End Sub

    <Fact>
    Public Sub InstallApp_ABrokenPackageLeavesNoRegFile()
        Dim server = StartServer(MakeSite("not a zip"))
        Dim app = Catalogue().Single
        ' ZipFile.OpenRead rejects the text, so InstallApp returns before it writes the Reg file.
        Assert.False(Install.InstallApp(app, ""))
        Assert.False(File.Exists(app.InstallInfo.RegFile))
        Assert.DoesNotContain(app.GUID, InstallInfo.GetAllInstallGUID())
        server.Stop()
    End Sub

    <Fact>
    Public Sub AppViewModel_ListsTheCatalogue_SelectingAnAppInstallsIt()
        Dim server = StartServer(MakeSite("", ""))
        ' Installing the first app beforehand makes the model's apps start as selected and not
        ' selected.
        Assert.True(Install.InstallApp(Catalogue()(0), ""))

        Dim model As New AppViewModel
        Assert.Equal({True, False}, model.Apps.Select(Function(a) a.IsSelected))
        Dim other = model.Apps(1)
        other.IsSelected = True
        ' The handler sets IsBusy before it starts its task, so this wait ends only when the
        ' install has finished, or fails after 20 seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not other.IsBusy, 20000))
        Assert.True(other.Installed)
        ' IsSelected stays set because the install succeeded; a failed install would clear it.
        Assert.True(other.IsSelected)
        server.Stop()
    End Sub
End Class
