Namespace ASP

    ''' <summary>
    ''' The application class the pages' designer files name (ApplicationInstance). The site relies on
    ''' no application event.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
