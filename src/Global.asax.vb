''' <summary>
''' The application: its start creates the system monitor that Request GET-SYSTEM-MONITORS reads.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("SystemMonitor") = New CylaTia.SystemMonitor
    End Sub
End Class
