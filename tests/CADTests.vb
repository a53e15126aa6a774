Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' CAD look-ups and the registration with them, on keys that the test makes.
''' </summary>
Public Class CADTests
    Implements IDisposable
    ''' <summary>
    ''' The registry roots every test here writes under; Dispose removes each whole tree from both
    ''' HKLM and HKCU, so no key from one test reaches the next.
    ''' </summary>
    Private Shared ReadOnly Roots As String() = {"SOFTWARE\Autodesk", "SOFTWARE\ZWSOFT", "SOFTWARE\GstarSoft", "SOFTWARE\CSCAD"}

    Public Sub New()
        ' Clearing here as well as in Dispose also removes keys left by a run that stopped before
        ' its cleanup; xUnit makes a new instance for each test, so every test sits between the
        ' two.
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each root In Roots
            ' False for throwOnMissingSubKey turns a missing root into a no-op instead of an
            ' exception.
            Registry.LocalMachine.DeleteSubKeyTree(root, False)
            Registry.CurrentUser.DeleteSubKeyTree(root, False)
        Next
    End Sub

    ''' <summary>
    ''' One pair per CAD kind: the newer key of each pair should be found and the older one skipped,
    ''' and each kind reads its folder from its own value name.
    ''' </summary>
    Private Shared Sub MakeOneOfEachAndOneTooOld()
        MakeCADKey("SOFTWARE\Autodesk\AutoCAD\R18.0\ACAD-8001:804", "AcadLocation", "C:\AutoCAD 2010")
        MakeCADKey("SOFTWARE\Autodesk\AutoCAD\R17.2\ACAD-7001:804", "AcadLocation", "C:\AutoCAD 2009")
        MakeCADKey("SOFTWARE\ZWSOFT\ZWCAD\2024\zh-CN", "Location", "C:\ZWCAD 2024")
        MakeCADKey("SOFTWARE\ZWSOFT\ZWCAD\2022\zh-CN", "Location", "C:\ZWCAD 2022")
        MakeCADKey("SOFTWARE\GstarSoft\GstarCAD\G24\zh-CN", "LOCATION", "C:\GstarCAD 2024")
        MakeCADKey("SOFTWARE\GstarSoft\GstarCAD\G23\zh-CN", "LOCATION", "C:\GstarCAD 2023")
        MakeCADKey("SOFTWARE\CSCAD\CSCAD\V23x64\zh-CN", "InstallDir", "C:\CSCAD 23")
        MakeCADKey("SOFTWARE\CSCAD\CSCAD\V21x64\zh-CN", "InstallDir", "C:\CSCAD 21")
    End Sub

    <Fact>
    Public Sub EachKindFound_OutOfRangeVersionsSkipped()
        ' Single needs exactly one hit per kind, so the older key of every pair must be filtered
        ' out; Ver is the key path below the product key.
        MakeOneOfEachAndOneTooOld()
        ' Mono's registry gives the names in lower case, Windows' as they were written.
        Assert.Equal("\R18.0\ACAD-8001:804", AutoCADRegister.CADs.Single.Ver, ignoreCase:=True)
        Assert.Equal("\2024\zh-CN", ZWCADRegister.ZWCADs.Single.Ver, ignoreCase:=True)
        Dim gstar = GStarCADRegister.GStarCADs.Single
        Assert.Equal("\G24\zh-CN", gstar.Ver, ignoreCase:=True)
        Assert.Equal("C:\GstarCAD 2024", gstar.AcadLocation)
        Dim cscad = GetInstalledCSCAD.GetCSCADs().Single
        Assert.Equal("\V23x64\zh-CN", cscad.Ver, ignoreCase:=True)
        ' The Name keeps V23 from the key V23x64, and AcadLocation carries what was stored as
        ' InstallDir.
        Assert.Equal({"CSCAD V23", "C:\CSCAD 23"}, {cscad.Name, cscad.AcadLocation})
        ' With 24 passed in, V23 no longer qualifies and the list is empty.
        Assert.Empty(GetInstalledCSCAD.GetCSCADs(24))
    End Sub

    <Fact>
    Public Sub GStarCAD_UserTypesNeedTheirFolder()
        Dim folder = NewFolder()
        For Each v In {"G24", "G25"}
            ' This kind is read from HKCU; G24 points at a folder that exists and G25 at one that
            ' doesn't, so only G24 comes back.
            Using k = Registry.CurrentUser.CreateSubKey("SOFTWARE\GstarSoft\GstarArch\" & v & "\zh-CN")
                k.SetValue("LOCATION", If(v = "G24", folder, folder & "-gone"))
                k.SetValue("ProductName", "浩辰CAD 2024")
            End Using
        Next
        Dim arch = GetInstalledGStarCAD.GetGStarCADs().Single
        ' The expected Name is the stored ProductName with extra text inserted before the year.
        Assert.Equal("浩辰CAD建筑 2024", arch.Name)
        Assert.Equal("\G24\zh-CN", arch.Ver, ignoreCase:=True)
        Assert.Equal(GetInstalledGStarCAD.GStarType.GstarArch, arch.Typ.Item1)
    End Sub

    <Fact>
    Public Sub RegistToCAD_FalseWithNoCAD_WritesEveryLoaderWhenFound()
        ' The test refills CSCADRegister.CSCADs before each RegistToCAD call; with no CAD keys at
        ' all the call returns False.
        CSCADRegister.CSCADs = GetInstalledCSCAD.GetCSCADs()
        Assert.False(Register.RegistToCAD())

        MakeOneOfEachAndOneTooOld()
        CSCADRegister.CSCADs = GetInstalledCSCAD.GetCSCADs()
        Assert.True(Register.RegistToCAD())
        ' Key names match without regard to case, so GStarCAD here finds the GstarCAD key made
        ' above.
        For Each key In {"SOFTWARE\Autodesk\AutoCAD\R18.0\ACAD-8001:804", "SOFTWARE\ZWSOFT\ZWCAD\2024\zh-CN", "SOFTWARE\GstarSoft\GStarCAD\G24\zh-CN", "SOFTWARE\CSCAD\CSCAD\V23x64\zh-CN"}
            ' The loader entry lands in HKCU at the same path as the HKLM key that was found.
            Using k = Registry.CurrentUser.OpenSubKey(key & "\Applications\TELLEZAMan")
                Assert.Equal({2, 1}, {k.GetValue("LOADCTRLS"), k.GetValue("MANAGED")})
                Assert.StartsWith(CommonConstant.InstallPath & "TELLEZAMan_", k.GetValue("LOADER"))
            End Using
        Next
        ' The skipped old version gets no HKCU key at all.
        Assert.Null(Registry.CurrentUser.OpenSubKey("SOFTWARE\Autodesk\AutoCAD\R17.2"))
        Assert.True(CSCADRegister.IsPluginInstalled("\V23x64\zh-CN"))
        ' IsPluginInstalled answers per version path, so only the registered version reports True.
        Assert.False(CSCADRegister.IsPluginInstalled("\V21x64\zh-CN"))
    End Sub
End Class
