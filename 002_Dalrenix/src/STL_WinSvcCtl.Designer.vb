<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class STL_WinSvcCtl
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(STL_WinSvcCtl))
        Me.chkEsAutoIni = New System.Windows.Forms.CheckBox()
        Me.txtPrto = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblLstIPs = New System.Windows.Forms.Label()
        Me.txtLstIPs = New System.Windows.Forms.TextBox()
        Me.stMain = New System.Windows.Forms.StatusStrip()
        Me.lblMsg = New System.Windows.Forms.ToolStripStatusLabel()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuArch = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuIni = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDet = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGrdCfg = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSal = New System.Windows.Forms.ToolStripMenuItem()
        Me.toolMain = New System.Windows.Forms.ToolStrip()
        Me.toolIniSvc = New System.Windows.Forms.ToolStripButton()
        Me.toolDetSvc = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.toolGrdCfg = New System.Windows.Forms.ToolStripButton()
        Me.ctxTray = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ctxIni = New System.Windows.Forms.ToolStripMenuItem()
        Me.ctxDet = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxRestaurar = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ctxSal = New System.Windows.Forms.ToolStripMenuItem()
        Me.stMain.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.toolMain.SuspendLayout()
        Me.ctxTray.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkEsAutoIni
        '
        Me.chkEsAutoIni.AutoSize = True
        Me.chkEsAutoIni.Location = New System.Drawing.Point(97, 101)
        Me.chkEsAutoIni.Name = "chkEsAutoIni"
        Me.chkEsAutoIni.Size = New System.Drawing.Size(79, 17)
        Me.chkEsAutoIni.TabIndex = 16
        Me.chkEsAutoIni.Text = "Auto Iniciar"
        Me.chkEsAutoIni.UseVisualStyleBackColor = True
        '
        'txtPrto
        '
        Me.txtPrto.Location = New System.Drawing.Point(97, 75)
        Me.txtPrto.Name = "txtPrto"
        Me.txtPrto.Size = New System.Drawing.Size(49, 20)
        Me.txtPrto.TabIndex = 15
        Me.txtPrto.Text = "8080"
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(8, 78)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(66, 13)
        Me.lblPort.TabIndex = 14
        Me.lblPort.Text = "Puerto local:"
        '
        'lblLstIPs
        '
        Me.lblLstIPs.AutoSize = True
        Me.lblLstIPs.Location = New System.Drawing.Point(9, 133)
        Me.lblLstIPs.Name = "lblLstIPs"
        Me.lblLstIPs.Size = New System.Drawing.Size(65, 13)
        Me.lblLstIPs.TabIndex = 17
        Me.lblLstIPs.Text = "Lista de IPs:"
        '
        'txtLstIPs
        '
        Me.txtLstIPs.Location = New System.Drawing.Point(97, 130)
        Me.txtLstIPs.Name = "txtLstIPs"
        Me.txtLstIPs.Size = New System.Drawing.Size(236, 20)
        Me.txtLstIPs.TabIndex = 18
        '
        'stMain
        '
        Me.stMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblMsg})
        Me.stMain.Location = New System.Drawing.Point(0, 166)
        Me.stMain.Name = "stMain"
        Me.stMain.Size = New System.Drawing.Size(345, 22)
        Me.stMain.TabIndex = 19
        Me.stMain.Text = "StatusStrip1"
        '
        'lblMsg
        '
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(330, 17)
        Me.lblMsg.Spring = True
        Me.lblMsg.Text = "..."
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuArch})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(345, 24)
        Me.mnuMain.TabIndex = 20
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuArch
        '
        Me.mnuArch.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuIni, Me.mnuDet, Me.ToolStripSeparator6, Me.mnuGrdCfg, Me.ToolStripSeparator5, Me.mnuSal})
        Me.mnuArch.Name = "mnuArch"
        Me.mnuArch.Size = New System.Drawing.Size(60, 20)
        Me.mnuArch.Text = "&Servicio"
        '
        'mnuIni
        '
        Me.mnuIni.Image = My.Resources.Resources.Play2
        Me.mnuIni.Name = "mnuIni"
        Me.mnuIni.Size = New System.Drawing.Size(193, 22)
        Me.mnuIni.Text = "&Iniciar"
        '
        'mnuDet
        '
        Me.mnuDet.Image = My.Resources.Resources.Stop2
        Me.mnuDet.Name = "mnuDet"
        Me.mnuDet.Size = New System.Drawing.Size(193, 22)
        Me.mnuDet.Text = "&Detener"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(190, 6)
        '
        'mnuGrdCfg
        '
        Me.mnuGrdCfg.Name = "mnuGrdCfg"
        Me.mnuGrdCfg.Size = New System.Drawing.Size(193, 22)
        Me.mnuGrdCfg.Text = "&Guardar configuración"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(190, 6)
        '
        'mnuSal
        '
        Me.mnuSal.Name = "mnuSal"
        Me.mnuSal.Size = New System.Drawing.Size(193, 22)
        Me.mnuSal.Text = "&Salir"
        '
        'toolMain
        '
        Me.toolMain.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.toolMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolIniSvc, Me.toolDetSvc, Me.ToolStripSeparator7, Me.toolGrdCfg})
        Me.toolMain.Location = New System.Drawing.Point(0, 24)
        Me.toolMain.MaximumSize = New System.Drawing.Size(500, 48)
        Me.toolMain.MinimumSize = New System.Drawing.Size(300, 48)
        Me.toolMain.Name = "toolMain"
        Me.toolMain.Size = New System.Drawing.Size(345, 48)
        Me.toolMain.TabIndex = 21
        Me.toolMain.Text = "toolMain"
        '
        'toolIniSvc
        '
        Me.toolIniSvc.Image = My.Resources.Resources.Play2
        Me.toolIniSvc.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolIniSvc.Name = "toolIniSvc"
        Me.toolIniSvc.Size = New System.Drawing.Size(75, 45)
        Me.toolIniSvc.Text = "&Iniciar"
        Me.toolIniSvc.ToolTipText = "Iniciar servicio transporte"
        '
        'toolDetSvc
        '
        Me.toolDetSvc.Image = My.Resources.Resources.Stop2
        Me.toolDetSvc.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolDetSvc.Name = "toolDetSvc"
        Me.toolDetSvc.Size = New System.Drawing.Size(84, 45)
        Me.toolDetSvc.Text = "&Detener"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(6, 48)
        '
        'toolGrdCfg
        '
        Me.toolGrdCfg.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.toolGrdCfg.Image = CType(resources.GetObject("toolGrdCfg.Image"), System.Drawing.Image)
        Me.toolGrdCfg.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.toolGrdCfg.Name = "toolGrdCfg"
        Me.toolGrdCfg.Size = New System.Drawing.Size(36, 45)
        Me.toolGrdCfg.Text = "Guardar configuración"
        '
        'ctxTray
        '
        Me.ctxTray.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ctxIni, Me.ctxDet, Me.ToolStripSeparator2, Me.ctxRestaurar, Me.ToolStripSeparator3, Me.ctxSal})
        Me.ctxTray.Name = "ctxTray"
        Me.ctxTray.Size = New System.Drawing.Size(124, 104)
        '
        'ctxIni
        '
        Me.ctxIni.Image = My.Resources.Resources.Play2
        Me.ctxIni.Name = "ctxIni"
        Me.ctxIni.Size = New System.Drawing.Size(123, 22)
        Me.ctxIni.Text = "&Iniciar"
        '
        'ctxDet
        '
        Me.ctxDet.Image = My.Resources.Resources.Stop2
        Me.ctxDet.Name = "ctxDet"
        Me.ctxDet.Size = New System.Drawing.Size(123, 22)
        Me.ctxDet.Text = "&Detener"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(120, 6)
        '
        'ctxRestaurar
        '
        Me.ctxRestaurar.Name = "ctxRestaurar"
        Me.ctxRestaurar.Size = New System.Drawing.Size(123, 22)
        Me.ctxRestaurar.Text = "&Restaurar"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(120, 6)
        '
        'ctxSal
        '
        Me.ctxSal.Name = "ctxSal"
        Me.ctxSal.Size = New System.Drawing.Size(123, 22)
        Me.ctxSal.Text = "&Salir"
        '
        'STL_WinSvcCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(345, 188)
        Me.Controls.Add(Me.toolMain)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.stMain)
        Me.Controls.Add(Me.txtLstIPs)
        Me.Controls.Add(Me.lblLstIPs)
        Me.Controls.Add(Me.chkEsAutoIni)
        Me.Controls.Add(Me.txtPrto)
        Me.Controls.Add(Me.lblPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "STL_WinSvcCtl"
        Me.Text = "STL Servicio de Windows"
        Me.stMain.ResumeLayout(False)
        Me.stMain.PerformLayout()
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.toolMain.ResumeLayout(False)
        Me.toolMain.PerformLayout()
        Me.ctxTray.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkEsAutoIni As System.Windows.Forms.CheckBox
    Friend WithEvents txtPrto As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents lblLstIPs As System.Windows.Forms.Label
    Friend WithEvents txtLstIPs As System.Windows.Forms.TextBox
    Friend WithEvents stMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblMsg As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuArch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuIni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuGrdCfg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolMain As System.Windows.Forms.ToolStrip
    Friend WithEvents toolIniSvc As System.Windows.Forms.ToolStripButton
    Friend WithEvents toolDetSvc As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents toolGrdCfg As System.Windows.Forms.ToolStripButton
    Friend WithEvents ctxTray As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ctxIni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ctxDet As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ctxRestaurar As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ctxSal As System.Windows.Forms.ToolStripMenuItem

End Class
