Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace ASP

    <System.Runtime.CompilerServices.CompilerGlobalScope()>
    Public Class hosts_closetab_aspx
        Inherits Global.hosts_closetab

        ''' <summary>
        ''' Shared by all instances of the page. Once it is True, later constructions skip building
        ''' the dependency list.
        ''' </summary>
        Private Shared initialized As Boolean
        ''' <summary>
        ''' Holds the wrapped form of the two paths listed in the constructor. FrameworkInitialize
        ''' registers it on every request.
        ''' </summary>
        Private Shared wrappedFileDependencies As Object

        <DebuggerNonUserCode()>
        Public Sub New()
            ' This is set on every construction, before the shared check, so each instance carries
            ' its own virtual path.
            Me.AppRelativeVirtualPath = "~/hosts/closetab.aspx"
            If Not initialized Then
                ' dependencies(1) gives two slots, 0 and 1: one for the markup path and one for
                ' its code file.
                Dim dependencies(1) As String
                dependencies(0) = "~/hosts/closetab.aspx"
                dependencies(1) = "~/hosts/closetab.aspx.vb"
                wrappedFileDependencies = GetWrappedFileDependencies(dependencies)
                initialized = True
            End If
            ' This runs on every construction, not only the first. ScriptTimeout is measured in
            ' seconds.
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                ' With automatic event wiring off, Page_Load is not bound by its name. It still
                ' runs because it uses Handles Me.Load.
                Return False
            End Get
        End Property

        <DebuggerNonUserCode()>
        Private Function BuildDocumentStart() As LiteralControl
            Return New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf &
                "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf)
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildStylesheetLink() As HtmlLink
            Dim link As New HtmlLink()
            ' The ~ prefix is resolved against the application root when the link renders. The
            ' jQuery src below is instead a fixed site-root path.
            link.Href = "~/App_Themes/stylesheet-8000.css"
            ' The rel and type values are written as plain attributes through IAttributeAccessor.
            DirectCast(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            DirectCast(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildJQueryScript() As LiteralControl
            Return New LiteralControl(vbCrLf &
                "<script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>" & vbCrLf &
                "    ")
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildTitle() As HtmlTitle
            ' The title is left empty, so the page renders an empty title element.
            Return New HtmlTitle()
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildCloseTabScript() As LiteralControl
            ' On document ready, the script rebuilds a URL from the query string and reads
            ' HostName and SessionRecordingID. It calls closeTabFromIframe on the parent window
            ' only when hostName is not an empty string. For example, with
            ' ?HostName=web01&SessionRecordingID=42 the parent receives "42" as a string.
            ' getQueryString is assigned after the ready handler is registered, but the whole
            ' script runs before ready fires, so it is defined when needed.
            Return New LiteralControl(vbCrLf & vbCrLf &
                "<script type=""text/javascript"">" & vbCrLf & vbCrLf &
                "    $(document).ready(function () {" & vbCrLf &
                "          " & vbCrLf &
                "        var urlParams = window.location.search;" & vbCrLf &
                "        var fullUrl = '/hosts/closetab.aspx' + urlParams;" & vbCrLf & vbCrLf &
                "        //We now need to set the name of the tab to the clicked on Host Name" & vbCrLf &
                "        var hostName = decodeURIComponent(getQueryString('HostName', fullUrl));" & vbCrLf &
                "        var SessionRecordingID = getQueryString('SessionRecordingID', fullUrl);" & vbCrLf &
                "        if (hostName != '')" & vbCrLf &
                "            parent.closeTabFromIframe(SessionRecordingID);" & vbCrLf &
                "    });" & vbCrLf & vbCrLf &
                "        " & vbCrLf &
                "    /**" & vbCrLf &
                "    * Get the value of a querystring" & vbCrLf &
                "    * @param  {String} field The field to get the value of" & vbCrLf &
                "    * @param  {String} url   The URL to get the value from (optional)" & vbCrLf &
                "    * @return {String}       The field value" & vbCrLf &
                "    */" & vbCrLf &
                "    var getQueryString = function (field, url) {" & vbCrLf &
                "        var href = url ? url : window.location.href;" & vbCrLf &
                "        var reg = new RegExp('[?&]' + field + '=([^&#]*)', 'i');" & vbCrLf &
                "        var string = reg.exec(href);" & vbCrLf &
                "        return string ? string[1] : null;" & vbCrLf &
                "    };" & vbCrLf &
                "</script>" & vbCrLf & vbCrLf)
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildHead() As HtmlHead
            Dim head As New HtmlHead("head")
            Dim parser As IParserAccessor = head
            ' The order of these calls is the order the children render in. jQuery must come
            ' before the close-tab script, which uses $.
            parser.AddParsedSubObject(BuildStylesheetLink())
            parser.AddParsedSubObject(BuildJQueryScript())
            parser.AddParsedSubObject(BuildTitle())
            parser.AddParsedSubObject(BuildCloseTabScript())
            Return head
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildBodyStart() As LiteralControl
            Return New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    ")
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildClosingMessage() As LiteralControl
            Return New LiteralControl(vbCrLf & "    <div style=""padding: 10px;"">" & vbCrLf &
                "    Closing tab..." & vbCrLf & "    </div>" & vbCrLf & "    ")
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildForm() As HtmlForm
            Dim form As New HtmlForm()
            ' The form is stored in form1 so the page's code can reach it.
            form1 = form
            form.ID = "form1"
            Dim parser As IParserAccessor = form
            parser.AddParsedSubObject(BuildClosingMessage())
            Return form
        End Function

        <DebuggerNonUserCode()>
        Private Function BuildDocumentEnd() As LiteralControl
            Return New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf)
        End Function

        <DebuggerNonUserCode()>
        Private Sub BuildControlTree(ByVal ctrl As hosts_closetab_aspx)
            ' This forces view state encryption regardless of what the child controls ask for.
            ctrl.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            ' Culture is initialized before any child control is added.
            InitializeCulture()
            Dim parser As IParserAccessor = ctrl
            ' Children are appended in document order, and rendering emits them in the same
            ' sequence: preamble, head, body start, form, closing tags.
            parser.AddParsedSubObject(BuildDocumentStart())
            parser.AddParsedSubObject(BuildHead())
            parser.AddParsedSubObject(BuildBodyStart())
            parser.AddParsedSubObject(BuildForm())
            parser.AddParsedSubObject(BuildDocumentEnd())
        End Sub

        <DebuggerNonUserCode()>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            ' The control tree must exist before the file dependencies are attached and input
            ' validation is switched on.
            BuildControlTree(Me)
            AddWrappedFileDependencies(wrappedFileDependencies)
            ' ValidateInput marks the request collections for validation when they are read, so
            ' Page_Load's read of QueryString triggers the check.
            Request.ValidateInput()
        End Sub

        <DebuggerNonUserCode()>
        Public Overrides Function GetTypeHashCode() As Integer
            Return 557267027
        End Function

        <DebuggerNonUserCode()>
        Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
            ' This passes straight to the base. On a first, non-postback load, Page_Load sets the
            ' session timeout, may end the session recording, and may delete the private key file
            ' before the page renders.
            MyBase.ProcessRequest(context)
        End Sub

    End Class

End Namespace
