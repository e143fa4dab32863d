' Code for the gateway connection-issue page: the protected fields receive the controls built for
' the page, and Page_Load acts only on the first request, not on postbacks. It logs the error
' passed in the query string, points the SSL test link at the gateway host held in session, and
' deletes a session private key if one is set. It also copies ssltest.html into the recording
' folder when the file is missing.
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Passwordstate

Public Class hosts_gatewayerrors_connectionissue
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents TitleLabel As Global.System.Web.UI.WebControls.Label

    Protected WithEvents titleLine As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents SSLTestLink As Global.System.Web.UI.HtmlControls.HtmlAnchor

    Protected WithEvents outerPageContainer As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            ' The query string Error value is appended to the log message as it is; if the
            ' parameter is absent, the message ends after the equals sign.
            Dim ErrorMessage As String = "Remote Session Launcher Browser Based Gateway Error. Error = " & Request.QueryString("Error")
            Common.AddDebugInfoDataNoRedirect("General Error", ErrorMessage, "Error")

            ' The link points to ssltest.html at the root of the gateway host named by the
            ' GatewayURL session value.
            SSLTestLink.HRef = "https://" & Session("GatewayURL") & "/ssltest.html"

            Dim RootLocation As String
            Dim RecordingFolder As String = Session("RecordingFolder")

            RootLocation = Server.MapPath("~")

            ' For example, D:\Rec is kept as it is, while Recordings becomes the application root
            ' followed by hosts\gateway\Recordings.
            If RecordingFolder.Contains(":\") Then
                ' do nothing, this is a physical path
            Else
                ' append http root path to the custom one specified to ensure it's absolute, not relative
                RecordingFolder = RootLocation & "hosts\gateway\" & RecordingFolder
            End If

            ' A key file is deleted only when the session names one; an empty name skips the call.
            If Session("KeyFileName") <> "" Then
                RemoteSessionCredential.DeletePrivateKey(Session("KeyFileName"))
            End If

            ' if test html doesn't exist, copy one in - note, when we upgrade the product, we will lose the random ssltest.html file used.
            If Not File.Exists(RecordingFolder & "\ssltest.html") Then
                ' The template is copied only into a folder that already exists. The File.Exists
                ' check above keeps File.Copy, which does not overwrite, from hitting an existing
                ' file.
                If Directory.Exists(RecordingFolder) Then
                    Dim SourcePath As String = RootLocation & "hosts\gateway\html\ssltest.html"
                    Dim DestPath As String = RecordingFolder & "\ssltest.html"
                    File.Copy(SourcePath, DestPath)
                End If
            End If
        End If
    End Sub
End Class
