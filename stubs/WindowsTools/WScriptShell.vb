' Stand-in for Windows' WScript.Shell COM server, for shell links: CreateObject("WScript.Shell")
' finds this class by its ProgId once its assembly is loaded. A link file holds its target,
' arguments, description, working folder and icon, one a line.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function CreateShortcut(path As String) As Shortcut
        Return New Shortcut(path)
    End Function
End Class

Public Class Shortcut
    Public ReadOnly Property FullName As String
    Public Property TargetPath As String = ""
    Public Property Arguments As String = ""
    Public Property Description As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property IconLocation As String = ""

    ''' <summary>
    ''' An existing link file is read back.
    ''' </summary>
    Public Sub New(path As String)
        FullName = path
        If File.Exists(path) Then
            Dim lines = File.ReadAllLines(path)
            TargetPath = lines(0)
            Arguments = lines(1)
            Description = lines(2)
            WorkingDirectory = lines(3)
            IconLocation = lines(4)
        End If
    End Sub

    Public Sub Save()
        File.WriteAllLines(FullName, {TargetPath, Arguments, Description, WorkingDirectory, IconLocation})
    End Sub
End Class
