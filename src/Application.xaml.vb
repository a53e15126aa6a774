''' <summary>
''' Keeps the process's command-line arguments in CommonConstant.Args at startup.
''' </summary>
Class Application
    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        CommonConstant.Args = e.Args
    End Sub
End Class
