' Stand-in for the remote session launcher that opens a session's tab, which this code does not
' hold and which is not rebuilt. Served at /stubs/launcher.aspx, it copies InactivityTimeout,
' RecordSessions and KeyFileName from its query string into the session, and writes one tab that
' holds /hosts/closetab.aspx in an iframe, with the closeTabFromIframe function that the tab calls.
Public Class stubs_launcher
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each name As String In {"InactivityTimeout", "RecordSessions", "KeyFileName"}
            context.Session(name) = context.Request.QueryString(name)
        Next
        Dim source As String = "/hosts/closetab.aspx?HostName=" & Uri.EscapeDataString(context.Request.QueryString("HostName")) &
            "&SessionRecordingID=" & context.Request.QueryString("SessionRecordingID")
        context.Response.Write("<!DOCTYPE html>" & vbCrLf & "<html><body>" & vbCrLf &
            "<div id=""tab""><iframe src=""" & HttpUtility.HtmlAttributeEncode(source) & """></iframe></div>" & vbCrLf &
            "<script type=""text/javascript"">" & vbCrLf &
            "    function closeTabFromIframe(id) {" & vbCrLf &
            "        document.getElementById('tab').remove();" & vbCrLf &
            "        document.body.appendChild(document.createTextNode('Closed tab of recording ' + id));" & vbCrLf &
            "    }" & vbCrLf &
            "</script>" & vbCrLf & "</body></html>" & vbCrLf)
    End Sub

End Class
