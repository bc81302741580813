Imports System.Security.Principal
Public Class _defaultMain
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Redirect to the default admin page
        ' Default module 
        Dim Features As New MailEnable.Features
        Dim siteCommon As Boolean
        Dim sBasePath As String = ""
        Dim sLanguage As String = ""

        If Not IsNothing(Features) Then
            sBasePath = Features.GetSiteBaseName(GetHost)
            sLanguage = Features.GetSiteLanguage(GetHost)

            ' Only a non-empty language overwrites the session value, so an earlier
            ' Session("lang") is kept when the site has none.
            If Len(sLanguage) > 0 Then
                Session("lang") = sLanguage
            End If
        End If

        ' Case-insensitive match: bases containing "enterprise" or "default" keep the login page
        ' under Forms. For example, base "Enterprise" goes to
        ' Enterprise/lang/<branch>/Forms/login.aspx, while other bases use <branch>/login.aspx.
        siteCommon = (InStr(1, sBasePath, "enterprise", CompareMethod.Text) > 0) Or _
                        (InStr(1, sBasePath, "default", CompareMethod.Text) > 0)

        If siteCommon Then
            Response.Redirect(sBasePath & "/lang/" & _
                        MailEnable.Administration.modLibrary.GetBaseLangBranch(sBasePath, sLanguage) & "/Forms/login.aspx")
        Else
            Response.Redirect(sBasePath & "/lang/" & _
                    MailEnable.Administration.modLibrary.GetBaseLangBranch(sBasePath, sLanguage) & "/login.aspx")
        End If

    End Sub

    Private Function GetHost() As String
        Return Request.ServerVariables("HTTP_HOST")
    End Function
End Class
