' Finds installed CSCAD versions in the machine registry and, per version, manages this tool's
' plugin entry in the current user's registry and extra folders in each profile's search and plot
' style paths. GetInstalledCSCAD builds the CSCAD values, and CSCADRegister keeps them in the
' shared CSCADs field, filled once when the class is first used, beside the shared InstallPath.
' IsPluginInstalled reads back the four values SetDll writes, so the two must change together.
' Errors are swallowed throughout and show only as False, an empty list or an unchanged registry.
Imports Microsoft.Win32
Imports System.IO

Public Class CSCADRegister
    ''' <summary>
    ''' Joined by plain concatenation, not Path.Combine, in IsPluginInstalled and SetDll, so it has
    ''' to end with a directory separator for the loader path to come out right.
    ''' </summary>
    Public Shared InstallPath As String = CommonConstant.InstallPath
    Public Shared CSCADs As List(Of GetInstalledCSCAD.CSCAD) = GetInstalledCSCAD.GetCSCADs
    ''' <summary>
    ''' True only when the TELLEZAMan entry for that version exists with LOADCTRLS 2, MANAGED 1 and
    ''' a LOADER equal, ignoring case, to the DLL under InstallPath; a missing key, any other value
    ''' or any exception gives False.
    ''' </summary>
    Public Shared Function IsPluginInstalled(ByVal CADVersion As String) As Boolean
        Try
            Using tmp = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\CSCAD\CSCAD" & CADVersion & "\Applications\TELLEZAMan")
                If tmp IsNot Nothing Then
                    If CInt(tmp.GetValue("LOADCTRLS", 0)) = 2 AndAlso CInt(tmp.GetValue("MANAGED", 0)) = 1 Then
                        Dim loader As String = tmp.GetValue("LOADER", "")
                        Dim Partloader As String = InstallPath & "TELLEZAMan_C.dll"
                        If loader.ToLower = Partloader.ToLower Then Return True
                    End If
                End If
            End Using
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' With Load set, writes the TELLEZAMan entry and copies the cui into the config folder.
    ''' Without it, removes both. Errors are swallowed, so the caller cannot tell whether it worked.
    ''' </summary>
    Friend Shared Sub SetDll(CADVersion As String, Load As Boolean)
        Try
            'SOFTWARE\CSCAD\CSCAD22x64\Applications
            Dim TellezaCui = Path.Combine(CommonConstant.InstallPath, "telleza.cui")
            Dim CSCADPath = Path.Combine(CommonConstant.ConfigDir, "CSCAD")
            Directory.CreateDirectory(CSCADPath)
            Dim TellezaCuiCopy = Path.Combine(CSCADPath, "telleza.cui")
            Using Key = My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\CSCAD\CSCAD" & CADVersion & "\Applications")
                If Load Then
                    Dim Loader = InstallPath & "TELLEZAMan_C.dll"
                    ' The entry is written before the cui is copied, so a failed copy leaves the
                    ' entry in place, and the outer catch hides the failure.
                    Using TELLEZAMan = Key.CreateSubKey("TELLEZAMan")
                        TELLEZAMan.SetValue("DESCRIPTION", "赫思CAD工具")
                        TELLEZAMan.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
                        TELLEZAMan.SetValue("LOADER", Loader, RegistryValueKind.String)
                        TELLEZAMan.SetValue("MANAGED", 1, RegistryValueKind.DWord)
                    End Using

                    ' An earlier copy is replaced, so a repair brings the current cui.
                    IO.File.Copy(TellezaCui, TellezaCuiCopy, True)
                Else
                    ' Passing False makes a missing entry a no-op instead of an exception, so the
                    ' cui delete below still runs.
                    Key.DeleteSubKeyTree("TELLEZAMan", False)
                    Try
                        IO.File.Delete(TellezaCuiCopy)
                    Catch ex As Exception

                    End Try
                End If
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends SS to SRCHPATH, PlotStylePath or both in the Config key of each name in
    ''' CAD.Profiles, unless that list already holds SS, compared ignoring case. Each setting has
    ''' its own Try, so a missing Config key, where OpenSubKey returns Nothing and the read throws,
    ''' skips only that setting for that profile.
    ''' </summary>
    Friend Shared Sub AddCSCADSupportPath(SS As String, AddSupport As Boolean, AddPlotSheet As Boolean, CAD As GetInstalledCSCAD.CSCAD)
        Try
            For Each Profile In CAD.Profiles
                'SOFTWARE\CSCAD\CSCAD22x64\Profiles\Default\Config
                'WorkDir
                If AddSupport Then
                    Try
                        Dim key1 = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\CSCAD\CSCAD" & CAD.Ver & "\Profiles\" & Profile & "\Config", True)
                        ' ToLower runs before the split, and RemoveEmptyEntries drops blanks, so a
                        ' rewrite stores the old entries in lower case: "P:\A;;Q:\B" plus SS
                        ' "R:\X" becomes "p:\a;q:\b;R:\X", while an empty value gives ";R:\X".
                        Dim alreadypaths = key1.GetValue("SRCHPATH", "").ToString.ToLower.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                        If Not alreadypaths.Contains(SS.ToLower) Then
                            key1.SetValue("SRCHPATH", String.Join(";", alreadypaths) & ";" & SS)
                        End If
                        key1.Close()
                    Catch ex As Exception
                    End Try
                End If
                'PlotStylePath
                If AddPlotSheet Then
                    Try
                        Dim key2 = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\CSCAD\CSCAD" & CAD.Ver & "\Profiles\" & Profile & "\Config", True)
                        Dim alreadypaths = key2.GetValue("PlotStylePath", "").ToString.ToLower.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                        ' Matching is by whole entry, so SS must be written exactly as stored,
                        ' trailing separator included, or it is appended a second time.
                        If Not alreadypaths.Contains(SS.ToLower) Then
                            key2.SetValue("PlotStylePath", String.Join(";", alreadypaths) & ";" & SS)
                        End If
                        key2.Close()
                    Catch ex As Exception
                    End Try
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class

Public Class GetInstalledCSCAD
    ''' <summary>
    ''' One install found in the registry; the constructor sets every field except Profiles, and Ver
    ''' holds the key path below the root, such as "\V23x64\" followed by the subkey name.
    ''' </summary>
    Public Structure CSCAD
        Public Innerver As Single
        Public Name As String
        Public Ver As String
        Public AcadLocation As String
        Public Profiles As String()

        Public Sub New(Name As String, Ver As String, Innerver As Single, AcadLocation As String)
            Me.Name = Name
            Me.Ver = Ver
            Me.Innerver = Innerver
            Me.AcadLocation = AcadLocation
        End Sub

    End Structure

    Public Shared Function GetCSCADs(Optional ByVal Down As Single = 22, Optional ByVal Up As Single = 9999) As List(Of CSCAD)
        Return GetCADs("SOFTWARE\CSCAD\CSCAD", "(?<=^V)\d{2}(?=x64$)", "InstallDir", "CSCAD V{0}", Down, Up)
    End Function

    ''' <summary>
    ''' The CADs under HKLM Root\&lt;version key&gt;\&lt;product key&gt; whose LocationValue is set,
    ''' the version being the part of the version key that VersionPattern matches; Ver is relative
    ''' to Root. AutoCAD and ZWCAD are found the same way as CSCAD.
    ''' </summary>
    Friend Shared Function GetCADs(Root As String, VersionPattern As String, LocationValue As String, NameFormat As String, Down As Single, Up As Single) As List(Of CSCAD)
        Dim found As New List(Of CSCAD)
        Try
            Dim RootPaths = {Root}
            For Each RootPath In RootPaths
                ' If the root key is absent, OpenSubKey returns Nothing and the next line throws
                ' into the outer catch, so the list comes back empty.
                Dim RootKey = My.Computer.Registry.LocalMachine.OpenSubKey(RootPath)
                For Each v In RootKey.GetSubKeyNames
                    Try
                        ' For CSCAD only names like "V23x64" match, in any case as the registry's names,
                        ' leaving "23". Any other name gives "", CSng throws, and the catch skips that
                        ' subkey. Down and Up are inclusive.
                        Dim innerv = System.Text.RegularExpressions.Regex.Match(v, VersionPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Value
                        Dim innervsing As Single = CSng(innerv)
                        If innervsing > Up OrElse innervsing < Down Then Continue For
                        Dim Key = RootKey.OpenSubKey(v)
                        'SOFTWARE\CSCAD\CSCAD22\Profiles\Default\Config
                        For Each Profile In Key.GetSubKeyNames
                            Dim Key2 = Key.OpenSubKey(Profile)
                            Dim InstallDir = Key2.GetValue(LocationValue, "")
                            If InstallDir = "" Then
                                Key2.Close()
                                Continue For
                            End If
                            ' With NameFormat "CSCAD V{0}" and key V23x64 holding subkey P, this
                            ' gives Name "CSCAD V23", Ver "\V23x64\P", Innerver 23 and the install
                            ' folder as AcadLocation.
                            Dim aCompatible As New CSCAD(String.Format(NameFormat, innerv), "\" & v & "\" & Profile, innervsing, InstallDir)
                            found.Add(aCompatible)
                            Key2.Close()
                        Next
                        Key.Close()
                    Catch ex As Exception

                    End Try
                Next
                RootKey.Close()
            Next
        Catch ex As Exception
        End Try
        Return found
    End Function

End Class
