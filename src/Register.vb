Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Registers the tools with the CADs found and with Windows: links, uninstall entry, service and
''' scheduled task; and takes the old ones away before an install.
''' </summary>
Public Class Register
    ' The choices that the member names leave, kept in one place: the links open the store; the
    ' service runs the silent installer that keeps the tools current; the task starts this wizard
    ' with "update" at each logon.
    Friend Const ProductName As String = "赫思CAD工具"
    Friend Const StoreProgram As String = "TELLEZA Store.exe"
    Friend Const StoreLinkName As String = "赫思CAD工具商店"
    Friend Const StoreLinkDescription As String = "管理赫思CAD工具的功能"
    Friend Const ServiceName As String = "TELLEZAService"
    Friend Const ServiceProgram As String = "TELLEZASilenceInstall.exe"
    Friend Const TaskName As String = "TELLEZAUpdate"
    Friend Const UninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\CalsaRex"
    Friend Const LoaderKey As String = "\Applications\TELLEZAMan"

    Friend Shared ReadOnly Property StartMenuFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs), "赫思CAD")
        End Get
    End Property

    ''' <summary>
    ''' Writes the tools' loader into every CAD found. True when at least one CAD now holds it.
    ''' </summary>
    Public Shared Function RegistToCAD() As Boolean
        Dim done As Boolean = False
        For Each cad In AutoCADRegister.CADs
            done = WriteLoader(AutoCADRegister.Root & cad.Ver, "TELLEZAMan_A.dll") Or done
        Next
        For Each cad In ZWCADRegister.ZWCADs
            done = WriteLoader(ZWCADRegister.Root & cad.Ver, "TELLEZAMan_Z.dll") Or done
        Next
        For Each cad In GStarCADRegister.GStarCADs
            done = WriteLoader("SOFTWARE\GstarSoft\" & cad.Typ.Item1.ToString & cad.Ver, "TELLEZAMan_G.dll") Or done
        Next
        For Each cad In CSCADRegister.CSCADs
            CSCADRegister.SetDll(cad.Ver, True)
            done = CSCADRegister.IsPluginInstalled(cad.Ver) Or done
        Next
        Return done
    End Function

    ''' <summary>
    ''' The entry that CSCADRegister.SetDll writes for CSCAD, under HKCU CADKey\Applications.
    ''' </summary>
    Private Shared Function WriteLoader(CADKey As String, LoaderFile As String) As Boolean
        Try
            Using key = My.Computer.Registry.CurrentUser.CreateSubKey(CADKey & LoaderKey)
                key.SetValue("DESCRIPTION", ProductName)
                key.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                key.SetValue("LOADER", CommonConstant.InstallPath & LoaderFile, RegistryValueKind.String)
                key.SetValue("MANAGED", 1, RegistryValueKind.DWord)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the desktop and start-menu links whose target is the named program.
    ''' </summary>
    Public Shared Sub DeleteLink(program As String)
        For Each folder In {Environment.GetFolderPath(Environment.SpecialFolder.Desktop), StartMenuFolder}
            If Not Directory.Exists(folder) Then Continue For
            For Each link In Directory.GetFiles(folder, "*.lnk")
                If String.Compare(Path.GetFileName(CreateObject("WScript.Shell").CreateShortcut(link).TargetPath), program, True) = 0 Then File.Delete(link)
            Next
        Next
    End Sub

    Public Shared Sub CreatLink(name As String, folder As String, description As String, target As String, arguments As String, icon As String)
        Directory.CreateDirectory(folder)
        Dim link = CreateObject("WScript.Shell").CreateShortcut(Path.Combine(folder, name & ".lnk"))
        link.TargetPath = target
        link.Arguments = arguments
        link.Description = description
        link.WorkingDirectory = Path.GetDirectoryName(target)
        If icon <> "" Then link.IconLocation = icon
        link.Save()
    End Sub

    Public Shared Sub WriteToStartMenu()
        CreatLink(StoreLinkName, StartMenuFolder, StoreLinkDescription, CommonConstant.InstallPath & StoreProgram, "", "")
    End Sub

    ''' <summary>
    ''' The uninstall entry; its command opens this wizard from the install folder.
    ''' </summary>
    Public Shared Sub RegistToWindows()
        Using key = My.Computer.Registry.CurrentUser.CreateSubKey(UninstallKey)
            key.SetValue("DisplayName", ProductName)
            key.SetValue("DisplayIcon", CommonConstant.InstallPath & StoreProgram)
            key.SetValue("InstallLocation", CommonConstant.InstallPath)
            key.SetValue("UninstallString", """" & CommonConstant.InstallPath & "CalsaRex.exe""")
        End Using
    End Sub

    Public Shared Function IsInstalled() As Boolean
        Using key = My.Computer.Registry.CurrentUser.OpenSubKey(UninstallKey)
            Return key IsNot Nothing AndAlso File.Exists(CommonConstant.InstallPath & StoreProgram)
        End Using
    End Function

    Public Shared Sub InstallService()
        RunTool("sc.exe", String.Format("create {0} binPath= ""{1}"" start= auto", ServiceName, CommonConstant.InstallPath & ServiceProgram))
        RunTool("sc.exe", "start " & ServiceName)
    End Sub

    Public Shared Sub UninstallService()
        RunTool("sc.exe", "stop " & ServiceName)
        RunTool("sc.exe", "delete " & ServiceName)
    End Sub

    Public Shared Sub InstallSchedulerLast()
        RunTool("schtasks.exe", String.Format("/Create /F /TN {0} /SC ONLOGON /TR ""\""{1}\"" update""", TaskName, CommonConstant.InstallPath & "CalsaRex.exe"))
    End Sub

    Private Shared Sub RunTool(program As String, arguments As String)
        Using p = Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .CreateNoWindow = True})
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Ends the running programs of the install folder, this one aside, so that their files can be
    ''' replaced; with closeCAD, the CAD programs that hold the tools' DLLs too.
    ''' </summary>
    Public Shared Sub ClearProcess(closeCAD As Boolean)
        Dim current = Process.GetCurrentProcess.Id
        For Each p In Process.GetProcesses
            Try
                If p.Id <> current AndAlso (closeCAD AndAlso {"acad", "cscad", "ZWCAD", "gcad"}.Contains(p.ProcessName, StringComparer.OrdinalIgnoreCase) OrElse
                    p.MainModule.FileName.StartsWith(CommonConstant.InstallPath, StringComparison.OrdinalIgnoreCase)) Then
                    p.Kill()
                    p.WaitForExit(5000)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Company data is what the workshop left for its install (ExtraInfo): used once, it is removed.
    ''' </summary>
    Public Shared Sub ClearCompanyData()
        If File.Exists(ExtraInfo.FilePath) Then File.Delete(ExtraInfo.FilePath)
    End Sub
End Class
