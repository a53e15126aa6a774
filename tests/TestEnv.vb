Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports AlviRa.Stubs
Imports Xunit

' The tests share the program's static settings, the registry and the install folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestEnv
    Function NewFolder() As String
        Dim dir = Path.Combine(Path.GetTempPath, "AlviRaTests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Sub WriteFile(file As String, content As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, content)
    End Sub

    ''' <summary>
    ''' Starts the stand-in server on a free port of this machine, serving folder, and points the
    ''' API at its "telleza/" path.
    ''' </summary>
    Function StartServer(folder As String) As StandInServer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim server = StandInServer.Start(port, folder)
        CommonConstant.HttpAPIUrl = server.Prefix & "telleza/"
        Return server
    End Function

    ''' <summary>
    ''' Makes the HKLM key with the value, as a CAD's installer leaves it.
    ''' </summary>
    Sub MakeCADKey(key As String, valueName As String, value As String)
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
            k.SetValue(valueName, value)
        End Using
    End Sub
End Module
