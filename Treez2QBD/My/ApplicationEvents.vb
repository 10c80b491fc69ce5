Imports System.Security.Principal

Namespace My

    ''' <summary>
    ''' Application events. Startup runs once, after the splash screen is shown and before the main form
    ''' is created.
    ''' </summary>
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Log lines and the summary spreadsheet take the user as the part after "\" of My.User.Name,
        ''' which Windows gives as DOMAIN\user. The application's principal is set to that form here,
        ''' once, so every platform gives it. The web service address is read from the settings, so a
        ''' run can point it elsewhere through the program's config file.
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) Handles Me.Startup
            User.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(Environment.UserDomainName & "\" & Environment.UserName), Nothing)
            webServiceDomain = My.Settings.WebServiceDomain
        End Sub
    End Class
End Namespace
