Namespace ASP

    ''' <summary>
    ''' the application class, which the pages' ApplicationInstance property casts to
    ''' </summary>
    Public Class global_asax
        Inherits HttpApplication
    End Class

End Namespace
