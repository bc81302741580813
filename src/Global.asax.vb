Option Compare Text
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Configuration

Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports MailEnable.Administration

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Dim Options As MailEnable.AdminOptions
        Dim ProductEdition As Licensing.ProductEdition = Licensing.GetEdition("")
        Dim SessionStates As System.Web.Configuration.SessionStateSection
        Dim Timeout As Integer
        Dim ScriptTimeout As Integer
        Dim MEWebAdminPath As String
        Dim MEWebMailPath As String

        If ProductEdition <> Licensing.ProductEdition.Unknown Then
            If Application("SystemMonitor") Is Nothing Then
                Try
                    ' Created only once per application and only for a known edition. Construction
                    ' or start failures are ignored, so the site runs without a monitor rather
                    ' than failing startup.
                    Application("SystemMonitor") = New MailEnable.SystemMonitorService(5000, "") ' 5 second intervals
                    Application("SystemMonitor").StartMonitoring()
                Catch ex As Exception
                    ' Do nothing - just continue
                End Try
            End If
        End If

        ' Get the Expire Legacy Bases Setting
        If String.IsNullOrEmpty(Application("ExpireLegacyBases")) Then
            ' Read only when not already in application state. A missing registry value defaults
            ' to "1", which makes BeginRequest redirect legacy paths.
            Application("ExpireLegacyBases") = RegistryAccess.GetRegistryString( _
                "SOFTWARE\Mail Enable\Mail Enable\Services\WebAdmin", _
                "Expire Legacy Bases", _
                "1", _
                "")
        End If

        ' Get the Admin Root Path
        Options = New MailEnable.AdminOptions

        ' An empty path falls back to "/MEAdmin", or to the site root ("") when ForceRootPath is
        ' 1. The webmail path below follows the same rule.
        MEWebAdminPath = Options.GetOptionString("WebAdminWebPath", "", "")
        If Len(MEWebAdminPath) = 0 Then
            If Options.GetOptionValue("ForceRootPath", "", "") = 1 Then
                MEWebAdminPath = ""
            Else
                MEWebAdminPath = "/MEAdmin"
            End If
        End If
        MEWebMailPath = Options.GetOptionString("WebMailWebPath", "", "")
        If Len(MEWebMailPath) = 0 Then
            If Options.GetOptionValue("ForceRootPath", "", "") = 1 Then
                MEWebMailPath = ""
            Else
                MEWebMailPath = "/MEWebMail"
            End If
        End If
        ' A stored zero is treated as unset and replaced by the default, so zero can never be
        ' configured.
        Timeout = Options.GetOptionValue("SessionTimeout", "", "")
        If Timeout = 0 Then
            Timeout = 40
        End If
        ScriptTimeout = Options.GetOptionValue("ScriptTimeout", "", "")
        If ScriptTimeout = 0 Then
            ScriptTimeout = 1800
        End If

        Application("MEWebAdminPath") = MEWebAdminPath
        Application("MEWebMailPath") = MEWebMailPath
        Application("SessionTimeout") = Timeout
        Application("ScriptTimeout") = ScriptTimeout

        ' Expose the cookie name from the application level to the sub-applications
        ' This is required because when a sub-app is executed, it is executed in the
        ' context of it's domain root. However, we need to change the cookie name
        ' so that each application (in a multi-tenanted arrangement) has it's own
        ' application specific cookie name.
        SessionStates = WebConfigurationManager.GetSection("system.web/sessionState")
        Application("SessionCookieName") = SessionStates.CookieName

        ' Load string global variable
        Application.Lock()
        MailEnable.Localization.LanguageTokens.Initialize("WebAdmin")
        Application.UnLock()

        ' We're up and running
        Application("Initialised") = True
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Function DenyScripting(ByVal App As System.Web.HttpApplication, ByVal sURL As String, Optional ByVal sPath As String = "/skins/") As String
        ' Returns "True" or "False" as strings via CStr, not a Boolean. BeginRequest ignores the
        ' result.
        Dim DenySite As String = CStr(False)
        Dim stURL As String
        Dim stPageURL As String()

        Try
            stURL = sURL.ToLowerInvariant

            ' The query string is split off first, so only the path part is tested for sPath.
            ' sPath must be lowercase to ever match.
            stPageURL = Split(stURL, "?", 2)

            If stPageURL(0).Contains(sPath) = True Then

                Dim aBlockedExtensions() As String = {"dll", "exe", "aspx", "asp", "ascx", "config"}
                Dim sExtension As String
                Dim iPos As Integer
                iPos = stURL.LastIndexOf(".")
                sExtension = ""

                ' A dot at position 0, or no dot at all, leaves no extension. The match is exact,
                ' so "x.aspx" is blocked but "x.aspx.txt" is not.
                If iPos > 0 Then
                    sExtension = stURL.Substring(iPos + 1)
                    If Array.IndexOf(aBlockedExtensions, sExtension) >= 0 Then

                        App.Response.StatusCode = 403
                        App.Response.StatusDescription = "Forbidden"
                        ' CompleteRequest and Response.End end the request, so no page or later handler
                        ' runs for a blocked file, even where the abort that End raises is caught.
                        App.CompleteRequest()
                        App.Response.End()

                        DenySite = CStr(True)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Return DenySite
    End Function

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request

        Dim App As System.Web.HttpApplication = Nothing
        Dim sURL As String

        Try
            App = TryCast(sender, System.Web.HttpApplication)
        Catch ex As Exception
            App = Nothing
        End Try

        sURL = ""

        Try
            If Not (App Is Nothing) Then
                sURL = App.Context.Request.Url.AbsolutePath
            End If
        Catch ex As Exception

        End Try

        If Not (App Is Nothing) Then
            ' Runs before the legacy base check, so a blocked request ends here.
            DenyScripting(App, App.Context.Request.FilePath, "/skins/")

            Try
                Dim iExpireLegacyBases As Integer = 0

                Try
                    ' Non-numeric settings fall back to 0, which turns legacy handling off.
                    iExpireLegacyBases = CInt(Application("ExpireLegacyBases"))
                Catch ex As Exception
                    iExpireLegacyBases = 0
                End Try

                ' Value 1 redirects, 2 returns 403, and 0 or any other value lets the request
                ' through. The redirect target is the lowercased path with no query string.
                If iExpireLegacyBases <> 0 AndAlso sURL.ToLowerInvariant.Contains("hoodoo/lang/sys/") Then
                    Select Case iExpireLegacyBases
                        Case 1 ' redirect
                            Response.Redirect(App.Context.Request.Url.AbsolutePath.ToLowerInvariant.Replace( _
                                "hoodoo/lang/sys/", _
                                "mondo/lang/sys/"))
                        Case 2 ' block
                            App.Response.StatusCode = 403
                            App.Response.StatusDescription = "Forbidden"
                            App.CompleteRequest()
                            App.Response.End()
                    End Select
                    ' If the condition is true then the response ouput is completed anyway
                End If

            Catch ex As Exception

            End Try
        End If
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
        If Not Application("SystemMonitor") Is Nothing Then
            Try
                ' Late-bound call on the stored object. Errors are ignored so shutdown continues.
                Application("SystemMonitor").StopMonitoring()
            Catch ex As Exception
                ' Do nothing - just continue
            End Try
        End If
    End Sub
End Class
