' Stands in for the larger system's sign-in, which is not part of this module: every new session
' is signed in as the user whose values Web.config's appSettings hold (Default_*, Login_*).
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each strKey As String In System.Configuration.ConfigurationManager.AppSettings.AllKeys
            Session(strKey) = System.Configuration.ConfigurationManager.AppSettings(strKey)
        Next
    End Sub

End Class
