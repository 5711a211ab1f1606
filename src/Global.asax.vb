Namespace Global.ASP

    ''' <summary>
    ''' The site's application class, which Contact's ApplicationInstance property names. The site
    ''' has no application events of its own.
    ''' </summary>
    Public Class global_asax
        Inherits HttpApplication
    End Class

End Namespace
