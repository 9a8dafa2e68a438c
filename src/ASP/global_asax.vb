Namespace ASP

    ''' <summary>
    ''' The site's application class, named by the page's ApplicationInstance property.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
