' ASP.global_asax: the application class that the pages' designer files name (Global.ASP.global_asax).
' The site has no Global.asax (shared/DESIGN.md "The web"), so the type comes from compiled code, here once
' for every part of the site.
Namespace ASP
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
