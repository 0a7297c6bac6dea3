' Stand-in for IGWebAppSecure, the sign-in library (plain stand-in: no sign-in service is rebuilt).
' The signed-in login is the one that web.config's appSettings "LoginID" names; 0 means no login.
Imports System.Configuration

Namespace IGWebAppSecure
    Public Module Main
        Public Function GetCurrentLoginID() As Integer
            Dim ID As Integer
            Integer.TryParse(ConfigurationManager.AppSettings("LoginID"), ID)
            Return ID
        End Function
    End Module

    ''' <summary>A link button; the page sets where it leads through OnClientClick or PostBackUrl.</summary>
    Public Class RedirectLinkButton
        Inherits LinkButton
    End Class
End Namespace
