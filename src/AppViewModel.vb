''' <summary>
''' The app catalogue that the chooser lists. Installed apps start selected; selecting another
''' installs it, with IsBusy set while it runs.
''' </summary>
Public Class AppViewModel
    Public ReadOnly Property Apps As AppInfo()

    Public Sub New()
        Apps = If(AppInfo.Parse(HttpAPI.GetAppList()), New AppInfo() {})
        For Each app In Apps
            AddHandler app.PropertyChanged, AddressOf App_PropertyChanged
        Next
    End Sub

    Private Sub App_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        Dim app As AppInfo = sender
        If e.PropertyName <> "IsSelected" OrElse Not app.IsSelected OrElse app.Installed OrElse app.IsBusy Then Return
        app.IsBusy = True
        Task.Run(Sub()
                     If Not Install.InstallApp(app, "") Then app.IsSelected = False
                     app.IsBusy = False
                 End Sub)
    End Sub
End Class
