Imports Microsoft.Win32

Public Class GetDefaultWebBrowser
    ''' <summary>
    ''' Picks out the path to the default browser from the registry
    ''' </summary>
    ''' <returns>Path to the BrowserExe</returns>
    Friend Shared Function BrowserPath()
        Try
            Dim objRegKey As RegistryKey
            Dim objProgId As String
            objRegKey = My.Computer.Registry.CurrentUser.OpenSubKey(
              "SOFTWARE\Microsoft\Windows\shell\Associations\UrlAssociations\http\UserChoice", False)
            ' The per-user choice is read first; without it, the machine-wide IE.HTTP class
            ' supplies the command.
            If Not objRegKey Is Nothing Then
                objProgId = objRegKey.GetValue("ProgId")
                objRegKey.Close()
                'Sometimes it get's it's path direct from the UserChoice subkey
                objRegKey =
                   My.Computer.Registry.ClassesRoot.OpenSubKey(objProgId & "\shell\open\command", False)
                ' A command such as "C:\App\browser.exe" "%1" loses its outer quotes, then
                ' everything from the next quote on, leaving C:\App\browser.exe.
                Using objRegKey
                    Return CStr(objRegKey.GetValue("").Trim("""")).Split(""""c).First()
                End Using
            Else
                'And sometimes it stores it with the other IE settings
                objRegKey = My.Computer.Registry.LocalMachine.OpenSubKey(
                         "SOFTWARE\Classes\IE.HTTP\shell\open\command", False)
                Using objRegKey
                    Return CStr(objRegKey.GetValue("").Trim("""")).Split(""""c).First()
                End Using
            End If
        Catch
            ' A missing key also lands here, and the result is a bare file name rather than a full
            ' path.
            Return "iexplore.exe"
        End Try
    End Function
End Class
