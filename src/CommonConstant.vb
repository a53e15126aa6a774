' Holds process-wide shared settings: server addresses, local data folders under
' LocalApplicationData, and start-up arguments. All fields are public, mutable Shared fields, so
' any code can read or reassign them at run time.
Imports System.IO

''' <summary>
''' 放置常量属性的类
''' </summary>
Public Class CommonConstant
    Public Shared AppGUID As Guid
    ''' <summary>
    ''' Has no trailing slash because AppInfo appends paths starting with "/TELLEZA/API/" to build
    ''' cover and video URLs.
    ''' </summary>
    Public Shared ServerSite As String = "https://cad.example"
    Public Shared official_website As String = "https://www.cad-tools.example"
    Public Shared official_help As String = "https://www.cad-tools.example/help/"
    Public Shared synchelpsite As String = "https://cad.example/TELLEZA/Cloud.html"
    Public Shared ContactUrl As String = "https://www.cad-tools.example/#contact-parallax"

    Public Shared RefererUID As String = ""
    ''' <summary>
    ''' Keeps "-1" until assigned elsewhere.
    ''' </summary>
    Public Shared LastShadowUID As String = "-1"
    Public Shared ApiSplit As String = "|tyT@hd|"
    ''' <summary>
    ''' Each folder path is computed once, when the class is first used, from the current user's
    ''' LocalApplicationData folder.
    ''' </summary>
    Public Shared TempPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\PboCAD\Temp")
    Public Shared InstallPath As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\DratenoCAD Tools\")

    Public Shared DownloadCacheDir As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\DratenoCAD Tools\Cache")
    Public Shared ConfigDir As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\DratenoCAD Tools\Config")
    Public Shared SettingsDir As String = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "DratenoSoft\DratenoCAD Tools\Settings")

    ''' <summary>
    ''' Shared initializers run in declaration order, so InstallPath must stay declared above these
    ''' fields. Otherwise it would still be Nothing here and Path.Combine would throw.
    ''' </summary>
    Public Shared AvatarFilePath As String = System.IO.Path.Combine(InstallPath, "avatar.png")
    Public Shared AvatarFilePath_Temp As String = System.IO.Path.Combine(InstallPath, "avatar.data")


    Public Shared HttpAPIUrl As String = "https://cad.example/telleza/"

    ''' <summary>
    ''' The command-line arguments, set by the application's start-up event.
    ''' </summary>
    Public Shared Args As String() = {}
End Class
