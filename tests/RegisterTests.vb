Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Windows integration against the stand-ins of stubs/: WScript.Shell, sc and schtasks.
''' </summary>
Public Class RegisterTests
    ''' <summary>
    ''' Runs once before the class's first test: copies of the assembly holding WScriptShell go into
    ''' a new folder as sc.exe and schtasks.exe, so launching those names runs that assembly.
    ''' </summary>
    Shared Sub New()
        Dim bin = NewFolder()
        Dim tools = GetType(AlviRa.Stubs.WScriptShell).Assembly.Location
        For Each name In {"sc.exe", "schtasks.exe"}
            File.Copy(tools, Path.Combine(bin, name))
        Next
        ' Gives the copies the execute bit, which a Unix-like host needs before it will run them.
        Process.Start("chmod", "+x """ & String.Join(""" """, Directory.GetFiles(bin)) & """").WaitForExit()
        ' Put first on PATH so these copies win over any tool of the same name; the change holds
        ' for this process and the processes it starts.
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>
    ''' What the tool prints, or Nothing when it fails.
    ''' </summary>
    Private Shared Function Query(tool As String, arguments As String) As String
        Using p = Process.Start(New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Output is read to the end before WaitForExit, because a child that fills the pipe
            ' would otherwise block while the test waits on it.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit gives Nothing, which lets a test assert that a service or task is
            ' absent.
            Return If(p.ExitCode = 0, output, Nothing)
        End Using
    End Function

    <Fact>
    Public Sub InstallOrder_MakesLinksEntryServiceAndTask_ThenIsInstalled()
        ' With the uninstall entry removed, IsInstalled starts False.
        Registry.CurrentUser.DeleteSubKeyTree(Register.UninstallKey, False)
        Assert.False(Register.IsInstalled())
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Dim store = CommonConstant.InstallPath & "TELLEZA Store.exe"

        ' In InstallThread's order, the store having been downloaded.
        Register.DeleteLink("ProfileLock.exe")
        Register.DeleteLink("PboLauncher.exe")
        Register.UninstallService()
        Register.ClearProcess(False)
        ' Written as the downloaded store would be, since the links made below target it.
        WriteFile(store, "store")
        Register.RegistToWindows()
        Register.WriteToStartMenu()
        Register.CreatLink("赫思CAD工具商店", desktop, "管理赫思CAD工具的功能", store, "", "")
        Register.InstallService()
        Register.InstallSchedulerLast()
        Register.ClearCompanyData()

        For Each folder In {desktop, Register.StartMenuFolder}
            ' Each shortcut is read back through WScript.Shell, and in both folders its target
            ' must be the store.
            Dim link = CreateObject("WScript.Shell").CreateShortcut(Path.Combine(folder, "赫思CAD工具商店.lnk"))
            Assert.Equal(store, link.TargetPath)
        Next
        Assert.Equal("""" & CommonConstant.InstallPath & "CalsaRex.exe""", Registry.CurrentUser.OpenSubKey(Register.UninstallKey).GetValue("UninstallString"))
        Assert.Contains("TELLEZASilenceInstall.exe", Query("sc.exe", "query TELLEZAService"))
        ' The task must call CalsaRex.exe with the update argument.
        Assert.Contains("CalsaRex.exe"" update", Query("schtasks.exe", "/Query /TN TELLEZAUpdate"))
        Assert.True(Register.IsInstalled())

        Register.UninstallService()
        ' After UninstallService the query fails, so Query gives Nothing.
        Assert.Null(Query("sc.exe", "query TELLEZAService"))
    End Sub

    <Fact>
    Public Sub DeleteLink_RemovesOnlyTheLinksToTheNamedProgram()
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        Dim folder = NewFolder()
        Register.CreatLink("Old", desktop, "", Path.Combine(folder, "ProfileLock.exe"), "", "")
        Register.CreatLink("Store", desktop, "", Path.Combine(folder, "TELLEZA Store.exe"), "", "")
        ' The lower-case name still matches ProfileLock.exe, so matching ignores case, and only
        ' the link to that program is removed.
        Register.DeleteLink("profilelock.exe")
        Assert.False(File.Exists(Path.Combine(desktop, "Old.lnk")))
        Assert.True(File.Exists(Path.Combine(desktop, "Store.lnk")))
    End Sub
End Class
