' The class that ASP.NET makes from Global.asax; the page names it. No Global.asax is shipped.
Namespace ASP
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
