''' <summary>
''' Lists the catalogue of its AppViewModel: checking an app installs it, its link opens its page.
''' </summary>
Public Class ChooseAppsControl
End Class
