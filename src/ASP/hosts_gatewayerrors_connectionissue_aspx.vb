' Builds the gateway connection-issue page's fixed control tree and hands it to the page base
' class. FrameworkInitialize calls BuildControlTree, which appends the opening markup, the head,
' the body start, the form and the closing markup to the page in document order. Each Build method
' creates one control, sets its ID and attributes, adds its children through
' IParserAccessor.AddParsedSubObject, and returns it to its caller. The methods that create
' TitleLabel, titleLine, SSLTestLink, outerPageContainer and form1 also store them in the
' inherited protected fields, which is how Page_Load reaches the SSL test link to set its address.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace ASP
    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class hosts_gatewayerrors_connectionissue_aspx
        Inherits Global.hosts_gatewayerrors_connectionissue

        ''' <summary>
        ''' Shared by all instances. The first constructor call fills wrappedFileDependencies, and
        ''' later calls reuse it.
        ''' </summary>
        Private Shared initialized As Boolean
        Private Shared wrappedFileDependencies As Object

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Sub New()
            ' This path is what the base class resolves ~ URLs against, such as the stylesheet
            ' link below.
            Me.AppRelativeVirtualPath = "~/hosts/gatewayerrors/connectionissue.aspx"
            If Not initialized Then
                ' The two paths are the markup file and its code file; GetWrappedFileDependencies
                ' turns them into the object that FrameworkInitialize passes to
                ' AddWrappedFileDependencies.
                Dim dependencies(1) As String
                dependencies(0) = "~/hosts/gatewayerrors/connectionissue.aspx"
                dependencies(1) = "~/hosts/gatewayerrors/connectionissue.aspx.vb"
                wrappedFileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False stops the framework from wiring page events by method name, so Page_Load
        ''' in the base class runs only through its Handles Me.Load clause.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
            Get
                Return False
            End Get
        End Property

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildDocumentStart() As LiteralControl
            Return New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildStyleSheetLink() As HtmlLink
            ' An Href starting with ~ is resolved by HtmlLink against the application root when
            ' the link renders.
            Dim link As New HtmlLink()
            link.Href = "~/App_Themes/stylesheet-8000.css"
            ' HtmlLink has no properties for rel and type, so they are set as plain attributes
            ' that render as written.
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildTitle() As HtmlTitle
            Return New HtmlTitle()
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildHead() As HtmlHead
            ' The link is added before the title, so the stylesheet reference renders first inside
            ' the head element.
            Dim head As New HtmlHead("head")
            Dim link As HtmlLink = BuildStyleSheetLink()
            Dim title As HtmlTitle
            Dim parser As IParserAccessor = head
            parser.AddParsedSubObject(link)
            ' The title is created empty, so it renders with no text unless a title is set
            ' elsewhere.
            title = BuildTitle()
            parser.AddParsedSubObject(title)
            Return head
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildBodyStart() As LiteralControl
            Return New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildFormStart() As LiteralControl
            Return New LiteralControl(vbCrLf & "    ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildContainerStart() As LiteralControl
            ' Opens three divs: innerPageContainer, paddingContainer and the homePageTitle div.
            ' BuildTitleEnd closes the title div, and BuildContainerEnd closes the other two, so
            ' the three literals must stay matched.
            Return New LiteralControl(vbCrLf & "        <div id=""innerPageContainer"" class=""innerPageContainer"" style=""overflow: visible;"">" & vbCrLf & "            <div id=""paddingContainer"" class=""paddingContainer"">" & vbCrLf & vbCrLf & "                    <div class=""homePageTitle"" style=""padding-right: 15px;"">")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildTitleText() As LiteralControl
            Return New LiteralControl("Web Proxy Gateway Connection Issue")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildTitleLabel() As Label
            Dim label As New Label()
            ' The field is assigned before any setup so the base class sees the same instance that
            ' is added to the tree.
            TitleLabel = label
            ' The skin is applied before ID and CssClass are set, so those later assignments take
            ' precedence over any values from the skin.
            label.ApplyStyleSheetSkin(Me)
            label.ID = "TitleLabel"
            label.CssClass = "homePageTitle"
            Dim text As LiteralControl = BuildTitleText()
            Dim parser As IParserAccessor = label
            parser.AddParsedSubObject(text)
            Return label
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildTitleEnd() As LiteralControl
            Return New LiteralControl("</div>" & vbCrLf & "           " & vbCrLf & "                    ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildTitleLine() As HtmlGenericControl
            Dim line As New HtmlGenericControl("div")
            ' titleLine has no children; it renders as an empty div styled by the line class to
            ' draw a rule under the title.
            titleLine = line
            line.ID = "titleLine"
            CType(line, IAttributeAccessor).SetAttribute("class", "line")
            CType(line, IAttributeAccessor).SetAttribute("style", "width: 100%; margin-top: -5px;")
            Return line
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildSuggestionsText() As LiteralControl
            ' This text opens the ul and leaves the third li open, so the anchor built next
            ' renders inside that item; BuildContainerEnd closes it with a full stop and the
            ' closing li tag.
            Return New LiteralControl(" " & vbCrLf &
                "                    There appears to be an issue connecting to the Gateway of the Remote Session Launcher Web Proxy." & vbCrLf &
                "                <br /><br />" & vbCrLf &
                "                To help troubleshoot this issue, please refer to the following suggestions:<br />" & vbCrLf &
                "                 <ul>" & vbCrLf &
                "                    <li>If you are yet to follow the provided instructions for initial configuration of the Gateway, please refer to <strong>KB Article 'Configure Browser Based Remote Session Launcher Gateway'</strong> in the User Manual for instructions on how to do this (in the Help Menu)</li>" & vbCrLf &
                "                    <li>Check the suggestions in the <strong>KB Article 'Troubleshooting Browser Based Remote Session Launcher Gateway Connection Issues'</strong> in the User Manual</li>" & vbCrLf &
                "                    <li>To test if this issue is caused by a non-trusted SSL Certificate, please click on the following link and see if the page loads without any errors or warnings from your browser - ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildSSLTestLinkText() As LiteralControl
            Return New LiteralControl("Gateway SSL Certificate Test")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildSSLTestLink() As HtmlAnchor
            Dim anchor As New HtmlAnchor()
            SSLTestLink = anchor
            anchor.ID = "SSLTestLink"
            ' The address starts empty here; Page_Load fills it on the first request. Target
            ' _blank opens the test page in a new window.
            anchor.HRef = ""
            anchor.Target = "_blank"
            CType(anchor, IAttributeAccessor).SetAttribute("class", "homeLink")
            Dim text As LiteralControl = BuildSSLTestLinkText()
            Dim parser As IParserAccessor = anchor
            parser.AddParsedSubObject(text)
            Return anchor
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildContainerEnd() As LiteralControl
            ' Closes the open li, adds the last list item, then closes the ul, paddingContainer
            ' and innerPageContainer.
            Return New LiteralControl(".</li>                        " & vbCrLf &
                "                    <li>Please review any logged errors on the screen Administration -> Passwordstate Administration -> Error Console</li>                     " & vbCrLf &
                "                </ul>" & vbCrLf &
                "            </div>" & vbCrLf &
                "            </div>" & vbCrLf &
                "        ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildOuterPageContainer() As HtmlGenericControl
            Dim container As New HtmlGenericControl("div")
            outerPageContainer = container
            container.ID = "outerPageContainer"
            CType(container, IAttributeAccessor).SetAttribute("class", "outerPageContainer")
            CType(container, IAttributeAccessor).SetAttribute("style", "width: 100%; height: 100%;")
            Dim containerStart As LiteralControl = BuildContainerStart()
            Dim label As Label
            Dim titleEnd As LiteralControl
            Dim line As HtmlGenericControl
            Dim suggestions As LiteralControl
            Dim anchor As HtmlAnchor
            Dim containerEnd As LiteralControl
            Dim parser As IParserAccessor = container
            ' The order of the AddParsedSubObject calls is the render order. The title label must
            ' come between the container start and the title end, and the anchor must come between
            ' the suggestions text and the container end, or the markup nesting breaks.
            parser.AddParsedSubObject(containerStart)
            label = BuildTitleLabel()
            parser.AddParsedSubObject(label)
            titleEnd = BuildTitleEnd()
            parser.AddParsedSubObject(titleEnd)
            line = BuildTitleLine()
            parser.AddParsedSubObject(line)
            suggestions = BuildSuggestionsText()
            parser.AddParsedSubObject(suggestions)
            anchor = BuildSSLTestLink()
            parser.AddParsedSubObject(anchor)
            containerEnd = BuildContainerEnd()
            parser.AddParsedSubObject(containerEnd)
            Return container
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildFormEnd() As LiteralControl
            Return New LiteralControl(vbCrLf & "    ")
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildForm() As HtmlForm
            Dim form As New HtmlForm()
            ' The form is stored in the form1 field before it gets its ID and children.
            form1 = form
            form.ID = "form1"
            Dim formStart As LiteralControl = BuildFormStart()
            Dim container As HtmlGenericControl
            Dim formEnd As LiteralControl
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(formStart)
            container = BuildOuterPageContainer()
            parser.AddParsedSubObject(container)
            formEnd = BuildFormEnd()
            parser.AddParsedSubObject(formEnd)
            Return form
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Function BuildDocumentEnd() As LiteralControl
            Return New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Private Sub BuildControlTree(ByVal page As hosts_gatewayerrors_connectionissue_aspx)
            ' Set before any control is added, so view state for the whole page is always
            ' encrypted.
            page.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            ' Runs before the first control is created, so any culture set by an override is
            ' already in place while the tree is built.
            InitializeCulture()
            Dim documentStart As LiteralControl = BuildDocumentStart()
            Dim head As HtmlHead
            Dim bodyStart As LiteralControl
            Dim form As HtmlForm
            Dim documentEnd As LiteralControl
            Dim parser As IParserAccessor = page
            ' The page receives five children in this order: the doctype and opening html markup,
            ' the head, the body start, the form, and the closing body and html markup.
            parser.AddParsedSubObject(documentStart)
            head = BuildHead()
            parser.AddParsedSubObject(head)
            bodyStart = BuildBodyStart()
            parser.AddParsedSubObject(bodyStart)
            form = BuildForm()
            parser.AddParsedSubObject(form)
            documentEnd = BuildDocumentEnd()
            parser.AddParsedSubObject(documentEnd)
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            ' Attaches the shared list built once in the constructor, so every instance registers
            ' the same dependencies on each request.
            AddWrappedFileDependencies(wrappedFileDependencies)
            ' Turns on request validation, so query string values, including Error read in
            ' Page_Load, are checked when they are read.
            Request.ValidateInput()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            ' A fixed value that the framework uses to identify this page type, including when it
            ' validates view state.
            Return 1913358569
        End Function

        <System.Diagnostics.DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
