Namespace ASP
    ''' <summary>
    ''' The compiled form of the site's Global.asax, the application class. The host creates it
    ''' through bin/App_global.asax.compiled.
    ''' </summary>
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class global_asax
        Inherits Global.System.Web.HttpApplication

        ''' <summary>
        ''' Gives each new session the values that the pages read, from the appSettings of the
        ''' same names in web.config.
        ''' </summary>
        Protected Sub Session_Start(ByVal sender As Object, ByVal e As System.EventArgs)
            For Each Name As String In New String() {"GatewayURL", "RecordingFolder", "KeyFileName"}
                Session(Name) = ConfigurationManager.AppSettings(Name)
            Next
        End Sub
    End Class
End Namespace
