Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' What the window's links and pictures rest on: the default browser and ImageConverter.
''' </summary>
Public Class DesktopTests
    <Fact>
    Public Sub BrowserPath_FromTheUsersChoice_ElseIExplore()
        Const choice = "SOFTWARE\Microsoft\Windows\shell\Associations\UrlAssociations\http\UserChoice"
        ' With both the user's choice and the IE.HTTP class gone, BrowserPath falls back to the
        ' bare executable name.
        Registry.CurrentUser.DeleteSubKeyTree(choice, False)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Classes\IE.HTTP", False)
        Assert.Equal("iexplore.exe", GetDefaultWebBrowser.BrowserPath)

        Using k = Registry.CurrentUser.CreateSubKey(choice)
            k.SetValue("ProgId", "TestBrowserURL")
        End Using
        ' The ProgId is resolved through its shell\open\command entry in HKCR.
        Using k = Registry.ClassesRoot.CreateSubKey("TestBrowserURL\shell\open\command")
            k.SetValue("", """C:\Browser\browser.exe"" --single-argument ""%1""")
        End Using
        ' Only the quoted executable is kept; the switch and %1 after it are dropped.
        Assert.Equal("C:\Browser\browser.exe", GetDefaultWebBrowser.BrowserPath)
        Registry.CurrentUser.DeleteSubKeyTree(choice)
    End Sub

    <Fact>
    Public Sub Base64ToBitmap_DecodesAPicture_NothingForNoneOrBadText()
        Dim png = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg=="
        Dim picture = ImageConverter.Base64ToBitmap(png)
        ' The decoded picture must be one pixel each way.
        Assert.Equal({1, 1}, {picture.Width, picture.Height})
        ' Empty text and text that isn't base64 both give Nothing rather than an exception.
        Assert.Null(ImageConverter.Base64ToBitmap(""))
        Assert.Null(ImageConverter.Base64ToBitmap("not base64!"))
    End Sub
End Class
