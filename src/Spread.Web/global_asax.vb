Namespace Global.ASP
    ' The compiled application class that the pages and controls cast to; started through
    ' the site's precompiled marker (bin/App_global.asax.compiled).
    Public Class global_asax
        Inherits Spread.Web.Global
    End Class
End Namespace
