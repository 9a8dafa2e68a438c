''' <summary>
''' Runs hosts/closetab.aspx in the site's ASP.NET application domain, as the server does, with a
''' session that holds the given names and values.
''' </summary>
Public Class PageHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Returns the page's output, or the name of the exception that it threw, and the session's
    ''' Timeout afterwards.
    ''' </summary>
    Public Function Run(ByVal query As String, ByVal ParamArray sessionValues() As String) As String()
        Dim writer As New StringWriter()
        Dim context As New HttpContext(New SimpleWorkerRequest("hosts/closetab.aspx", query, writer))
        Dim items As New SessionStateItemCollection()
        For i As Integer = 0 To sessionValues.Length - 1 Step 2
            items(sessionValues(i)) = sessionValues(i + 1)
        Next
        Dim session As New HttpSessionStateContainer("test", items, New HttpStaticObjectsCollection(), 20, True,
            HttpCookieMode.UseCookies, SessionStateMode.InProc, False)
        SessionStateUtility.AddHttpSessionStateToContext(context, session)
        HttpContext.Current = context
        Try
            Call New ASP.hosts_closetab_aspx().ProcessRequest(context)
            context.Response.Flush()
        Catch ex As Exception
            Return {ex.GetBaseException().GetType().Name, CStr(session.Timeout)}
        End Try
        Return {writer.ToString(), CStr(session.Timeout)}
    End Function

End Class
