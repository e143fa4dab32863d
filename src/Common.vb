Namespace Passwordstate
    ''' <summary>
    ''' Shared helpers of the pages: the session check and the error console.
    ''' </summary>
    Public Class Common

        ''' <summary>
        ''' Refuses a request whose session has timed out: the browser sends a session cookie, yet
        ''' the session is new. Any other request passes.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(ByVal PagePath As String)
            Dim Context As HttpContext = HttpContext.Current
            Dim CookieName As String = CType(WebConfigurationManager.GetSection("system.web/sessionState"), SessionStateSection).CookieName
            If Context.Session.IsNewSession AndAlso Context.Request.Cookies(CookieName) IsNot Nothing Then
                Throw New HttpException("Your session has expired. Please log in again to view the page " & PagePath & ".")
            End If
        End Sub

        ''' <summary>
        ''' Records one entry for the error console and returns to the page: a line of the time
        ''' (ISO 8601), the title, the type and the message, tab-separated, appended to
        ''' ~/App_Data/ErrorConsole.log.
        ''' </summary>
        Public Shared Sub AddDebugInfoDataNoRedirect(ByVal Title As String, ByVal Message As String, ByVal ErrorType As String)
            Dim LogFolder As String = HttpContext.Current.Server.MapPath("~/App_Data")
            Directory.CreateDirectory(LogFolder)
            File.AppendAllText(Path.Combine(LogFolder, "ErrorConsole.log"), DateTime.Now.ToString("o") & vbTab & Title & vbTab & ErrorType & vbTab & Message & vbCrLf)
        End Sub
    End Class
End Namespace
