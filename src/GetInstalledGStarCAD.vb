' Lists GStarCAD installs in two passes: first the base product under HKLM
' SOFTWARE\GstarSoft\GstarCAD, then each specialty edition under HKCU SOFTWARE\GstarSoft\<enum
' name>, in GStarTypes order. Version keys are a letter plus a number, so G24 gives 24, and the
' number must fall within Down..Up inclusive, 24 to 99.9 by default. Any subkey below a version
' key that has a LOCATION becomes one GStarCAD. An error skips only that key or edition, and both
' passes add to one list.
Imports System.IO
Imports Microsoft.Win32
Public Class GetInstalledGStarCAD
    ''' <summary>
    ''' Index 0 must stay the base product: the second pass starts at 1, and the first pass looks
    ''' that entry up by enum value. Each enum member's name is the HKCU key searched, and its
    ''' string is the label spliced into that edition's name.
    ''' </summary>
    Public Shared GStarTypes As New List(Of Tuple(Of GStarType, String)) From {
    New Tuple(Of GStarType, String)(GStarType.GStarCAD, ""),
        New Tuple(Of GStarType, String)(GStarType.GstarArch, "建筑"),
        New Tuple(Of GStarType, String)(GStarType.GSGP, "给排水"),
        New Tuple(Of GStarType, String)(GStarType.GSNT, "暖通"),
        New Tuple(Of GStarType, String)(GStarType.GSDQ, "电气"),
        New Tuple(Of GStarType, String)(GStarType.GSDL, "电力"),
        New Tuple(Of GStarType, String)(GStarType.GstarMechStd, "机械")}
    Public Structure GStarCAD
        Public Typ As Tuple(Of GStarType, String)
        Public Innerver As Single
        Public Name As String
        Public Ver As String
        Public AcadLocation As String
        Public Profiles As String()

        Public Sub New(Name As String, Ver As String, Innerver As Single, AcadLocation As String, typ As Tuple(Of GStarType, String))
            Me.Name = Name
            Me.Ver = Ver
            Me.Innerver = Innerver
            Me.AcadLocation = AcadLocation
            Me.Typ = typ
        End Sub

    End Structure

    Public Enum GStarType
        GStarCAD = 0
        GstarArch = 1
        GSGP = 2
        GSNT = 3
        GSDQ = 4
        GSDL = 5
        GstarMechStd = 6
    End Enum

    Public Shared Function GetGStarCADs(Optional ByVal Down As Single = 24, Optional ByVal Up As Single = 99.9) As List(Of GStarCAD)
        Dim found As New List(Of GStarCAD)
        Try
            Dim RootPaths = {"SOFTWARE\GstarSoft\GstarCAD"}
            For Each RootPath In RootPaths
                Dim RootKey = My.Computer.Registry.LocalMachine.OpenSubKey(RootPath)
                For Each v In RootKey.GetSubKeyNames
                    Try
                        ' Drops the first character, so "G24" becomes 24; a one-character or
                        ' non-numeric name makes the conversion throw, and the catch skips that
                        ' key.
                        Dim innerv = v.Substring(1, v.Length - 1)
                        Dim innervsing As Single = CSng(innerv)
                        If innervsing > Up OrElse innervsing < Down Then Continue For
                        Dim Key = RootKey.OpenSubKey(v)
                        'SOFTWARE\GstarSoft\GstarCAD\G24\XXX
                        For Each Profile In Key.GetSubKeyNames
                            Dim Key2 = Key.OpenSubKey(Profile)
                            Dim InstallDir = Key2.GetValue("LOCATION", "")
                            If InstallDir = "" Then
                                Key2.Close()
                                Continue For
                            End If
                            ' ProductName
                            Dim ProductName = Key2.GetValue("ProductName", "未知版本").ToString
                            Dim aCompatible As New GStarCAD(ProductName, "\" & v & "\" & Profile, innervsing, InstallDir, GStarTypes.FirstOrDefault(Function(a) a.Item1 = GStarType.GStarCAD))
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
        For ti = 1 To GStarTypes.Count - 1
            Dim cfg = GStarTypes(ti)

            Try
                Using Key = My.Computer.Registry.CurrentUser.OpenSubKey(String.Format("SOFTWARE\GstarSoft\{0}", cfg.Item1.ToString))
                    ' An edition that was never installed has no key, so the loop moves on to the
                    ' next type.
                    If Key Is Nothing Then Continue For
                    'SOFTWARE\GstarSoft\GstarCAD\G24\XXX
                    For Each v In Key.GetSubKeyNames
                        Try
                            Dim innerv = v.Substring(1, v.Length - 1)
                            Dim innervsing As Single = CSng(innerv)
                            If innervsing > Up OrElse innervsing < Down Then Continue For
                            Using Key1 = Key.OpenSubKey(v)
                                For Each Profile In Key1.GetSubKeyNames
                                    Using Key2 = Key1.OpenSubKey(Profile)
                                        Dim InstallDir = Key2.GetValue("LOCATION", "")
                                        ' Unlike the first pass, the folder must also exist on
                                        ' disk; Continue For here leaves Key2's Using block, so
                                        ' the key is still disposed.
                                        If InstallDir = "" OrElse Not Directory.Exists(InstallDir) Then Continue For
                                        ' ProductName
                                        Dim ProductName = Key2.GetValue("ProductName", "").ToString
                                        If ProductName <> "" Then
                                            ' The regex replaces whatever non-digit text sits
                                            ' between the leading product prefix and the trailing
                                            ' number with the label and a space, so prefix, space,
                                            ' 25 becomes prefix, label, space, 25; a name without
                                            ' that prefix or trailing digits is kept unchanged.
                                            Dim aCompatible As New GStarCAD(Text.RegularExpressions.Regex.Replace(ProductName, "(?<=^浩辰CAD)[^\d]*(?=\d+$)", cfg.Item2 & " "), "\" & v & "\" & Profile, innervsing, InstallDir, cfg)
                                            found.Add(aCompatible)
                                        End If
                                    End Using
                                Next
                            End Using
                        Catch ex As Exception
                        End Try
                    Next
                End Using
            Catch ex As Exception
            End Try
        Next
        Return found
    End Function
End Class
