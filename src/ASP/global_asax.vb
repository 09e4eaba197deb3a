Namespace ASP

    ''' <summary>The site's application class, which Global.asax names.</summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
