Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Each case serves a temporary copy of the built site through ./start, on its own port and with
' its own registry, and asks it over HTTP with redirects off.
Public Class SiteTests
    ''' <summary>
    ''' The folder four levels above the test assembly's base directory, which must hold the built
    ''' site under src and the start script.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    ''' <summary>
    ''' Each instance runs one server for one test; Dispose stops it and deletes its folder, so
    ''' every case should wrap it in Using.
    ''' </summary>
    Private Class Site
        Implements IDisposable
        ''' <summary>
        ''' Public so a test can add folders and pages to the served copy before asking for them.
        ''' </summary>
        Public Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Private Port As Integer
        Private Server As Process

        ' Values are "subkey|name|value", the subkey under the WebAdmin key ("" for the key itself).
        Public Sub New(ParamArray values() As String)
            Directory.CreateDirectory(Folder)
            For Each sPart As String In {"Default.aspx", "Global.asax", "bin"}
                Copy(Path.Combine(Root, "src", sPart), Path.Combine(Folder, sPart))
            Next
            ' The probe page prints seven application values joined by "|", in this order, which
            ' is the order the Start tests compare against.
            File.WriteAllText(Path.Combine(Folder, "probe.aspx"), String.Join("|", From sName In {"ExpireLegacyBases", "MEWebAdminPath", "MEWebMailPath", "SessionTimeout", "ScriptTimeout", "SessionCookieName", "Initialised"} Select "<%= Application[""" & sName & """] %>"))
            Dim sRegistry As String = Path.Combine(Folder, "registry")
            ' Values are grouped by lowercased subkey so each registry key gets one values.xml,
            ' e.g. "sites/fr.test|Base|Mondo" and "sites/fr.test|Language|fr" become two values in
            ' one file; an empty subkey writes to the webadmin key itself.
            For Each KeyValues In From sValue In values Let aValue = sValue.Split("|"c) Group aValue By sSubkey = aValue(0).ToLowerInvariant Into Group
                Dim sKey As String = Path.Combine(sRegistry, "LocalMachine/software/mail enable/mail enable/services/webadmin", KeyValues.sSubkey)
                Directory.CreateDirectory(sKey)
                ' Names and values go into the XML unescaped, so test values must not hold markup
                ' characters; only the third "|" part is used as the value.
                File.WriteAllText(Path.Combine(sKey, "values.xml"), "<values>" & String.Concat(From aValue In KeyValues.Group Select "<value name=""" & aValue(1) & """ type=""string"">" & aValue(2) & "</value>") & "</values>")
            Next
            ' Binding to port 0 lets the system choose a free port; the listener is stopped at
            ' once so the started server can take it.
            Dim Listener As New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
            Listener.Stop()
            Dim Info As New ProcessStartInfo("bash", """" & Path.Combine(Root, "start") & """ " & Port & " """ & Folder & """")
            Info.UseShellExecute = False
            ' Points the server's registry at the files written above, so the settings readers see
            ' exactly these values.
            Info.EnvironmentVariables("MONO_REGISTRY_PATH") = sRegistry
            Server = Process.Start(Info)
        End Sub

        ''' <summary>
        ''' Copies a file, or a folder recursively, entry by entry.
        ''' </summary>
        Private Shared Sub Copy(ByVal sFrom As String, ByVal sTo As String)
            If File.Exists(sFrom) Then
                File.Copy(sFrom, sTo)
            Else
                Directory.CreateDirectory(sTo)
                For Each sEntry As String In Directory.GetFileSystemEntries(sFrom)
                    Copy(sEntry, Path.Combine(sTo, Path.GetFileName(sEntry)))
                Next
            End If
        End Sub

        ' Returns "status location body", waiting while the host is still starting.
        Public Function Ask(ByVal sPath As String, Optional ByVal sHost As String = "localhost") As String
            ' Up to 120 tries 500 ms apart, about a minute, before the site counts as not started.
            For iTry As Integer = 1 To 120
                Dim Request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port & sPath), HttpWebRequest)
                Request.AllowAutoRedirect = False
                Request.Host = sHost
                Dim Response As HttpWebResponse
                Try
                    Response = CType(Request.GetResponse(), HttpWebResponse)
                Catch ex As WebException
                    ' Non-success statuses such as 302 or 403 arrive as exceptions carrying the
                    ' response; a refused connection has none and is retried.
                    Response = CType(ex.Response, HttpWebResponse)
                End Try
                ' A 502 is also taken as the host still starting.
                If Response IsNot Nothing AndAlso Response.StatusCode <> HttpStatusCode.BadGateway Then
                    Using Reader As New StreamReader(Response.GetResponseStream())
                        ' With no Location header and an empty body this gives e.g. "403  ",
                        ' status followed by two spaces.
                        Return CInt(Response.StatusCode) & " " & Response.Headers("Location") & " " & Reader.ReadToEnd().Trim()
                    End Using
                End If
                Threading.Thread.Sleep(500)
            Next
            Throw New TimeoutException("the site did not start")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Sends SIGTERM to the bash process and waits up to ten seconds, so the folder can be
            ' deleted afterwards.
            Process.Start("kill", "-TERM " & Server.Id).WaitForExit()
            Server.WaitForExit(10000)
            Directory.Delete(Folder, True)
        End Sub
    End Class

    <Fact>
    Public Sub Landing_RedirectsToTheBasesLoginPage()
        Using Web As New Site("sites/enterprise.test|Base|Enterprise")
            ' The site has a base but no language, so the sys branch is chosen.
            Assert.StartsWith("302 /Enterprise/lang/sys/Forms/login.aspx ", Web.Ask("/", "enterprise.test"))
        End Using
    End Sub

    <Fact>
    Public Sub Landing_TakesTheLanguageBranchOnlyWhenItsFolderExists()
        Using Web As New Site("sites/fr.test|Base|Mondo", "sites/fr.test|Language|fr", "sites/de.test|Base|Mondo", "sites/de.test|Language|de")
            ' Only the fr folder exists, so fr.test gets fr while de.test falls back to sys.
            Directory.CreateDirectory(Path.Combine(Web.Folder, "Mondo/lang/fr"))
            Assert.StartsWith("302 /Mondo/lang/fr/login.aspx ", Web.Ask("/", "fr.test"))
            Assert.StartsWith("302 /Mondo/lang/sys/login.aspx ", Web.Ask("/", "de.test"))
        End Using
    End Sub

    <Fact>
    Public Sub Skins_BlocksScripts()
        Using Web As New Site()
            Directory.CreateDirectory(Path.Combine(Web.Folder, "skins"))
            File.WriteAllText(Path.Combine(Web.Folder, "skins/a.aspx"), "<%@ Page %>ran")
            Assert.Equal("403  ", Web.Ask("/skins/a.aspx"))
            ' Path info after the extension is blocked too.
            Assert.Equal("403  ", Web.Ask("/skins/a.aspx/extra"))
        End Using
    End Sub

    <Fact>
    Public Sub Skins_BlocksOnlyListedExtensionsUnderSkins()
        Using Web As New Site()
            ' .config is blocked; .aspx.txt and folders other than skins fall through to the
            ' normal 404.
            Assert.StartsWith("403 ", Web.Ask("/skins/a.config"))
            Assert.StartsWith("404 ", Web.Ask("/skins/a.aspx.txt"))
            Assert.StartsWith("404 ", Web.Ask("/other/a.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub Legacy_RedirectsToMondoByDefault()
        Using Web As New Site()
            ' The legacy base is sent to mondo, the path lowercased and the query dropped.
            Assert.StartsWith("302 /x/mondo/lang/sys/a.aspx ", Web.Ask("/X/Hoodoo/lang/sys/A.aspx?q=1"))
        End Using
    End Sub

    <Fact>
    Public Sub Legacy_BlocksOnTwoAndPassesOnZero()
        ' With the option at 2 the page is refused even though it exists; at 0 the request reaches
        ' normal handling and gets 404.
        Using Web As New Site("|Expire Legacy Bases|2")
            Directory.CreateDirectory(Path.Combine(Web.Folder, "hoodoo/lang/sys"))
            File.WriteAllText(Path.Combine(Web.Folder, "hoodoo/lang/sys/a.aspx"), "<%@ Page %>ran")
            Assert.Equal("403  ", Web.Ask("/hoodoo/lang/sys/a.aspx"))
        End Using
        Using Web As New Site("|Expire Legacy Bases|0")
            Assert.StartsWith("404 ", Web.Ask("/hoodoo/lang/sys/a.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub Start_PublishesDefaults()
        Using Web As New Site()
            ' With an empty registry every published value is a default.
            Assert.Equal("200  1|/MEAdmin|/MEWebMail|40|1800|ASP.NET_SessionId|True", Web.Ask("/probe.aspx"))
        End Using
    End Sub

    <Fact>
    Public Sub Start_PublishesSetValuesAndRootPaths()
        ' WebAdminWebPath becomes MEWebAdminPath, and with ForceRootPath at 1 MEWebMailPath is
        ' published empty.
        Using Web As New Site("|WebAdminWebPath|/Admin", "|ForceRootPath|1", "|SessionTimeout|5", "|ScriptTimeout|60")
            Assert.Equal("200  1|/Admin||5|60|ASP.NET_SessionId|True", Web.Ask("/probe.aspx"))
        End Using
    End Sub
End Class
