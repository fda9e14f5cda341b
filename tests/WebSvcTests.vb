Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

''' <summary>
''' IClassFixture makes xUnit build one SvcHost and pass it to every test of this class, so files
''' the tests write, such as CFG.xml and the listing folder, stay for later tests.
''' </summary>
Public Class WebSvcTests
    Implements IClassFixture(Of SvcHost)

    Private ReadOnly Svc As SvcHost

    Public Sub New(ByVal Svc As SvcHost)
        Me.Svc = Svc
    End Sub

    <Fact> Public Sub HomePageShowsVersion()
        Dim Html As String = Svc.GetText("/")
        Assert.Contains("STL Servidor Web", Html)
        Assert.Contains("Versión: 1.0.0", Html)
    End Sub

    ' Only files of its folder: one beside it, named through "..", is not found.
    <Fact> Public Sub ServesFilesOfItsFolder()
        Assert.Contains(".cont", Svc.GetText("/Base/Base.css"))
        Dim Png As Byte() = Svc.Http.GetByteArrayAsync(Svc.Url("/Base/Dalrenix%20Informatica%20Logo%20300x85.png")).Result
        ' A PNG file starts with byte 0x89 followed by the ASCII letters "PNG", so reading bytes 1
        ' to 3 checks that the image arrived unaltered as binary.
        Assert.Equal("PNG", Text.Encoding.ASCII.GetString(Png, 1, 3))
        ' The file sits beside the served folder and takes its name, so the encoded "../" request
        ' below points outside the folder. Finally deletes it even when the assertion fails.
        File.WriteAllText(Svc.Dir & ".txt", "x")
        Try
            Assert.Equal(HttpStatusCode.NotFound, Svc.Http.GetAsync(Svc.Url("/..%2F" & Path.GetFileName(Svc.Dir) & ".txt")).Result.StatusCode)
        Finally
            File.Delete(Svc.Dir & ".txt")
        End Try
    End Sub

    <Fact> Public Sub StatusProbeAnswersTrue()
        Assert.Equal("True", Svc.GetText("/stsobt"))
    End Sub

    <Fact> Public Sub ConfigurationFormSavesCfgXml()
        Assert.Contains(String.Format("value='{0}'", Svc.Port), Svc.GetText("/cfg"))
        ' Browsers send a checkbox only when it is ticked, so "on" stands for a ticked box. The
        ' port is posted unchanged.
        Dim Frm As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"txtPrto", Svc.Port.ToString()}, {"chkEsAutoIni", "on"}})
        Dim Rsp As HttpResponseMessage = Svc.Http.PostAsync(Svc.Url("/CfgGrd"), Frm).Result
        Assert.Equal("Configuración guardada.", Rsp.Content.ReadAsStringAsync().Result)
        ' Reading CFG.xml back from the host's folder proves the setting was written to disk, not
        ' only echoed in the reply.
        Dim Cfg As CFG = New CFG().Dz(Path.Combine(Svc.Dir, "CFG.xml"))
        Assert.True(Cfg.EsAutoIni)
        Assert.Contains("checked", Svc.GetText("/cfg"))
    End Sub

    ' The listing filters by wildcards, formats sizes, shows the folder as text, and its links carry
    ' paths URL-encoded with '+' for spaces, which the subfolder's listing and the download decode.
    <Fact> Public Sub ListingLinksDownloadTheFiles()
        ' The '&', '<' and '>' in the folder name test both the URL encoding of the query and the
        ' HTML encoding of the heading. The '#' in "sub #1" would start a fragment if a link left
        ' it unencoded.
        Dim Dir As String = Path.Combine(Svc.Dir, "lst & <b>")
        Directory.CreateDirectory(Path.Combine(Dir, "sub #1"))
        ' 1536 bytes is 1.5 times 1024, which the listing shows as "1.5 Kb".
        File.WriteAllText(Path.Combine(Dir, "a b.txt"), New String("x"c, 1536))
        File.WriteAllText(Path.Combine(Dir, "c.log"), "c")
        Dim Html As String = Svc.GetText("/list?Dir=" & HttpUtility.UrlEncode(Dir) & "&Flt=*.txt")
        Assert.Contains("Contenido de " & HttpUtility.HtmlEncode(Dir) & "</h4>", Html)
        ' Only one subfolder exists, and the next assertion requires that the first list link
        ' opens its listing.
        Dim Sub1 As String = Regex.Match(Html, "href='([^']*list\?Dir[^']*)'").Groups(1).Value
        Assert.Contains("Contenido de " & HttpUtility.HtmlEncode(Path.Combine(Dir, "sub #1")) & "</h4>", Svc.Http.GetStringAsync(Sub1).Result)
        Assert.Contains("1.5 Kb", Html)
        ' c.log does not match the *.txt filter, so it must be absent.
        Assert.DoesNotContain("c.log", Html)
        Dim Lnk As String = Regex.Match(Html, "href='([^']*archobt[^']*)'").Groups(1).Value
        Assert.Contains("a+b.txt", Lnk)
        Dim Rsp As HttpResponseMessage = Svc.Http.GetAsync(Lnk).Result
        ' GetValues returns a sequence, so the values are joined. The '+' in the link comes back
        ' as a space in the file name.
        Assert.Equal("attachment; filename=a b.txt", String.Join("", Rsp.Content.Headers.GetValues("Content-disposition")))
        Assert.Equal(1536, Rsp.Content.ReadAsByteArrayAsync().Result.Length)
    End Sub

    <Fact> Public Sub MissingFileAnswers404()
        ' %2F and %20 decode to "/no existe.txt", which the message quotes as received.
        Dim Rsp As HttpResponseMessage = Svc.Http.GetAsync(Svc.Url("/archobt?Arch=%2Fno%20existe.txt")).Result
        Assert.Equal(HttpStatusCode.NotFound, Rsp.StatusCode)
        Assert.Equal("Archivo '/no existe.txt' no encontrado.", Rsp.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact> Public Sub MissingParameterAnswersTheError()
        Assert.Contains("'Arch'", Svc.GetText("/archobt"))
        Assert.Contains("'Dir'", Svc.GetText("/list"))
    End Sub

    <Fact> Public Sub ConnectionStringBothWays()
        ' Empty user and password give SSPI integrated security. Otherwise User Id and Password
        ' are used. Timeout=30 is added in both cases.
        Assert.Equal("Data Source=srv;Initial Catalog=db;Integrated Security=SSPI;Timeout=30;", SQL.CnxStr_Obt(New CnxStrIfo("srv", "db", "", "")))
        Assert.Equal("Data Source=srv;Initial Catalog=db;User Id=usr;Password=psw;Timeout=30;", SQL.CnxStr_Obt(New CnxStrIfo("srv", "db", "usr", "psw")))
    End Sub

End Class

Public Class SvcStartStopTests

    <Fact> Public Sub StartsOnConfiguredPortAndStopsOnSigterm()
        ' This host is built here rather than shared, so stopping it cannot affect the fixture
        ' tests. Using disposes it after Stop.
        Using Svc As New SvcHost()
            Assert.True(SvcHost.Answers(Svc.Port, True))
            Svc.Stop()
            Assert.False(File.Exists(Svc.LockFile))
            Assert.False(SvcHost.Answers(Svc.Port, False))
        End Using
    End Sub

End Class
