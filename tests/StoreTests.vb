Imports System.IO
Imports Xunit

''' <summary>
''' The files the jobs keep on disk: the machine id, pbo files, MD5, installed apps, ExtraInfo.
''' </summary>
Public Class StoreTests
    <Fact>
    Public Sub ConfirmGuid_MakesKeepsAndRewritesTheMachineId()
        Dim primary = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DratenoSoft\PboCAD\App\UUID"
        Dim fallback = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\DratenoSoft\PboCAD\DratenoDesignCenter\App\UUID"
        ' Both the shared and the per-user location are cleared, so ConfirmGuid starts with no
        ' machine id.
        For Each f In {primary, fallback}
            If File.Exists(f) Then File.Delete(f)
        Next
        ' A new id is made and saved with |0, and the call returns False.
        Assert.False(Func.ConfirmGuid())
        ' The id file may land in either location.
        Dim uuid = If(File.Exists(primary), primary, fallback)
        Dim first = CommonConstant.AppGUID
        Assert.Equal(first.ToString & "|0", PboFile.ReadPboFileToString(uuid))

        ' A second call keeps the saved id and still returns False while the flag is 0.
        Assert.False(Func.ConfirmGuid())
        Assert.Equal(first, CommonConstant.AppGUID)

        Func.WriteStringToPboFile(uuid, first.ToString & "|1")
        ' With the flag at 1 the call returns True and the id is kept.
        Assert.True(Func.ConfirmGuid())
        Assert.Equal(first, CommonConstant.AppGUID)

        File.WriteAllText(uuid, "not hex")
        ' Content that isn't hex is replaced by a new id with |0, and the call returns False.
        Assert.False(Func.ConfirmGuid())
        Assert.NotEqual(first, CommonConstant.AppGUID)
        Assert.Equal(CommonConstant.AppGUID.ToString & "|0", Func.ReadPboFileToString(uuid))
    End Sub

    <Fact>
    Public Sub PboFileAndFunc_ReadEachOthersFilesWithNonAsciiText()
        Dim file = Path.Combine(NewFolder(), "text.pbo")
        Func.WriteStringToPboFile(file, "赫思CAD é|0")
        ' The file holds the text's UTF-8 bytes as upper-case hex: these 18 digits are nine bytes,
        ' three for each of the two Chinese characters and one each for C, A and D.
        Assert.Equal("E8B5ABE6809D434144", IO.File.ReadAllText(file).Substring(0, 18))
        ' Func and PboFile write and read the same format, as this and the next pair show.
        Assert.Equal("赫思CAD é|0", PboFile.ReadPboFileToString(file))
        PboFile.WriteStringToPboFile(file, "推荐人 ñ")
        Assert.Equal("推荐人 ñ", Func.ReadPboFileToString(file))
    End Sub

    <Fact>
    Public Sub MD5_GivesLowercaseHexOfTextAndFile()
        ' The well-known MD5 digest of abc, in lower case.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", MD5.CalStrMD5("abc"))
        Dim file = Path.Combine(NewFolder(), "abc")
        ' WriteAllText writes UTF-8 without a byte-order mark, so the file's bytes are just abc
        ' and its digest matches the string's.
        IO.File.WriteAllText(file, "abc")
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", MD5.CalFileMD5(file))
    End Sub

    <Fact>
    Public Sub InstallInfo_UpdateThenLoad_AndGuidsOrderedByIndex()
        Dim guids = {Guid.NewGuid.ToString, Guid.NewGuid.ToString}
        For i = 0 To 1
            ' GetAllInstallGUID lists only GUIDs whose App folder exists, as the last assertion
            ' shows.
            Directory.CreateDirectory(CommonConstant.InstallPath & "App\" & guids(i))
            Directory.CreateDirectory(CommonConstant.InstallPath & "Reg")
            ' Index comes out 7 for the first GUID and 2 for the second, so ordering by index puts
            ' the second first.
            Dim info As New InstallInfo With {.GUID = guids(i), .Name = "App " & i, .Index = 7 - i * 5, .oldmd5 = "abc", .version = "2.1", .Path = "P" & i, .VIP = True}
            info.Update()
        Next
        ' A new InstallInfo given only the GUID comes back with the stored fields.
        Dim back As New InstallInfo With {.GUID = guids(0)}
        Assert.Equal({"App 0", "7", "abc", "2.1", "P0", "True"}, {back.Name, CStr(back.Index), back.oldmd5, back.version, back.Path, CStr(back.VIP)})
        ' Filtered to this test's GUIDs, since the install folder may hold others.
        Assert.Equal({guids(1), guids(0)}, InstallInfo.GetAllInstallGUID().Where(Function(g) guids.Contains(g)))
        Directory.Delete(CommonConstant.InstallPath & "App\" & guids(1))
        Assert.DoesNotContain(guids(1), InstallInfo.GetAllInstallGUID())
    End Sub

    <Fact>
    Public Sub ExtraInfo_ReadsWhatTheWorkshopLeft_NothingWhenMissingOrCorrupt()
        Directory.CreateDirectory(CommonConstant.TempPath)
        If File.Exists(ExtraInfo.FilePath) Then File.Delete(ExtraInfo.FilePath)
        ' With no file, ReadInfo gives Nothing.
        Assert.Null(ExtraInfo.ReadInfo())

        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<ExtraInfo><Headline>某公司CAD</Headline><Company>某公司</Company><ReferrerUID>42</ReferrerUID></ExtraInfo>")
        Assert.True(PboFile.WriteXmlDocToPboFile(ExtraInfo.FilePath, doc))
        Dim info = ExtraInfo.ReadInfo()
        Assert.Equal({"某公司CAD", "某公司", "42"}, {info.Headline, info.Company, info.ReferrerUID})

        ' Text that isn't a valid pbo file also gives Nothing.
        File.WriteAllText(ExtraInfo.FilePath, "ZZ")
        Assert.Null(ExtraInfo.ReadInfo())
        ' ClearCompanyData deletes the ExtraInfo file.
        Register.ClearCompanyData()
        Assert.False(File.Exists(ExtraInfo.FilePath))
    End Sub
End Class
