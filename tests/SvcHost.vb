Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets

''' <summary>
''' Runs STLWinSvc.exe under mono-service from a folder of its own, with a CFG.xml on a free port.
''' </summary>
Public Class SvcHost
    Implements IDisposable

    ''' <summary>
    ''' Each host has its own folder, holding the executable, base files, CFG.xml, registry, lock
    ''' file and ErrorLog.txt; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "stl-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}

    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free port. It is read and then released, so the caller
    ''' can bind it.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Lsn As New TcpListener(IPAddress.Loopback, 0)
        Lsn.Start()
        FreePort = CType(Lsn.LocalEndpoint, IPEndPoint).Port
        Lsn.Stop()
    End Function

    ' With NomSrvBd, the service's registry (Mono's, in a folder of its own) holds the connection
    ' data for that server, with user and password in Base64 as the Encrypt stand-in reads them.
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' With Nothing no registry is written.
    ''' </summary>
    Friend Sub New(ByVal NomSrvBd As String)
        Port = FreePort()
        If NomSrvBd IsNot Nothing Then
            Dim Clv As String = Path.Combine(Dir, "registry", "LocalMachine", "software", "evrelix", "lattice pro")
            Directory.CreateDirectory(Clv)
            Dim Vlrs As New XElement("values")
            For Each Par As String() In {({"NomSrvBd", NomSrvBd}), ({"NomBd", "Lattice"}), ({"UsrBd", "c3Rs"}), ({"PswBd", "Y2xhdmU="})}
                Vlrs.Add(New XElement("value", New XAttribute("name", Par(0)), New XAttribute("type", "string"), Par(1)))
            Next
            Vlrs.Save(Path.Combine(Clv, "values.xml"))
        End If
        Dim Src As String = AppDomain.CurrentDomain.BaseDirectory
        ' GetFiles lists only the top level of base, so only its files are copied and not its
        ' subfolders.
        Directory.CreateDirectory(Path.Combine(Dir, "base"))
        File.Copy(Path.Combine(Src, "STLWinSvc.exe"), Path.Combine(Dir, "STLWinSvc.exe"))
        For Each Arch As String In Directory.GetFiles(Path.Combine(Src, "base"))
            File.Copy(Arch, Path.Combine(Dir, "base", Path.GetFileName(Arch)))
        Next
        ' Only the port is set, so EsAutoIni keeps its default of False.
        Dim Cfg As New CFG With {.PrtoSvcW = Port.ToString()}
        Cfg.Sz(Path.Combine(Dir, "CFG.xml"))
        Start()
    End Sub

    Public ReadOnly Property LockFile As String
        Get
            Return Path.Combine(Dir, "stl.lock")
        End Get
    End Property

    Public Sub Start()
        ' The -l lock file receives the service's process id, which Stop reads.
        Dim Psi As New ProcessStartInfo("mono-service", String.Format("-l:""{0}"" ""{1}""", LockFile, Path.Combine(Dir, "STLWinSvc.exe"))) With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets Mono resolve paths whatever their case and separators;
        ' MONO_REGISTRY_PATH points Mono's registry at the folder the constructor filled.
        Psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        ' mono-service detaches the service, so this waits only for the launcher; whether the
        ' service serves is then polled.
        Process.Start(Psi).WaitForExit()
        If Not Answers(Port, True) Then Throw New TimeoutException("STLWinSvc did not answer on port " & Port)
    End Sub

    ' Whether a service answers /stsobt on the port, waiting a while for the answer that is expected.
    Public Shared Function Answers(ByVal Port As Integer, ByVal Esperado As Boolean) As Boolean
        ' Any exception counts as False. The loop ends as soon as the result equals Esperado, or
        ' after 30 s, and then returns the last result even if it is not the expected one.
        ' Answers(p, False) after a stop returns False on the first refused request.
        Dim Fin As Date = Now.AddSeconds(30)
        Using Http As New HttpClient
            Do
                Try
                    Answers = Http.GetStringAsync(String.Format("http://127.0.0.1:{0}/stsobt", Port)).Result = "True"
                Catch ex As Exception
                    Answers = False
                End Try
                If Answers = Esperado OrElse Now > Fin Then Exit Function
                Threading.Thread.Sleep(200)
            Loop
        End Using
    End Function

    Public Sub [Stop]()
        ' No lock file means no running service.
        If Not File.Exists(LockFile) Then Exit Sub
        Process.Start("kill", "-TERM " & File.ReadAllText(LockFile).Trim()).WaitForExit()
        ' The lock file is removed when the service exits, so its absence (waited for up to 20 s)
        ' marks the stop.
        Dim Fin As Date = Now.AddSeconds(20)
        Do While File.Exists(LockFile) AndAlso Now < Fin
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Public Function Url(ByVal Pth As String) As String
        Return String.Format("http://127.0.0.1:{0}{1}", Port, Pth)
    End Function

    Public Function GetText(ByVal Pth As String) As String
        ' Blocks on the shared client, with its 60 s timeout.
        Return Http.GetStringAsync(Url(Pth)).Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before its folder is deleted.
        [Stop]()
        Http.Dispose()
        Directory.Delete(Dir, True)
    End Sub

End Class
