Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The control program's form, as it opens from the test's folder, where STLWinSvc.exe and CFG.xml
''' stand beside it as they do beside STL_WinSvcCtl.exe. Runs under Xvfb.
''' </summary>
Public Class CtlTests
    Implements IDisposable

    Private ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly Port As Integer = SvcHost.FreePort()

    Private Function Abrir(ByVal EsAutoIni As Boolean) As STL_WinSvcCtl
        Dim Cfg As New CFG With {.PrtoSvcW = Port.ToString(), .EsAutoIni = EsAutoIni}
        Cfg.Sz(Path.Combine(Dir, "CFG.xml"))
        Dim Frm As New STL_WinSvcCtl()
        Frm.Show()
        Application.DoEvents()
        Return Frm
    End Function

    <Fact> Public Sub OpensWithCfgAndStoppedState()
        Using Frm As STL_WinSvcCtl = Abrir(True)
            Assert.Equal(Port.ToString(), Frm.txtPrto.Text)
            Assert.True(Frm.chkEsAutoIni.Checked)
            Assert.All(Frm.txtLstIPs.Text.Split({", "}, StringSplitOptions.RemoveEmptyEntries), Sub(Ip) Assert.Equal(Sockets.AddressFamily.InterNetwork, IPAddress.Parse(Ip).AddressFamily))
            Assert.Equal({True, False, True, False}, {Frm.toolIniSvc.Enabled, Frm.toolDetSvc.Enabled, Frm.mnuIni.Enabled, Frm.mnuDet.Enabled})
        End Using
    End Sub

    <Fact> Public Sub IniciarStartsTheService()
        Using Frm As STL_WinSvcCtl = Abrir(False)
            Frm.toolIniSvc.PerformClick()
            Assert.True(SvcHost.Answers(Port, True))
            Assert.Equal({False, True, False, True}, {Frm.toolIniSvc.Enabled, Frm.toolDetSvc.Enabled, Frm.mnuIni.Enabled, Frm.mnuDet.Enabled})
        End Using
    End Sub

    <Fact> Public Sub DetenerStopsTheService()
        Using Frm As STL_WinSvcCtl = Abrir(False)
            Frm.ctxIni.PerformClick()
            Assert.True(SvcHost.Answers(Port, True))
            Frm.mnuDet.PerformClick()
            Assert.False(SvcHost.Answers(Port, False))
            Assert.Equal({True, False, True, False}, {Frm.toolIniSvc.Enabled, Frm.toolDetSvc.Enabled, Frm.mnuIni.Enabled, Frm.mnuDet.Enabled})
        End Using
    End Sub

    ' Without STLWinSvc.exe the service is not installed, and the form still opens. A service that
    ' stops while it starts (here the mono that runs it exits at once) ends Iniciar with the error,
    ' whose message box is closed as it opens. The tests run one at a time, as this one moves files.
    <Fact> Public Sub MissingOrFailingServiceIsReported()
        Dim Exe As String = Path.Combine(Dir, "STLWinSvc.exe")
        File.Move(Exe, Exe & ".bak")
        Try
            Using Frm As STL_WinSvcCtl = Abrir(False)
                Assert.Equal(Port.ToString(), Frm.txtPrto.Text)
            End Using
        Finally
            File.Move(Exe & ".bak", Exe)
        End Try
        Dim Bin As String = Directory.CreateDirectory(Path.Combine(Dir, "falla")).FullName
        Process.Start("ln", String.Format("-sf /bin/false ""{0}/mono""", Bin)).WaitForExit()
        Dim Pth As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & Pth)
        Try
            Using Frm As STL_WinSvcCtl = Abrir(False), Tmr As New Timer With {.Interval = 200}
                AddHandler Tmr.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(F) F IsNot Frm).ToList().ForEach(Sub(F) F.Close())
                Tmr.Start()
                Frm.toolIniSvc.PerformClick()
                Assert.Equal("Error iniciado el Servicio de Windows", Frm.lblMsg.Text)
            End Using
        Finally
            Environment.SetEnvironmentVariable("PATH", Pth)
        End Try
    End Sub

    <Fact> Public Sub GuardarWritesCfgXml()
        Using Frm As STL_WinSvcCtl = Abrir(False)
            Frm.txtPrto.Text = "9700"
            Frm.chkEsAutoIni.Checked = True
            Frm.toolGrdCfg.PerformClick()
            Dim Cfg As CFG = New CFG().Dz(Path.Combine(Dir, "CFG.xml"))
            Assert.Equal("9700", Cfg.PrtoSvcW)
            Assert.True(Cfg.EsAutoIni)
        End Using
    End Sub

    ' Without a window manager (Xvfb) the minimize request has no effect, so the test checks what
    ' the program itself sets.
    <Fact> Public Sub ClosingKeepsItInTheTrayUntilSalir()
        Using Frm As STL_WinSvcCtl = Abrir(False)
            Frm.Close()
            Assert.False(Frm.IsDisposed)
            Assert.False(Frm.ShowInTaskbar)
            Frm.ctxRestaurar.PerformClick()
            Assert.True(Frm.ShowInTaskbar)
            Assert.True(Frm.Visible)
            Frm.ctxSal.PerformClick()
            Application.DoEvents()
            Assert.True(Frm.IsDisposed)
        End Using
    End Sub

    ' A service left running by a failed test is stopped.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim Lock As String = Path.Combine(Dir, "STLWinSvc.lock")
        If File.Exists(Lock) Then Process.Start("kill", "-TERM " & File.ReadAllText(Lock).Trim()).WaitForExit()
    End Sub

End Class
