Imports System.Net.Configuration
Imports System.Net.Mail

Namespace Passwordstate

    Public Module Common

        Public Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">body { font-family: Arial, sans-serif; color: #777777; }</style>"
        End Function

        Public Sub QuerySessionStatus(PagePath As String)
            ' Passing True ends the current response, so code after the call does not run for a
            ' visitor with no UserID.
            If HttpContext.Current.Session("UserID") Is Nothing Then
                HttpContext.Current.Response.Redirect("/logins/forms/login.aspx", True)
            End If
        End Sub

        Public Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        ' App_Data/Data.xml holds the settings, the users and the audit records
        Public Function QueryData() As XDocument
            ' Each call reads the file again, so a change made by one caller must be saved before
            ' another caller's QueryData can see it.
            Return XDocument.Load(HttpContext.Current.Server.MapPath("~/App_Data/Data.xml"))
        End Function

        Public Sub SaveData(Data As XDocument)
            Data.Save(HttpContext.Current.Server.MapPath("~/App_Data/Data.xml"))
        End Sub

        Public Function QueryUser(Data As XDocument, UserID As String) As XElement
            ' First throws when no User has this UserID, so callers must pass an ID that exists.
            Return Data.Root.<User>.First(Function(u) u.@UserID = UserID)
        End Function

    End Module

    Public Module Authenticate

        Public Sub QueryAuthAnvilUsername()
            Dim data As XDocument = Common.QueryData()
            ' Reads the signed-in user's own attribute but the two display options from the shared
            ' Settings element.
            HttpContext.Current.Session("AuthAnvilUsername") = Common.QueryUser(data, HttpContext.Current.Session("UserID")).@AuthAnvilUsername
            HttpContext.Current.Session("AuthAnvilUsernameAutoPop") = data.Root.<Settings>.@AuthAnvilUsernameAutoPop
            HttpContext.Current.Session("AuthAnvilUsernameReadOnly") = data.Root.<Settings>.@AuthAnvilUsernameReadOnly
        End Sub

        Public Sub QueryADAuthenticationDetails(UserID As String, ADAuthentication As Boolean, FormsAuthentication As Boolean)
            ' Every attribute of the user except Password becomes a session value under its local
            ' name; the two Boolean parameters are not consulted.
            For Each detail As XAttribute In Common.QueryUser(Common.QueryData(), UserID).Attributes
                If detail.Name <> "Password" Then HttpContext.Current.Session(detail.Name.LocalName) = detail.Value
            Next
        End Sub

        Public Sub SendFailedLoginAttemptAlert(UserID As String, AuthenticationMethod As String)
            ' The per-session failure count rises before the audit and mail, so it counts even if
            ' sending fails.
            HttpContext.Current.Session("LoginFailureCount") += 1
            Dim description As String = "Failed '" & AuthenticationMethod & "' login attempt for UserID '" & UserID & "' from the IP Address '" & Common.GetIPAddress() & "'."
            Audit.AddAuditing("Failed Login Attempt", description, 0, 0)

            ' Mono's SmtpClient ignores web.config's mailSettings
            Dim settings As SmtpSection = Configuration.WebConfigurationManager.GetSection("system.net/mailSettings/smtp")
            Dim client As New SmtpClient()
            client.DeliveryMethod = settings.DeliveryMethod
            ' The configured pickup path is mapped under the site root, so messages are written as
            ' files to that folder.
            client.PickupDirectoryLocation = HttpContext.Current.Server.MapPath(settings.SpecifiedPickupDirectory.PickupDirectoryLocation)
            ' The message goes to the failing user's EmailAddress attribute and reuses the audit
            ' description as its body.
            client.Send(settings.From, Common.QueryUser(Common.QueryData(), UserID).@EmailAddress, "Failed Login Attempt", description)
        End Sub

    End Module

    Public Module SystemSetting

        Public Sub QuerySystemSettings()
            ' Each attribute of Settings becomes a session value, for example an attribute
            ' AuthAnvilURL turns into Session("AuthAnvilURL").
            For Each setting As XAttribute In Common.QueryData().Root.<Settings>.Attributes
                HttpContext.Current.Session(setting.Name.LocalName) = setting.Value
            Next
        End Sub

    End Module

    Public Module Audit

        Public Sub AddAuditing(Activity As String, Description As String, PasswordListID As Integer, PasswordID As Integer)
            Dim data As XDocument = Common.QueryData()
            ' The record is stamped with the session's UserID and the server's local time, then
            ' the whole document is written back.
            data.Root.Add(<Audit Activity=<%= Activity %> Description=<%= Description %> PasswordListID=<%= PasswordListID %> PasswordID=<%= PasswordID %> UserID=<%= HttpContext.Current.Session("UserID") %> AuditDate=<%= Now %>/>)
            Common.SaveData(data)
        End Sub

    End Module

    Public Module User

        Public Sub UpdateLastLoginDate(UserID As String)
            Dim data As XDocument = Common.QueryData()
            ' SetAttributeValue adds the attribute on the first login and replaces it after that.
            Common.QueryUser(data, UserID).SetAttributeValue("LastLoginDate", Now)
            Common.SaveData(data)
        End Sub

    End Module

End Namespace
