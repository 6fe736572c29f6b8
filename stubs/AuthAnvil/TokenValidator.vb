Imports System.Configuration
Imports System.Web.Services

' Stand-in for the AuthAnvil server's TokenValidator SOAP service: true only for the user name,
' passcode (PIN + one-time password) and site ID kept in this folder's web.config
<WebService([Namespace]:="http://tempuri.org/")>
Public Class TokenValidator
    Inherits WebService

    <WebMethod()>
    Public Function Authenticate(username As String, passcode As String, tokenType As Integer, siteID As Integer) As Boolean
        Return username = ConfigurationManager.AppSettings("Username") AndAlso passcode = ConfigurationManager.AppSettings("Passcode") AndAlso siteID = ConfigurationManager.AppSettings("SiteID")
    End Function

End Class
