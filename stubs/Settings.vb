' Replacement for the outside administration library's settings readers: site and option
' values kept in the registry under HKEY_LOCAL_MACHINE (MONO_REGISTRY_PATH under Mono).
Imports System.IO
Imports System.Web.Hosting
Imports Microsoft.Win32

Namespace MailEnable.Administration

    Public Class RegistryAccess
        ' The value under HKEY_LOCAL_MACHINE\sKey, or sDefault when the key or the value is missing.
        Public Shared Function GetRegistryString(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String, ByVal sReserved As String) As String
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey)
                If Key Is Nothing Then Return sDefault
                Return CStr(Key.GetValue(sValueName, sDefault))
            End Using
        End Function
    End Class

    Public Module modLibrary
        ' The language's folder under <base>/lang when it exists, else "sys", the branch every base has.
        Public Function GetBaseLangBranch(ByVal sBasePath As String, ByVal sLanguage As String) As String
            If Len(sLanguage) > 0 AndAlso Directory.Exists(Path.Combine(HostingEnvironment.ApplicationPhysicalPath, sBasePath.TrimStart("/"c), "lang", sLanguage)) Then
                Return sLanguage
            End If
            Return "sys"
        End Function
    End Module

End Namespace

Namespace MailEnable

    Public Class AdminOptions
        Friend Const WebAdminKey As String = "SOFTWARE\Mail Enable\Mail Enable\Services\WebAdmin"

        Public Function GetOptionString(ByVal sName As String, ByVal sReserved1 As String, ByVal sReserved2 As String) As String
            Return Administration.RegistryAccess.GetRegistryString(WebAdminKey, sName, "", "")
        End Function

        Public Function GetOptionValue(ByVal sName As String, ByVal sReserved1 As String, ByVal sReserved2 As String) As Integer
            Return CInt(Val(GetOptionString(sName, "", "")))
        End Function
    End Class

    Public Class Features
        Public Function GetSiteBaseName(ByVal sHost As String) As String
            Return GetSiteValue(sHost, "Base")
        End Function

        Public Function GetSiteLanguage(ByVal sHost As String) As String
            Return GetSiteValue(sHost, "Language")
        End Function

        Private Function GetSiteValue(ByVal sHost As String, ByVal sName As String) As String
            Return Administration.RegistryAccess.GetRegistryString(AdminOptions.WebAdminKey & "\Sites\" & sHost, sName, "", "")
        End Function
    End Class

End Namespace
