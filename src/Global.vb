' The application class that the designer names; in code, as Mono generates its own from a Global.asax file.
Namespace ASP
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
