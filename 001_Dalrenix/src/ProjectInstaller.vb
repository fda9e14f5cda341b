' Registers a Windows service named STLWinSvc that runs under the LocalSystem account and starts
' automatically, then launches a companion executable once installation finishes. The constructor
' calls InitializeComponent, which builds a process installer and a service installer and adds
' both to Installers, so the install run processes them together. The AfterInstall handler runs
' after that and only looks for the executable under Program Files.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Diagnostics
Imports System.IO

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de componentes necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de componentes.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.STLWinSvc_ServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller
        Me.STLWinSvc_ServiceInstaller = New System.ServiceProcess.ServiceInstaller
        '
        'STLWinSvc_ServiceProcessInstaller
        '
        Me.STLWinSvc_ServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.STLWinSvc_ServiceProcessInstaller.Password = Nothing
        Me.STLWinSvc_ServiceProcessInstaller.Username = Nothing
        '
        'STLWinSvc_ServiceInstaller
        '
        Me.STLWinSvc_ServiceInstaller.Description = "Servicio De Windows para la Transferencia de archivos de la sincronización Lattice"
        Me.STLWinSvc_ServiceInstaller.DisplayName = "Dalrenix STL WinSvc"
        Me.STLWinSvc_ServiceInstaller.ServiceName = "STLWinSvc"
        Me.STLWinSvc_ServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.STLWinSvc_ServiceProcessInstaller, Me.STLWinSvc_ServiceInstaller})

    End Sub
    Friend WithEvents STLWinSvc_ServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents STLWinSvc_ServiceInstaller As System.ServiceProcess.ServiceInstaller

    ''' <summary>
    ''' Installers must already hold both child installers before installation starts, so
    ''' InitializeComponent has to run here.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Llamada necesaria para el Diseñador de componentes.
        InitializeComponent()

    End Sub
    Private Sub ProjectInstaller_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterInstall
        ' Starts empty so the error message can still be formatted if the failure comes before
        ' filename is assigned.
        Dim filename As String = ""
        Try
            'Abre el programa de configuración
            Dim directory As String

            directory = Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "Dalrenix Informatica\STL_WinSvc")
            filename = Path.Combine(directory, "STL_WinSvcCtl.exe")
            ' If the executable is missing, nothing is started and no message is shown.
            If File.Exists(filename) = True Then
                Process.Start(filename)
            End If
        Catch ex As Exception
            ' The exception is caught here, so it does not propagate out of the AfterInstall
            ' handler; the user sees only this message box.
            MsgBox(String.Format("No se pudo iniciar {0}." & vbNewLine & "Error: {1}", filename, ex.Message), MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
