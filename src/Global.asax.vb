''' <summary>
''' Copies every stored system setting into each new session as it starts.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Session_Start(sender As Object, e As EventArgs)
        Passwordstate.SystemSetting.QuerySystemSettings()
    End Sub

End Class
