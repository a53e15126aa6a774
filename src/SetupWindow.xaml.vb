Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Pipes
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class SetupWindow
    Inherits Window
    Friend Const FixedReferrerID As String = ""
    ''' <summary>
    ''' States of the install flow. Assigning one to InstallStep applies that state's button text,
    ''' enablement and panel visibility; SetupButton_Click and SetupWindow_Closing also branch on
    ''' the current value.
    ''' </summary>
    Enum InstallStepEnum
        None
        NotReady
        Ready
        NeedCloseCAD
        Repair
        Installing
        Failed
        Done
        Update
        Updating
    End Enum
    ''' <summary>
    ''' Starts at None, which no code assigns, so the first assignment of any other state always
    ''' passes the setter's equality check and updates the UI.
    ''' </summary>
    Dim InstallStep_Private As InstallStepEnum = InstallStepEnum.None
    ''' <summary>
    ''' Set to True in MainWindow_Loaded when Register.IsInstalled reports no existing install.
    ''' </summary>
    Dim OpenStore As Boolean = False
    ''' <summary>
    ''' Tri-state flag filled by StartServer. It stays Nothing until a pipe message arrives, becomes
    ''' True when the message text is exactly "1", and becomes False for anything else.
    ''' ValidExtraInfo polls it.
    ''' </summary>
    Dim workshopInstallState As Boolean? = Nothing
    ''' <summary>
    ''' Headline, company and referrer data shown in the window and passed to Install.InstallApps.
    ''' ValidExtraInfo fills it, with a default when nothing was read, and InstallC resets it to
    ''' Nothing.
    ''' </summary>
    Dim Einfo As ExtraInfo = Nothing
    ''' <summary>
    ''' FileIndex and FileCount are written by InstallThread before each download.
    ''' DownloadFileHelper_ReportPosition reads them to place the bar inside that file's share of
    ''' the progress range.
    ''' </summary>
    Dim FileIndex As Integer = 0
    Dim FileCount As Integer = 0

    ''' <summary>
    ''' DragMove needs the left button held down, which this event guarantees, so the window can be
    ''' dragged by its body.
    ''' </summary>
    Private Sub setup_window_MouseLeftButtonDown_1(sender As Object, e As Input.MouseButtonEventArgs)
        Me.DragMove()
    End Sub

    ''' <summary>
    ''' The setter touches WPF controls, so it must run on the UI thread; InstallThread therefore
    ''' assigns it through Dispatcher.Invoke. Reading it from the worker thread, as InstallThread
    ''' does, only returns the backing field.
    ''' </summary>
    Public Property InstallStep As InstallStepEnum
        Get
            Return InstallStep_Private
        End Get
        Set(ByVal value As InstallStepEnum)
            ' Assigning the current value returns at once. For example, MainWindow_Loaded sets
            ' Ready twice on a fresh install, and the second assignment changes nothing and does
            ' not replay the Done animation.
            If InstallStep_Private <> value Then InstallStep_Private = value Else Exit Property
            ' The None state has no case, so it would leave the controls as they are.
            Select Case value
                Case InstallStepEnum.NotReady
                    BackChoose.Visibility = Visibility.Hidden
                    StartBorder.Visibility = Visibility.Hidden
                    RefferBorder.Visibility = Visibility.Hidden

                    ' With the start, referrer and back panels hidden, only the button remains,
                    ' and it shows the required host versions in red.
                    SetupButton.Foreground = Media.Brushes.Red
                    SetupButton.Content = "需要AutoCAD 2010+、浩辰2024+、中望2023+"
                Case InstallStepEnum.Ready
                    StartBorder.Visibility = Visibility.Visible
                    SetupButton.Content = "立即安装"
                    SetupButton.IsEnabled = True
                Case InstallStepEnum.NeedCloseCAD
                    SetupButton.Content = "请关闭所有CAD程序后再运行"
                    SetupButton.IsEnabled = False
                Case InstallStepEnum.Repair
                    SetupButton.Content = "安装"
                    SetupButton.IsEnabled = True
                Case InstallStepEnum.Update
                    SetupButton.Content = "升级"
                    SetupButton.IsEnabled = True
                Case InstallStepEnum.Updating
                    CloseButton.Visibility = Visibility.Hidden
                    SetupButton.Content = "正在升级"
                    SetupButton.IsEnabled = False
                Case InstallStepEnum.Installing
                    CloseButton.Visibility = Visibility.Hidden
                    SetupButton.Content = "正在安装"
                    SetupButton.IsEnabled = False
                Case InstallStepEnum.Failed
                    ' The close button returns so the user can leave after a failure, and the bar
                    ' turns red to mark the failed run.
                    CloseButton.Visibility = Visibility.Visible
                    ProccessBar.Foreground = New SolidColorBrush(Media.Colors.Red)
                    SetupButton.Content = "安装失败"
                    SetupButton.IsEnabled = False
                Case InstallStepEnum.Done
                    ' The button stays enabled so that a second click reaches the Done branch of
                    ' SetupButton_Click, which plays the CloseWindow storyboard.
                    CloseButton.Visibility = Visibility.Hidden
                    SetupButton.Content = "安装完成"
                    SetupButton.IsEnabled = True
                    ProccessBar.Value = 100
                    ProccessText.Text = "安装完成！"
                    ' The arguments choose between three endings: waitworkshop shows the end panel
                    ' at once, update only relabels the result as an upgrade, and any other run
                    ' grows the window to show the app chooser.
                    If Common.Args.Contains("waitworkshop", StringComparer.OrdinalIgnoreCase) Then
                        EndBorder.DataContext = New AppViewModel
                        EndBorder.Visibility = Visibility.Visible
                    ElseIf Common.Args.Contains("update", StringComparer.OrdinalIgnoreCase) Then
                        SetupButton.Content = "升级完成"
                        SetupButton.IsEnabled = True
                        ProccessBar.Value = 100
                        ProccessText.Text = "升级完成！"
                    Else
                        ' Both animations run for 200 ms. Height goes to 650 while Top moves up by
                        ' 75, so the taller window grows upward as well as downward.
                        Dim OpenChooseApps As New Animation.Storyboard
                        Dim sizeChangingAnimation As New Animation.DoubleAnimation With {
                        .To = 650,
                        .Duration = TimeSpan.FromMilliseconds(200)
                    }
                        Animation.Storyboard.SetTarget(sizeChangingAnimation, Me)
                        Animation.Storyboard.SetTargetProperty(sizeChangingAnimation, New PropertyPath("Height"))
                        Dim locationChangingAnimation As New Animation.DoubleAnimation With {
                            .To = Me.Top - 75,
                            .Duration = TimeSpan.FromMilliseconds(200)
                        }
                        Animation.Storyboard.SetTarget(locationChangingAnimation, Me)
                        Animation.Storyboard.SetTargetProperty(locationChangingAnimation, New PropertyPath("Top"))

                        OpenChooseApps.Children.Add(sizeChangingAnimation)
                        OpenChooseApps.Children.Add(locationChangingAnimation)

                        ' The panels appear only after the resize finishes. Both share one
                        ' AppViewModel instance, so the chooser and the end panel see the same
                        ' state.
                        AddHandler OpenChooseApps.Completed, Sub(s, e)
                                                                 Dim avm As New AppViewModel
                                                                 ChooseApps.DataContext = avm
                                                                 ChooseApps.Visibility = Visibility.Visible
                                                                 EndBorder.DataContext = avm
                                                                 EndBorder.Visibility = Visibility.Visible
                                                             End Sub
                        OpenChooseApps.Begin()
                    End If
            End Select
        End Set
    End Property
    Private Sub CloseWindow(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Matches on substrings of the lower-cased requested name, checked in order, so a name
    ''' containing both "store" and "json" loads the store executable. Any other name returns
    ''' Nothing, and normal resolution failure continues. The JSON library is loaded from embedded
    ''' resource bytes rather than from disk.
    ''' </summary>
    Private Function CurrentDomain_AssemblyResolve(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        Dim result As Reflection.Assembly = Nothing
        Dim argName As String = args.Name.ToLower
        If argName.Contains("dotnetzip") Then
            result = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(Common.InstallPath, "DotNetZip.dll"))
        ElseIf argName.Contains("store") Then
            result = System.Reflection.Assembly.LoadFrom(System.IO.Path.Combine(Common.InstallPath, "TELLEZA Store.exe"))
        ElseIf argName.Contains("json") Then
            result = System.Reflection.Assembly.Load(My.Resources.Newtonsoft_Json)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs once, at the end of MainWindow_Loaded, and does nothing unless SetupButton is visible.
    ''' With update it starts installing at once. With waitworkshop it auto-starts from Ready,
    ''' Repair or Update, and closes the window from any other state.
    ''' </summary>
    Private Sub ValidArgs()
        If SetupButton.IsVisible Then
            If Common.Args.Contains("update", StringComparer.OrdinalIgnoreCase) Then
                SetupButton_Click(Nothing, Nothing)
            ElseIf Common.Args.Contains("waitworkshop", StringComparer.OrdinalIgnoreCase) Then
                Select Case InstallStep
                    Case InstallStepEnum.Ready, InstallStepEnum.Repair, InstallStepEnum.Update
                        StartBorder.Visibility = Visibility.Hidden
                        SetupButton_Click(Nothing, Nothing)
                    Case Else
                        Me.Close()
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on the thread pool, awaited from MainWindow_Loaded, so the 500 ms sleeps do not freeze
    ''' the UI. In waitworkshop mode it waits here until StartServer has received its message. This
    ''' Contains call uses the default case-sensitive comparison, while ValidArgs ignores case.
    ''' </summary>
    Private Sub ValidExtraInfo()
        If Common.Args.Contains("waitworkshop") Then
            While 1
                Threading.Thread.Sleep(500)
                ' While the flag is Nothing, both comparisons give Nothing, which If treats as
                ' False, so the loop keeps sleeping. True reads ExtraInfo; False ends the process
                ' with exit code 400.
                If workshopInstallState = True Then
                    Einfo = ExtraInfo.ReadInfo()
                    Exit While
                ElseIf workshopInstallState = False Then
                    Environment.Exit(400)
                End If
            End While
        End If
        ' Fallback used when nothing was read, or when not in waitworkshop mode, so later code can
        ' read Einfo's fields.
        If Einfo Is Nothing Then Einfo = New ExtraInfo With {.Headline = "赫思CAD", .Company = "", .ReferrerUID = ""}
    End Sub

    ''' <summary>
    ''' Drops any loaded extra info and shows the setup button.
    ''' </summary>
    Private Sub InstallC(sender As Object, e As RoutedEventArgs)
        Einfo = Nothing
        SetupButton.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Ignores its arguments, which is why ValidArgs, MainWindow_Loaded and RefferContinue_Click
    ''' call it with Nothing. Only Ready, Repair, Update and Done do anything; in other states a
    ''' click is ignored.
    ''' </summary>
    Private Sub SetupButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Select Case InstallStep
                Case InstallStepEnum.Ready, InstallStepEnum.Repair, InstallStepEnum.Update
                    ' The info grid fades to 0 while the progress grid fades to 1, both over 100
                    ' ms. The info grid is hidden only when its fade completes.
                    Dim hiddenInfo As New DoubleAnimation With {
                            .To = 0,
                            .Duration = TimeSpan.FromMilliseconds(100)
                        }
                    AddHandler hiddenInfo.Completed, AddressOf InstallInfoGridHidden
                    InstallInfoGrid.BeginAnimation(Grid.OpacityProperty, hiddenInfo)
                    Dim showProcess As New DoubleAnimation With {
                            .To = 1,
                            .Duration = TimeSpan.FromMilliseconds(100)
                        }
                    ProccessingGrid.BeginAnimation(Grid.OpacityProperty, showProcess)
                    ' The state has to change before the thread starts. InstallThread reads
                    ' Updating to skip fresh-install steps, and SetupWindow_Closing cancels
                    ' closing while the state is Installing or Updating.
                    If InstallStep = InstallStepEnum.Update Then
                        InstallStep = InstallStepEnum.Updating
                    Else
                        InstallStep = InstallStepEnum.Installing
                    End If
                    Dim setupThread As New Threading.Thread(AddressOf InstallThread)
                    ' As a background thread it does not keep the process alive once the window
                    ' has closed.
                    setupThread.IsBackground = True
                    setupThread.Start()
                Case InstallStepEnum.Done
                    ' CloseWindow is a storyboard resource looked up by key; FindResource throws
                    ' if the key is missing, and that exception lands in the Catch below.
                    CType(FindResource("CloseWindow"), Storyboard).Begin()
            End Select
        Catch ex As Exception
            ' Any failure while starting is shown as a message box with the stack trace.
            MessageBox.Show(ex.Message & vbLf & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Completion handler for the fade-out, so the invisible grid stops taking space and input once
    ''' its opacity reaches 0.
    ''' </summary>
    Private Sub InstallInfoGridHidden()
        InstallInfoGrid.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Opens the link's absolute URI with the browser path from GetDefaultWebBrowser; any failure
    ''' to start it is ignored.
    ''' </summary>
    Private Sub agreementLink_Click(sender As Object, e As RoutedEventArgs)
        Dim lin As Documents.Hyperlink = sender
        Try
            System.Diagnostics.Process.Start(GetDefaultWebBrowser.BrowserPath, lin.NavigateUri.AbsoluteUri)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Worker for a whole install or upgrade. The steps run in order: remove links, remove the
    ''' service, clear processes, create folders, fetch the resource list, download each file, then
    ''' register and post-install. The bar reaches 3, then 5, climbs to 85 during downloads, then
    ''' steps through 90–93 and 98. Any exception ends in Failed with its message.
    ''' </summary>
    Private Sub InstallThread()
        Dim CurrentPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' The same path with its extension changed: X.exe becomes X.old in the same folder.
        Dim CurrentOldPath As String = System.IO.Path.ChangeExtension(CurrentPath, ".old")
        Try
            ' The case-insensitive compare is True only when this installer is itself the
            ' installed CalsaRex.exe. It renames itself to CalsaRex.old so a downloaded file of
            ' the same name can take its place.
            If String.Compare(CurrentPath, System.IO.Path.Combine(CommonConstant.InstallPath, "CalsaRex.exe"), True) = 0 Then
                Try
                    ' RenameFile throws when the target name already exists, so any leftover .old
                    ' is deleted first. Failures in either step are ignored.
                    File.Delete(CurrentOldPath)
                    FileIO.FileSystem.RenameFile(CurrentPath, "CalsaRex.old")
                Catch ex As Exception

                End Try
            End If
            Threading.Thread.Sleep(1000)
            ' Invoke is synchronous, so the worker waits until each UI update has been applied.
            Me.Dispatcher.Invoke(Sub()
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            Register.DeleteLink("ProfileLock.exe")
            Register.DeleteLink("PboLauncher.exe")
            Threading.Thread.Sleep(200)
            Me.Dispatcher.Invoke(Sub()
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            Register.UninstallService()
            Threading.Thread.Sleep(200)
            Me.Dispatcher.Invoke(Sub()
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            Register.ClearProcess(False)
            Threading.Thread.Sleep(200)
            Me.Dispatcher.Invoke(Sub()
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            Directory.CreateDirectory(Common.InstallPath)
            ' This path is built by plain concatenation, so Common.InstallPath must already end
            ' with a directory separator.
            Directory.CreateDirectory(Common.InstallPath & "Updater")
            Threading.Thread.Sleep(200)
            Me.Dispatcher.Invoke(Sub()
                                     ProccessBar.Value = 3
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            ' Each entry is expected as "relativePath:fileTime". An empty list marks the run
            ' Failed and returns; the Finally block still runs.
            Dim rl As List(Of String) = HttpAPI.GetResourceList()
            If rl.Count = 0 Then
                Me.Dispatcher.Invoke(Sub()
                                         InstallStep = InstallStepEnum.Failed
                                         ProccessText.Text = "获取资源失败，请稍后再试！"
                                     End Sub)
                Exit Sub
            End If
            Me.Dispatcher.Invoke(Sub()
                                     ProccessBar.Value = 5
                                 End Sub)
            FileCount = rl.Count
            For i = 0 To rl.Count - 1
                FileIndex = i
                ' Split cuts at every colon. Element 0 is appended to the API base URL, and
                ' element 1 is read as a Windows FILETIME count of 100 ns ticks in UTC.
                Dim ent As String() = rl(i).Split(":")
                Dim fileUrl As String = Common.HttpAPIUrl & ent(0)
                Dim changeTimeUtc As DateTime = DateTime.FromFileTimeUtc(CLng(ent(1)))
                ' Up to five attempts, each with a fresh helper. Success stamps the file and
                ' leaves the loop. A failure waits 500 ms, and after the fifth (j = 4) it throws,
                ' which fails the whole install.
                For j = 0 To 4
                    Dim acDown As New DownloadFileHelper(System.IO.Path.GetFileName(fileUrl), fileUrl, Common.DownloadCacheDir, Common.InstallPath) With {.Delete = True, .ForceRedownload = True}
                    AddHandler acDown.ReportPosition, AddressOf DownloadFileHelper_ReportPosition
                    Me.Dispatcher.Invoke(Sub()
                                             ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                         End Sub)
                    acDown.Start(True)
                    ' The stage is checked as soon as Start returns, so a download counts as done
                    ' only when the helper reports Finish.
                    If acDown.CurrentStage = DownloadFileHelper.Stage.Finish Then
                        Dim DownFile As String = IO.Path.Combine(acDown.DesPath, acDown.FileName)
                        Dim acFileInfo As New FileInfo(DownFile)
                        ' The file's last-write time is set to the server's timestamp from the
                        ' list entry, not the download time.
                        acFileInfo.LastWriteTimeUtc = changeTimeUtc
                        Threading.Thread.Sleep(100)
                        Exit For
                    End If
                    Threading.Thread.Sleep(500)
                    If j = 4 Then Throw New Exception("下载资源失败，请稍后再试！")
                Next
            Next
            Me.Dispatcher.Invoke(Sub()
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 End Sub)
            ' If registration with the CAD hosts returns False, the Else branch throws, and the
            ' outer Catch shows that text as Failed.
            If Register.RegistToCAD Then
                Threading.Thread.Sleep(200)
                Me.Dispatcher.Invoke(Sub()
                                         ProccessBar.Value = 90
                                         ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                     End Sub)
                Register.RegistToWindows()
                Threading.Thread.Sleep(200)
                Me.Dispatcher.Invoke(Sub()
                                         ProccessBar.Value = 91
                                         ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                     End Sub)
                Register.WriteToStartMenu()
                ' InstallStep is Updating only on the upgrade path, so upgrades skip the desktop
                ' shortcut. A failure to create the shortcut does not stop the install.
                If Not InstallStep = InstallStepEnum.Updating Then
                    Threading.Thread.Sleep(200)
                    Me.Dispatcher.Invoke(Sub()
                                             ProccessBar.Value = 92
                                             ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                         End Sub)
                    Try
                        Register.CreatLink("赫思CAD工具商店", Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "管理赫思CAD工具的功能", Common.InstallPath & "TELLEZA Store.exe", "", "")
                    Catch ex As Exception

                    End Try
                End If
                Threading.Thread.Sleep(200)
                Me.Dispatcher.Invoke(Sub()
                                         ProccessBar.Value = 93
                                         ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                     End Sub)
                Register.InstallService()
                Threading.Thread.Sleep(200)
                Me.Dispatcher.Invoke(Sub()
                                         ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                     End Sub)
                Register.InstallSchedulerLast()
                ' Upgrades keep the existing company data and referrer file. Other runs clear
                ' both, then rewrite Refer.rer only when a referrer UID was entered.
                If Not InstallStep = InstallStepEnum.Updating Then
                    Threading.Thread.Sleep(500)
                    Register.ClearCompanyData()
                    Try
                        File.Delete(IO.Path.Combine(Common.InstallPath, "Refer.rer"))
                    Catch ex As Exception

                    End Try
                    If Einfo IsNot Nothing AndAlso Einfo.ReferrerUID <> "" Then
                        ' The upper-cased hash of the app GUID gets the referrer UID inserted at
                        ' index 13, left-padded with "0" to 12 characters. For example, "123"
                        ' becomes "000000000123". PadLeft never shortens, so a longer UID is
                        ' inserted whole.
                        Dim s = MD5.CalStrMD5(CommonConstant.AppGUID.ToString).ToUpper
                        s = s.Insert(13, Einfo.ReferrerUID.PadLeft(12, "0"))
                        Func.WriteStringToPboFile(IO.Path.Combine(Common.InstallPath, "Refer.rer"), s)
                    End If
                End If
                Threading.Thread.Sleep(500)
                ' Receives the status TextBlock along with the extra info; Einfo can be Nothing
                ' here after InstallC.
                Install.InstallApps(Einfo, ProccessText)
                Threading.Thread.Sleep(500)
                Me.Dispatcher.Invoke(Sub()
                                         ProccessBar.Value = 98
                                         ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                     End Sub)
                Threading.Thread.Sleep(500)
                Me.Dispatcher.Invoke(Sub()
                                         ' Assigned on the UI thread, so the Done branch of the
                                         ' setter runs its panel and animation logic there.
                                         InstallStep = InstallStepEnum.Done
                                     End Sub)
            Else
                Throw New Exception("无法向AutoCAD注册程序，请检查你的AutoCAD是否正确安装！")
            End If
        Catch ex As Exception
            ' Any exception, including the download and registration failures thrown above, ends
            ' here and shows its message as the status text.
            Me.Dispatcher.Invoke(Sub()
                                     InstallStep = InstallStepEnum.Failed
                                     ProccessText.Text = ex.Message
                                 End Sub)
        Finally
            ' Also runs after the early return. If the running file's path is empty because it was
            ' renamed and no new CalsaRex.exe was downloaded, the .old copy is renamed back. If a
            ' new file arrived, the .old copy stays.
            If File.Exists(CurrentPath) = False Then
                Try
                    FileIO.FileSystem.RenameFile(CurrentOldPath, "CalsaRex.exe")
                Catch ex As Exception

                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Raised by each download helper. The bar is 5 + FileIndex·(80/FileCount) +
    ''' pos/ContentLength·(80/FileCount). With 4 files, file index 1 at half done gives 5 + 20 + 10
    ''' = 35, so downloads span 5 to 85.
    ''' </summary>
    Private Sub DownloadFileHelper_ReportPosition(sender As Object, pos As Long)
        Dim helper As DownloadFileHelper = sender
        Me.Dispatcher.Invoke(Sub()
                                 Try
                                     ' "/" in VB is floating-point division, so 80/FileCount does
                                     ' not truncate. Any exception from computing or assigning the
                                     ' value is swallowed, so one bad report does not stop the
                                     ' download.
                                     ProccessBar.Value = 5 + (FileIndex * (80 / FileCount)) + pos / helper.ContentLength * (80 / FileCount)
                                     ProccessText.Text = "正在安装 " & CInt(ProccessBar.Value) & " %"
                                 Catch ex As Exception

                                 End Try
                             End Sub)
    End Sub

    Private Sub SetupWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Blocks every close while a worker is running, whether it comes from the close button,
        ' the CloseWindow storyboard or the window frame.
        If InstallStep = InstallStepEnum.Installing OrElse InstallStep = InstallStepEnum.Updating Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Moves from the start panel to the referrer panel and puts keyboard focus in the referrer
    ''' box.
    ''' </summary>
    Private Sub SetupStore_Click(sender As Object, e As RoutedEventArgs)
        StartBorder.Visibility = Visibility.Hidden
        RefferBorder.Visibility = Visibility.Visible
        Input.Keyboard.Focus(RefferID)
    End Sub
    ''' <summary>
    ''' Reuses an installer already in the temp folder when it starts. If starting it throws, the
    ''' file is made writable and deleted so a fresh copy can be downloaded; errors during that
    ''' cleanup are ignored.
    ''' </summary>
    Private Sub SetupWorkshop_Click(sender As Object, e As RoutedEventArgs)
        Dim url = "https://setup.example/TELLEZA/TELLEZAWorkshop/TELLEZAWorkshop.exe"
        Dim dfh As New DownloadFileHelper("", url, IO.Path.GetTempPath(), "") With {.Delete = False, .ForceRedownload = True}
        Dim Tempfilepath = IO.Path.Combine(IO.Path.GetTempPath(), "TELLEZAWorkshop.exe")
        If IO.File.Exists(Tempfilepath) Then
            Try
                System.Diagnostics.Process.Start(Tempfilepath)
                Me.Close()
                Exit Sub
            Catch ex As Exception
                Try
                    ' Setting IsReadOnly on a FileInfo changes the file's attributes on disk, so
                    ' the delete below is not refused because of the read-only flag.
                    Dim fi = New IO.FileInfo(Tempfilepath) With {.IsReadOnly = False}
                    IO.File.Delete(Tempfilepath)
                Catch ex2 As Exception

                End Try
            End Try
        End If
        WorkingGrid.Visibility = Visibility.Visible
        WorkingText.Text = "下载安装器"
        ' The download runs on the thread pool. On Finish the cached file is started and the
        ' window closes. In every case the working overlay is hidden afterwards through the
        ' dispatcher.
        Task.Run(Sub()
                     dfh.Start(True)
                     If dfh.CurrentStage = DownloadFileHelper.Stage.Finish Then
                         System.Diagnostics.Process.Start(dfh.CacheFilePath)
                         Dispatcher.Invoke(Sub()
                                               Me.Close()
                                           End Sub)
                     End If
                     Dispatcher.Invoke(Sub()
                                           WorkingGrid.Visibility = Visibility.Hidden
                                       End Sub)
                 End Sub)
    End Sub

    ''' <summary>
    ''' The entered text becomes the referrer UID, which InstallThread writes into Refer.rer, and
    ''' then installation starts.
    ''' </summary>
    Private Sub RefferContinue_Click(sender As Object, e As RoutedEventArgs)
        Einfo.ReferrerUID = RefferID.Text
        RefferBorder.Visibility = Visibility.Hidden
        SetupButton_Click(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Going back discards any referrer UID and shows the start panel again.
    ''' </summary>
    Private Sub BackStartBorder_Click(sender As Object, e As RoutedEventArgs)
        Einfo.ReferrerUID = ""
        StartBorder.Visibility = Visibility.Visible
        RefferBorder.Visibility = Visibility.Hidden
    End Sub

    Private Sub BackChoose_Click(sender As Object, e As RoutedEventArgs)
        RefferBorder.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Started only in waitworkshop mode. It opens one named pipe instance that authenticated users
    ''' may read, write and create instances of, and waits for a single client. One read of up to
    ''' 256 bytes sets workshopInstallState, and then the pipe is disposed, so later messages are
    ''' never read.
    ''' </summary>
    Private Async Sub StartServer()
        Dim authenticatedUsers As New SecurityIdentifier(WellKnownSidType.AuthenticatedUserSid, Nothing)
        Dim pipeAccess As New PipeSecurity()
        pipeAccess.AddAccessRule(New PipeAccessRule(authenticatedUsers, PipeAccessRights.ReadWrite Or PipeAccessRights.CreateNewInstance, AccessControlType.Allow))
        Using server As New NamedPipeServerStream("CalsaRex", PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, 0, 0, pipeAccess)
            Await server.WaitForConnectionAsync()
            Dim buffer As Byte() = New Byte(255) {}
            Dim readCount As Integer = Await server.ReadAsync(buffer, 0, buffer.Length)
            ' The whole text of that single read must equal "1". An empty read, or a message split
            ' across reads, counts as False.
            If System.Text.Encoding.UTF8.GetString(buffer, 0, readCount) = "1" Then
                workshopInstallState = True
            Else
                workshopInstallState = False
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Hooks assembly resolution before any step that may load the zip, store or JSON assemblies.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        If Common.Args.Contains("waitworkshop") Then
            Me.DataContext = New UpdateModel(False)
            Task.Run(AddressOf StartServer)
            Me.ShowInTaskbar = False
            Me.Hide()
            ' Watchdog for the process whose id is Args(1). GetProcessById throws when no such
            ' process is running, and the Catch then exits this process with code 0, as it also
            ' does when Args(1) is not numeric.
            Task.Run(Sub()
                         While True
                             Threading.Thread.Sleep(500)
                             Try
                                 If System.Diagnostics.Process.GetProcessById(CInt(Common.Args(1))) Is Nothing Then
                                     Environment.Exit(0)
                                 End If
                             Catch ex As Exception
                                 Environment.Exit(0)
                             End Try
                         End While
                     End Sub)
        Else
            Me.DataContext = New UpdateModel(True)
        End If
        ' Ready is set first so the update path below starts from a defined state before it
        ' switches to Update.
        Func.ConfirmGuid()
        InstallPath.Text = Common.InstallPath
        Cid.Text = ""
        InstallStep = InstallStepEnum.Ready
        ' The upgrade path skips extra info and all host checks; it switches to Update and clicks
        ' the button itself.
        If Common.Args.Contains("update", StringComparer.OrdinalIgnoreCase) Then
            SetupButton.Visibility = Visibility.Visible
            InstallStep = InstallStepEnum.Update
            Headline.Text = "升级中…"
            ForCompany.Text = ""
            SetupButton_Click(SetupButton, Nothing)
            Exit Sub
        End If
        ' In waitworkshop mode this await lasts until the pipe message arrives; only then is the
        ' hidden window shown again.
        Await Task.Run(AddressOf ValidExtraInfo)
        Me.ShowInTaskbar = True
        Me.Show()
        Headline.Text = Einfo.Headline
        If Einfo.Company <> "" Then
            ForCompany.Text = Einfo.Company
        End If
        ' The state is chosen in order. No supported CAD host found gives NotReady. No existing
        ' install gives Ready. A silent installer on disk gives Repair, or NeedCloseCAD while any
        ' acad, cscad, ZWCAD or gcad process runs. Any other case gives Update.
        If AutoCADRegister.CADs.Count = 0 AndAlso ZWCADRegister.ZWCADs.Count = 0 AndAlso GStarCADRegister.GStarCADs.Count = 0 Then
            InstallStep = InstallStepEnum.NotReady
        ElseIf Not Register.IsInstalled() Then
            InstallStep = InstallStepEnum.Ready
            OpenStore = True
        ElseIf File.Exists(IO.Path.Combine(Common.InstallPath, "TELLEZASilenceInstall.exe")) Then
            Dim acadProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("acad")
            Dim cscadProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("cscad")
            Dim zwcadProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("ZWCAD")
            Dim gcadProcesses As System.Diagnostics.Process() = System.Diagnostics.Process.GetProcessesByName("gcad")
            If acadProcesses.Length = 0 AndAlso cscadProcesses.Length = 0 AndAlso zwcadProcesses.Length = 0 AndAlso gcadProcesses.Length = 0 Then
                InstallStep = InstallStepEnum.Repair
            Else
                InstallStep = InstallStepEnum.NeedCloseCAD
            End If
        Else
            InstallStep = InstallStepEnum.Update
        End If
        ' Runs after the state is chosen, because ValidArgs decides from InstallStep whether to
        ' auto-start or close.
        ValidArgs()
    End Sub
End Class
