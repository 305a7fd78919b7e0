' The add-on's own client for the tax service: the REST client, built with the application's name
' and version, the machine's name and the chosen environment.
Imports Avalara.AvaTax.RestClient

Friend Class LocalClient
    Inherits AvaTaxClient

    Friend Sub New(ByVal AppName As String, ByVal AppVersion As String, ByVal MachineName As String, ByVal Environment As AvaTaxEnvironment)
        MyBase.New(AppName, AppVersion, MachineName, Environment)
    End Sub

End Class
