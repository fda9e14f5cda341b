Imports System.IO
Imports System.Net.Sockets
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' The SQL Server stand-in on a free port with a new SQLite file, and the service with a registry
''' that points at it.
''' </summary>
Public Class LogSnlHost
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets a new file name, so SqlSrv finds no file and creates the table from the
    ''' schema file.
    ''' </summary>
    Public ReadOnly Db As String = Path.Combine(Path.GetTempPath(), "stl-" & Guid.NewGuid().ToString("N") & ".db")
    Public ReadOnly SqlSrv As Process
    Public ReadOnly Svc As SvcHost

    Public Sub New()
        Dim Port As Integer = SvcHost.FreePort()
        Dim Src As String = AppDomain.CurrentDomain.BaseDirectory
        ' The arguments go in the order SqlSrv's Main reads them: port, SQLite file, schema file.
        SqlSrv = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}""", Path.Combine(Src, "SqlSrv.exe"), Port, Db, Path.Combine(Src, "GE_LogSnlStl.sql"))) With {.UseShellExecute = False})
        Dim Fin As Date = Now.AddSeconds(30)
        Do
            ' Polls every 200 ms until SqlSrv accepts a connection; after 30 s the filter stops
            ' matching and the SocketException fails the fixture. The probe connection closes at
            ' once, which ends that connection's thread in SqlSrv.
            Try
                Using Cli As New TcpClient("127.0.0.1", Port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < Fin
                Threading.Thread.Sleep(200)
            End Try
        Loop
        ' The server name takes the host,port form, and SvcHost writes it to the service's
        ' registry as NomSrvBd.
        Svc = New SvcHost("127.0.0.1," & Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Svc.Dispose()
        SqlSrv.Kill()
        File.Delete(Db)
    End Sub

End Class

''' <summary>
''' Both tests share one LogSnlHost and so one database; WritesTheRow reads only the first row, and
''' the failed parse in BadStmFinAnswersTheParseError is expected to write none.
''' </summary>
Public Class LogSnlTests
    Implements IClassFixture(Of LogSnlHost)

    ''' <summary>
    ''' {0} is Mns and {1} is StmFin; %20 is a URL-encoded space, so StmIni arrives as "20261215
    ''' 10:29:00 AM".
    ''' </summary>
    Private Const Qry As String = "/logsnl?BdPbc=Pbc1&BdScp=Scp1&Mns={0}&StFinTbjSnl=1&StmFin={1}&StmIni=20261215%2010:29:00%20AM&TipPbc=2"
    Private ReadOnly Host As LogSnlHost

    Public Sub New(ByVal Host As LogSnlHost)
        Me.Host = Host
    End Sub

    <Fact> Public Sub WritesTheRow()
        ' "1" is the success answer. Mns is sent with 250 characters and expected back with 200,
        ' so the stored value is cut to 200.
        Assert.Equal("1", Host.Svc.GetText(String.Format(Qry, New String("m"c, 250), "20261215%2010:30:00%20AM")))
        Using Cnx As New SqliteConnection("Data Source=" & Host.Db)
            Cnx.Open()
            Using Rdr As SqliteDataReader = New SqliteCommand("SELECT BdCtl, BdPbc, BdScp, CnsCre, Mns, StFinTbjSnl, StmFin, StmIni, TipPbc, TipTbjSnl, StmMdf FROM GE_LogSnlStl", Cnx).ExecuteReader()
                Assert.True(Rdr.Read())
                ' BdCtl is expected to equal BdPbc, CnsCre to be -1 and TipTbjSnl to be NtfStl's
                ' value 1. Dates are compared as text, since the reader may give them back as
                ' Date.
                Assert.Equal({"Pbc1", "Pbc1", "Scp1", "-1", New String("m"c, 200), "1", "2026-12-15 10:30:00", "2026-12-15 10:29:00", "2", CInt(Glb.wenTipTbjSnl_Enum.NtfStl).ToString()},
                             Enumerable.Range(0, 10).Select(Function(I) If(TypeOf Rdr(I) Is Date, CDate(Rdr(I)).ToString("yyyy-MM-dd HH:mm:ss"), Rdr(I).ToString())).ToArray())
                ' StmMdf is not in the query, so only its date is checked.
                Assert.Equal(Today, CDate(Rdr("StmMdf")).Date)
            End Using
        End Using
    End Sub

    <Fact> Public Sub BadStmFinAnswersTheParseError()
        ' "ayer" is not a date. The answer holds the DateTime parse error, and the same text
        ' appears in the ErrorLog.txt that Logger writes beside the service's executable.
        Dim Rsp As String = Host.Svc.GetText(String.Format(Qry, "x", "ayer"))
        Assert.Contains("DateTime", Rsp)
        Assert.Contains("LogSnlStlAnx - StmFin: " & Rsp.Trim(), File.ReadAllText(Path.Combine(Host.Svc.Dir, "ErrorLog.txt")))
    End Sub

End Class

Public Class LogSnlNoServerTests

    <Fact> Public Sub StoppedServerAnswersTheConnectionError()
        ' Nothing listens on a port just released by FreePort, so the service can't reach a
        ' server.
        Using Svc As New SvcHost("127.0.0.1," & SvcHost.FreePort())
            Dim Rsp As String = Svc.GetText("/logsnl?BdPbc=P&BdScp=S&Mns=x&StFinTbjSnl=1&StmFin=20261215%2010:30:00%20AM&StmIni=20261215%2010:29:00%20AM&TipPbc=2")
            Assert.NotEqual("1", Rsp)
            ' The answer may span several lines, so only its first line is looked for in the log.
            Assert.Contains("LogTbjTrfIfo_Anx: " & Rsp.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0), File.ReadAllText(Path.Combine(Svc.Dir, "ErrorLog.txt")))
        End Using
    End Sub

End Class
