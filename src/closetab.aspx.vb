Imports System.Web

Partial Class hosts_closetab
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the initial request, so a postback from form1 does not repeat the cleanup.
        If Not Page.IsPostBack Then

            ' Timeout the session based on the value that the user has specified
            HttpContext.Current.Session.Timeout = HttpContext.Current.Session("InactivityTimeout")

            ' End Session Recording
            If Session("RecordSessions") = "True" Then
                Passwordstate.SessionRecording.EndSessionRecording(Request.QueryString("SessionRecordingID"))
            End If

            ' Delete SSH Private Key file, if required
            If Session("KeyFileName") <> "" Then
                ' Independent of recording. A missing entry compares equal to an empty string, so
                ' deletion is skipped.
                Passwordstate.RemoteSessionCredential.DeletePrivateKey(Session("KeyFileName"))
            End If

        End If

    End Sub

End Class
