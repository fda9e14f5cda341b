''' <summary>
''' A Windows Forms window that starts and stops the Windows service named STLWinSvc, shows its
''' state in the window and a notification-area icon, and edits a port and an auto-start flag stored
''' in CFG.xml beside the executable. The constructor loads the configuration, binds one
''' ServiceController, shows the tray icon and lists the host's IPv4 addresses, and Load then copies
''' the configuration into the controls. Toolbar, menu and tray commands share Svc_Ini and Svc_Det,
''' which poll the controller and then call Scr_Mdo to set buttons, menus and icons from the current
''' status. When the user closes the window it hides to the tray instead, and the exit items remove
''' the icon and end the application.
''' </summary>
Public Class STL_WinSvcCtl
    Private Const _NOMSTL As String = "STLWinSvc"
    Private _Cfg As New CFG
    Private _NomRutApp As String         ' Ruta de la aplicación
    Private _NomArchCfg As String        ' Nombre del archivo de la configuración
    Private _STLSvc As System.ServiceProcess.ServiceController
    Private _StSTLSvc As System.ServiceProcess.ServiceControllerStatus
    Private WithEvents _Tray As New NotifyIcon
    Public Sub New()
        ' Llamada necesaria para el Diseñador de Windows Forms
        InitializeComponent()

        ' Añadir cualquier inicialización tras la llamada a InitializeComponent().
        _NomRutApp = My.Application.Info.DirectoryPath
        _NomArchCfg = IO.Path.Combine(_NomRutApp, "CFG.xml")
        _Cfg = New CFG()
        ' Dz returns the configuration read from the file, and that result replaces _Cfg. The
        ' instance created just above only serves as the object Dz is called on.
        _Cfg = _Cfg.Dz(_NomArchCfg)
        _STLSvc = New System.ServiceProcess.ServiceController(_NOMSTL)
        ' Tray_Set ends by calling Scr_Mdo, so the status icon can replace the generic one before
        ' the form is shown.
        Tray_Set()
        txtLstIPs.Text = GetLstLocalIPAddress()
    End Sub
    ''' <summary>
    ''' Rereads the file rather than using the copy already in memory, so any unsaved edits are
    ''' discarded. Setting txtPrto.Text also fires txtPrto_TextChanged, which writes the loaded
    ''' value back into _Cfg.
    ''' </summary>
    Private Sub CFG_Crg()
        _Cfg = _Cfg.Dz(_NomArchCfg)
        txtPrto.Text = _Cfg.PrtoSvcW
        chkEsAutoIni.Checked = _Cfg.EsAutoIni
    End Sub
    Private Sub Cfg_Grd()
        If (Not My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator)) Then
            MsgBox("Se requiere ejecutar el Servicio Web como Adminstrador para poder guardar los parámetros", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Guardar parámetros")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' A single handler covers the toolbar, main menu and tray menu items, so all three run the
    ''' same stop sequence.
    ''' </summary>
    Private Sub DetSvc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles toolDetSvc.Click, mnuDet.Click, ctxDet.Click
        Svc_Det()
    End Sub
    ''' <summary>
    ''' The toolbar, main menu and tray menu items share this handler and run the same start
    ''' sequence.
    ''' </summary>
    Private Sub IniSvc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctxIni.Click, toolIniSvc.Click, mnuIni.Click
        Svc_Ini()
    End Sub
    ''' <summary>
    ''' Joins the host's IPv4 addresses with ", " and skips other families such as IPv6. Dlm is
    ''' empty on the first match, so two addresses A and B give "A, B", one gives "A", and none
    ''' gives "".
    ''' </summary>
    Public Shared Function GetLstLocalIPAddress() As String
        Dim Lst As String
        Dim Ele As String
        Dim Dlm As String
        Dim HstNme As String
        Dim IPAddr As System.Net.IPAddress
        Lst = ""
        Dlm = ""
        HstNme = System.Net.Dns.GetHostName()
        For Each IPAddr In System.Net.Dns.GetHostAddresses(HstNme)
            If IPAddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                Ele = IPAddr.ToString()
                Lst = Lst & Dlm & Ele
                Dlm = ", "
            End If
        Next
        Return Lst
    End Function
    Private Sub Form_Closing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user is cancelled. Other close reasons, such as
        ' Application.Exit from Sal, close the form normally.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            WinMin()
        End If
    End Sub
    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Loads the configuration into the controls, then sets the buttons and icons from the
        ' service status.
        CFG_Crg()
        Scr_Mdo()
    End Sub
    Private Sub Rest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctxRestaurar.Click, _Tray.DoubleClick
        WinRst()
    End Sub
    Private Sub Sal()
        ' The icon is hidden before Application.Exit so it does not stay in the notification area.
        _Tray.Visible = False
        Application.Exit()
    End Sub
    Private Sub Sal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSal.Click, ctxSal.Click
        Sal()
    End Sub
    Private Sub Scr_Mdo()
        If Not _STLSvc Is Nothing Then
            With _STLSvc
                ' Statuses not listed here, such as StartPending, leave buttons and icons as they
                ' were. So does a service that is not installed, whose Status throws.
                Try
                    Select Case .Status
                        Case ServiceProcess.ServiceControllerStatus.Running
                            toolIniSvc.Enabled = False
                            toolDetSvc.Enabled = True
                            mnuIni.Enabled = False
                            mnuDet.Enabled = True
                            _Tray.Icon = My.Resources.STL_Play
                            _Tray.Text = "STL Servicio de Windows (Ejecutandose)"
                            Me.Icon = My.Resources.STL_Play
                        Case ServiceProcess.ServiceControllerStatus.Paused, ServiceProcess.ServiceControllerStatus.PausePending
                            toolIniSvc.Enabled = True
                            toolDetSvc.Enabled = False
                            mnuIni.Enabled = True
                            mnuDet.Enabled = True
                            _Tray.Icon = My.Resources.STL_Pause
                            _Tray.Text = "STL Servicio de Windows (Pausa)"
                            Me.Icon = My.Resources.STL_Pause
                        Case ServiceProcess.ServiceControllerStatus.Stopped, ServiceProcess.ServiceControllerStatus.StopPending
                            toolIniSvc.Enabled = True
                            toolDetSvc.Enabled = False
                            mnuIni.Enabled = True
                            mnuDet.Enabled = False
                            _Tray.Icon = My.Resources.STL_Stop
                            _Tray.Text = "STL Servicio de Windows (Detenido)"
                            Me.Icon = My.Resources.STL_Stop
                    End Select
                Catch ex As InvalidOperationException
                End Try
            End With
        End If
    End Sub
    Private Sub StMsg_Set(Optional ByVal Msg As String = "")
        lblMsg.Text = Msg
        ' DoEvents repaints the label while Svc_Ini and Svc_Det block the UI thread in their
        ' polling loops.
        My.Application.DoEvents()
    End Sub
    Private Sub Svc_Ini()
        ' Rta counts polls, so the trailing dots cycle: Rta 0 gives ".", 1 gives "..", 2 gives
        ' "...", and 3 gives "." again.
        Dim Rta As Integer = 0
        Try
            Cursor = Cursors.WaitCursor
            StMsg_Set("Iniciando servicio de Windows...")
            _STLSvc.Start()
            ' ServiceController caches Status, so Refresh must run after Start and on each pass or
            ' the loop keeps seeing the old value. The loop runs on the UI thread, and ends when the
            ' service falls back to Stopped.
            _STLSvc.Refresh()
            Do While _STLSvc.Status <> ServiceProcess.ServiceControllerStatus.Running
                ' Throwing here sends control to the Catch, which shows the message box and
                ' restores the cursor.
                If _STLSvc.Status = ServiceProcess.ServiceControllerStatus.Stopped Then Throw New InvalidOperationException("El Servicio de Windows se detuvo al iniciar.")
                Threading.Thread.Sleep(100)
                StMsg_Set("Iniciando servicio" & StrDup(1 + (Rta Mod 3), "."))
                Rta += 1
                _STLSvc.Refresh()
            Loop
            StMsg_Set("Servicio de Windows iniciado.")
            Scr_Mdo()
            Exit Sub
        Catch ex As Exception
            Cursor = Cursors.Default
            StMsg_Set("Error iniciado el Servicio de Windows")
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Nothing)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub Svc_Det()
        Try
            Cursor = Cursors.WaitCursor
            ' An exception from Stop goes straight to the Catch without polling. Each pass sleeps
            ' 500 ms, then refreshes the cached Status that the next check reads.
            _STLSvc.Stop()
            Do While _STLSvc.Status <> ServiceProcess.ServiceControllerStatus.Stopped
                Threading.Thread.Sleep(500)
                StMsg_Set("Deteniendo Servicio de Windows...")
                _STLSvc.Refresh()
            Loop
            StMsg_Set("Servicio de Windows Detenido.")
            Scr_Mdo()
            Exit Sub
        Catch ex As Exception
            Cursor = Cursors.Default
            StMsg_Set("Error deteniendo el Servicio de Windows")
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, Nothing)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Sets the generic icon and text first. Scr_Mdo then overwrites them for the Running, Paused
    ''' and Stopped states, so the generic ones only remain for other statuses or when Status
    ''' throws.
    ''' </summary>
    Private Sub Tray_Set()
        _Tray.Icon = My.Resources.STL
        _Tray.ContextMenuStrip = ctxTray
        _Tray.Text = " STL Win Dalrenix"
        _Tray.Visible = True
        Scr_Mdo()
    End Sub
    Private Sub WinMin()
        ' Calling Tray_Set again brings the tray icon up to date with the service state as the
        ' window hides.
        Tray_Set()
        Me.WindowState = FormWindowState.Minimized
        ' With the taskbar button removed, the tray double-click or its restore item is the way
        ' back to the window, through WinRst.
        Me.ShowInTaskbar = False
    End Sub
    Private Sub WinRst()
        Me.WindowState = FormWindowState.Normal
        Me.Visible = True
        Me.ShowInTaskbar = True
    End Sub

    Private Sub toolGrdCfg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles toolGrdCfg.Click, mnuGrdCfg.Click
        Try
            ' If no file path is set, the handler returns without saving anything.
            If IsNothing(_NomArchCfg) Then Exit Sub
            If IsNothing(_Cfg) Then _Cfg = New CFG
            _Cfg.PrtoSvcW = txtPrto.Text
            _Cfg.EsAutoIni = chkEsAutoIni.Checked()
            ' Sz writes the in-memory configuration to CFG.xml, and any exception it raises is
            ' shown in the message box below.
            _Cfg.Sz(_NomArchCfg)
            StMsg_Set("Configuración guardada")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Guardar configuración")
        End Try
    End Sub

    ''' <summary>
    ''' Edits only update _Cfg in memory. CFG.xml is written only when the configuration is saved.
    ''' </summary>
    Private Sub txtPrto_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPrto.TextChanged
        If IsNothing(_Cfg) Then Exit Sub
        ' The new text is stored without validation; it reaches the file only when Sz runs.
        _Cfg.PrtoSvcW = txtPrto.Text
        Scr_Mdo()
    End Sub

    Private Sub chkEsAutoIni_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEsAutoIni.CheckedChanged
        If IsNothing(_Cfg) Then Exit Sub
        If IsNothing(_Cfg.EsAutoIni) Then Exit Sub
        ' As with the port, the checkbox value changes _Cfg only, and Scr_Mdo merely redraws the
        ' controls from the live service status.
        _Cfg.EsAutoIni = chkEsAutoIni.Checked()
        Scr_Mdo()
    End Sub

    Private Sub toolMain_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles toolMain.ItemClicked

    End Sub
End Class
