Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Drawing
Imports System.Web
Imports Dalrenix.DalrenixWebSvc
''' <summary>
''' Windows service that hosts a small HTTP server through a DalrenixWebSvc instance. WebSvc_Ini
''' loads CFG.xml, builds the listen prefix and starts the server; each request raised by
''' _ws.RequestReceived is routed by its path to the home page, to a static file under the service
''' folder, or to a command handler; OnStop calls WebSvc_Det, which stops and discards the server.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class STLWinSvc
    Inherits ServiceBase

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Holds the active configuration. CFG_Crg replaces it with the object loaded from _NomArchCFG,
    ''' Cmd_Cfg shows it, and Cmd_CfgGrd changes it in place and saves it back.
    ''' </summary>
    Private _CFG As New CFG
    Private context As HttpListenerContext
    ''' <summary>
    ''' Copied from the configuration in CFG_Crg; the configuration page reads and writes
    ''' _CFG.EsAutoIni directly.
    ''' </summary>
    Private _EsAutoIni As Boolean
    ''' <summary>
    ''' Filled in WebSvc_Ini with the local machine's IP addresses.
    ''' </summary>
    Private _LstIPs As List(Of Net.IPAddress)
    ''' <summary>
    ''' WebSvc_Ini adds the current prefix on every call, and both the constructor and OnStart call
    ''' it, so the same prefix can appear more than once.
    ''' </summary>
    Private _LstPfj As New List(Of String)
    ''' <summary>
    ''' Configuration file next to the executable; CFG_Crg reads it and Cmd_CfgGrd writes it.
    ''' </summary>
    Private _NomArchCFG As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "CFG.xml")
    ''' <summary>
    ''' Default prefix, replaced in WebSvc_Ini by one built from the configured port before _ws is
    ''' created; the '*' host accepts requests for any host name on that port.
    ''' </summary>
    Private _Pfj As String = "http://*:9595/"   'Prefijo a utilizar para iniciar el WebSvc Ej: http://localhost:9595/
    Private _Prto As String = "9595" 'Puerto a usar para iniciar el WebSvc Ej: 9595
    ''' <summary>
    ''' Root folder for static files; EsArch_Chk only serves files that resolve to a path beneath
    ''' this folder.
    ''' </summary>
    Private _SvcWPth As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on _ws_RequestReceived follows whichever instance
    ''' is assigned here, including one created again after WebSvc_Det sets it to Nothing.
    ''' </summary>
    Private WithEvents _ws As DalrenixWebSvc

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    Shared Sub Main(ByVal args() As String)
        Dim ServicesToRun() As ServiceBase

        ' Run from a console with exactly one argument, the process acts as its own installer.
        ' With any other argument it does nothing and exits; every other case hands control to the
        ' service control manager.
        If System.Environment.UserInteractive AndAlso args.Count = 1 Then
            'Si quieren instalar: ..>WinSvcSTL.exe -install
            If args(0) = "-install" Then
                ' Runs the installer classes contained in this executable, registering the
                ' service.
                ManagedInstallerClass.InstallHelper(New String() {System.Reflection.Assembly.GetExecutingAssembly().Location})
            End If

            'Si quieren desinstalar: ..>WinSvcSTL.exe -uninstall
            If args(0) = "-uninstall" Then
                ' The "/u" switch runs the same installers in uninstall mode.
                ManagedInstallerClass.InstallHelper(New String() {"/u", System.Reflection.Assembly.GetExecutingAssembly().Location})
            End If
        Else 'Si es ejecutado desde Windows
            ' More than one NT Service may run within the same process. To add
            ' another service to this process, change the following line to
            ' create a second service object. For example,
            '
            '   ServicesToRun = New ServiceBase () {New Service1, New MySecondUserService}
            '
            ServicesToRun = New ServiceBase() {New STLWinSvc}

            ' Blocks until the service stops; the service control manager calls OnStart and OnStop
            ' on the instance created above.
            ServiceBase.Run(ServicesToRun)
        End If

    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "STLWinSvc"
    End Sub
    ''' <summary>
    ''' The constructor already starts the web server, so OnStart's later call to WebSvc_Ini finds
    ''' _ws running and only reloads the configuration and adds the prefix again. On failure the
    ''' error is logged and a server left running is stopped, so a half-started listener does not
    ''' keep the port.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            WebSvc_Ini()

        Catch ex As Exception
            Logger.WriteToErrorLog(ex.Message, "New", ex.StackTrace)

            'El servicio no pudo iniciar, detengo el WebSvc si quedó corriendo
            If Not (IsNothing(_ws)) Then
                If _ws.IsRunning Then
                    WebSvc_Det()
                End If
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Standard dispose pattern; the base class is always disposed, even if disposing
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    ''' <summary>
    ''' Proceso que se encarga de seleccionar e iniciar el Servidor Web
    ''' </summary>
    Private Sub WebSvc_Ini()

        'Cargo la configuración desde el archivo
        CFG_Crg()

        ' With no configuration object or no configured port, the method returns before touching
        ' _ws, so any existing server keeps its current state.
        If IsNothing(_CFG) Then Exit Sub
        If IsNothing(_CFG.PrtoSvcW) Then Exit Sub

        'Cargo el Prefijo que voy a usar
        _Pfj = String.Format("http://*:{0}/", _CFG.PrtoSvcW)

        'Obtengo todas las IP, para chequear las HostAltNom mas adelante
        _LstIPs = Gen.LocalHostIPs_Obt()
        ' Appended on every call, without checking whether the prefix is already in the list.
        _LstPfj.Add(_Pfj)

        'Si todavía no existe el websvc, lo creo con el Prefijo
        If IsNothing(_ws) Then
            ' A new server is created only when none exists. An existing instance keeps the prefix
            ' it was built with, so a port saved through Cmd_CfgGrd applies only after WebSvc_Det
            ' clears _ws and this method runs again.
            _ws = New DalrenixWebSvc(_Pfj)
        End If

        'En el caso que tenga un Prefijo configurado, inicio el websvc
        If IsNothing(_ws) Then
            Me.Stop()
        Else
            ' Start is called only when the server is stopped, so repeated calls do not restart a
            ' running listener.
            If Not (_ws.IsRunning) Then _ws.Start()
        End If
    End Sub
    'See:https://stackoverflow.com/questions/3125472/maxrequestlength-on-iis-7-5
    Private Sub Arch_Pro(ByRef Context As HttpListenerContext, ByVal NomArch As String)

        ' Only the extension is used, and the match is case-sensitive: "logo.PNG" is not
        ' re-encoded and goes to Case Else, which streams its bytes unchanged.
        Dim fi As New FileInfo(NomArch)

        ' Set before the body is written, because the status line and headers go out with the
        ' first write to OutputStream.
        Context.Response.StatusCode = 200
        Select Case fi.Extension
            Case ".ico"
                ' Image files are decoded with GDI+ and encoded again in the same format into
                ' memory, then copied to the response. The client therefore gets re-encoded bytes,
                ' not the stored file, and no ContentType is set.
                Using bm As New Bitmap(NomArch)
                    Using ms As New MemoryStream
                        bm.Save(ms, Imaging.ImageFormat.Icon)
                        ms.WriteTo(Context.Response.OutputStream)
                    End Using
                End Using
            Case ".jpg", ".jpeg"
                Using bm As New Bitmap(NomArch)
                    Using ms As New MemoryStream
                        bm.Save(ms, Imaging.ImageFormat.Jpeg)
                        ms.WriteTo(Context.Response.OutputStream)
                    End Using
                End Using
            Case ".png"
                Using bm As New Bitmap(NomArch)
                    Using ms As New MemoryStream
                        bm.Save(ms, Imaging.ImageFormat.Png)
                        ms.WriteTo(Context.Response.OutputStream)
                    End Using
                End Using
            Case ".gif"
                Using bm As New Bitmap(NomArch)
                    Using ms As New MemoryStream
                        bm.Save(ms, Imaging.ImageFormat.Gif)
                        ms.WriteTo(Context.Response.OutputStream)
                    End Using
                End Using
            Case ".zip"
                'See: https://stackoverflow.com/questions/5243826/very-simple-http-example-using-httplistener-to-download-files
                Context.Response.ContentType = "application/octet-stream"
                ' NomArch here is the full path returned by EsArch_Chk, so the suggested download
                ' name contains the service folder path.
                Context.Response.AddHeader("Content-disposition", "attachment; filename=" & NomArch)
                Using fs As New FileStream(NomArch, FileMode.Open)
                    CopyStream(fs, Context.Response.OutputStream)
                End Using
            ' All other extensions are copied byte for byte with no ContentType header.
            Case Else
                'Esto es para enviar XML, TXT, PDF, XLS, DOC
                Using fs As New FileStream(NomArch, FileMode.Open)
                    CopyStream(fs, Context.Response.OutputStream)
                End Using
        End Select

        ' Closing the output stream ends the response; without it the client would keep waiting
        ' for more data.
        Context.Response.OutputStream.Close()

    End Sub
    ''' <summary>
    ''' Copies in 4096-byte chunks until Read returns 0. A 10,000-byte file is read as 4096, 4096
    ''' and 1808 bytes, then 0 ends the loop. Neither stream is closed here; callers close them.
    ''' </summary>
    Public Shared Sub CopyStream(ByVal inputStream As System.IO.Stream, ByRef outputStream As System.IO.Stream)
        Dim bufferSize As Integer = 4096
        Dim buffer(bufferSize - 1) As Byte
        Dim readCount As Integer
        readCount = inputStream.Read(buffer, 0, buffer.Length)

        Do While readCount > 0
            outputStream.Write(buffer, 0, readCount)
            readCount = inputStream.Read(buffer, 0, buffer.Length)
        Loop

    End Sub

    Private Sub CFG_Crg()
        ' Dz is called on the current instance, and the configuration it returns replaces _CFG
        ' completely.
        _CFG = _CFG.Dz(_NomArchCFG)
        _Prto = _CFG.PrtoSvcW
        _EsAutoIni = _CFG.EsAutoIni
    End Sub
    ''' <summary>
    ''' Builds the home page. Links are absolute and use the listener's local endpoint ("IP:port"),
    ''' so the stylesheet, icon and logo requests come back to this server. EsArch_Chk then serves
    ''' them from the Base folder under the service directory.
    ''' </summary>
    Private Sub Cmd_Home(ByRef Context As HttpListenerContext)
        Const TagImgLogo As String = "LogoImg"

        Dim sb As New StringBuilder
        Dim Link As String = "http://" & Context.Request.LocalEndPoint.ToString & "/"

        With sb
            .AppendLine("<!DOCTYPE html")
            .AppendLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")

            .AppendLine("<head>")
            .AppendLine("<title>Lattice - STL Servidor Web (WinSvc)</title>")
            .AppendLine("")
            .AppendFormat("<link rel='stylesheet' type='text/css' href='{0}Base/Base.css'>", Link)
            .AppendFormat("<link rel='icon' type='image/png' href='{0}Base/Dalrenix.png'>", Link)
            .AppendLine("</head>")

            .AppendLine("<body class='cont'>")
            .AppendLine("<span>")
            .AppendLine("<p class='Encabezado1'>")
            .AppendLine("STL Servidor Web")
            .AppendLine("</p>")
            .AppendLine("</span>")

            .AppendLine("<div style='width:100%'>")
            .AppendLine("<div class='centrado'>")
            .AppendFormat("<img id='{1}' alt='logo' src='{0}Base/Dalrenix Informatica Logo 300x85.png' width='150' height='85'/>", Link, TagImgLogo)
            .AppendLine("<br/>")

            .AppendLine("")
            .AppendFormat("{0:dd/MM/yyyy hh:mm:ss}", Now)
            .AppendLine("<br/>")
            ' Shows only the major, minor and build parts of the assembly version.
            .AppendFormat("Versión: {0}.{1}.{2}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build)
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("</body>")
            .AppendLine("</html>")
        End With


        'Envio la respuest al cliente
        RspHTTP_Escr(Context, sb.ToString)
    End Sub
    ''' <summary>
    ''' Streams a file named by the "Arch" parameter as a download. If the key is missing, the
    ''' dictionary lookup throws before the Try, and _ws_RequestReceived returns the exception
    ''' message. Dir_Pro builds its file links with a full path in this parameter.
    ''' </summary>
    Private Sub Cmd_ArchObt(ByRef Context As HttpListenerContext, PmtDic As Generic.Dictionary(Of String, String))
        Const ClaNomArch As String = "Arch"

        Dim fi As FileInfo
        Dim NomArch As String = PmtDic(ClaNomArch)

        fi = New FileInfo(NomArch)

        ' A missing file gets a 404 and a short plain-text message encoded with the system's
        ' default code page.
        If Not File.Exists(NomArch) Then
            Context.Response.StatusCode = 404
            Dim DsrErr As String = String.Format("Archivo '{0}' no encontrado.", NomArch)
            Dim outBuf() As Byte
            outBuf = System.Text.Encoding.Default.GetBytes(DsrErr)
            Context.Response.OutputStream.Write(outBuf, 0, outBuf.Length)
            Context.Response.OutputStream.Close()
            Exit Sub
        End If

        Try
            Context.Response.ContentType = "application/octet-stream"
            ' Unlike Arch_Pro, only the file name part goes in the download name.
            Context.Response.AddHeader("Content-disposition", "attachment; filename=" & fi.Name)
            ' These three headers ask HTTP/1.1 clients, HTTP/1.0 clients and proxies not to cache
            ' the file, so a repeated download always fetches the current contents.
            Context.Response.AddHeader("Cache-Control", "no-cache, no-store, must-revalidate") ' HTTP 1.1.
            Context.Response.AddHeader("Pragma", "no-cache") ' HTTP 1.0.
            Context.Response.AddHeader("Expires", "0")
            Context.Response.StatusCode = 200
            Using fs As New FileStream(NomArch, FileMode.Open)
                CopyStream(fs, Context.Response.OutputStream)
            End Using
            Context.Response.OutputStream.Close()

        Catch ex As Exception
            ' On failure the exception message becomes the HTTP status description and the stream
            ' is closed to end the response.
            Context.Response.StatusCode = 500
            Context.Response.StatusDescription = ex.Message

            Context.Response.OutputStream.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the configuration form. The field names txtPrto and chkEsAutoIni must match the keys
    ''' that Cmd_CfgGrd reads. The form posts to "CfgGrd", which reaches the "cfggrd" case because
    ''' the request path is lowercased before routing.
    ''' </summary>
    Private Sub Cmd_Cfg(ByRef Context As HttpListenerContext)
        Dim sb As New StringBuilder
        Dim Link As String = "http://" & Context.Request.LocalEndPoint.ToString & "/"
        Dim scriptUrl As String

        With sb
            .AppendLine("<!DOCTYPE html")
            .AppendLine("<html xmlns=""http://www.w3.org/1999/xhtml"">")

            .AppendLine("<head>")
            .AppendLine("<title>Lattice - Consulta de Precios</title>")
            .AppendFormat("<link rel='stylesheet' type='text/css' href='{0}Base/Base.css'>", Link)
            .AppendFormat("<link rel='icon' type='image/png' href='{0}Base/Dalrenix.png'>", Link)
            .AppendLine("</head>")

            .AppendLine("<body class='cont'>")
            scriptUrl = Link & "CfgGrd"
            .AppendLine("<span>")
            .AppendLine("<p class='Encabezado1'>")
            .AppendLine("STL Configuración Servidor Web")
            .AppendLine("</p>")
            .AppendLine("</span>")

            .AppendLine("<div style='width:100%'>")
            .AppendLine("<div class='centrado'>")
            .AppendFormat("    <form id='form1' method='POST' action='{0}'>", scriptUrl)

            .AppendLine("<h2>General</h2>")
            .AppendLine("    <table>")
            .AppendLine("        <tr>")
            .AppendLine("            <td>")
            .AppendLine("                  <span id='lblPrto'>Puerto:</span>")
            .AppendLine("            </td>")
            .AppendLine("            <td>")
            .AppendFormat("                  <input name='txtPrto' type='text' maxlength='20' id='txtPrto' value='{0}'>", _CFG.PrtoSvcW)
            .AppendLine("            </td>")
            .AppendLine("        </tr>")

            '------------------ Es AutoInicial
            .AppendLine(" <td colspan='2'>")
            ' IIf evaluates both branches and returns Object; here it only adds the "checked"
            ' attribute when auto-start is on.
            .AppendFormat("<input name='chkEsAutoIni' type='checkbox' id='chkEsAutoIni' {0}>Auto iniciar</input>", IIf(_CFG.EsAutoIni, "checked", ""))
            .AppendLine(" </td>")

            .AppendLine("        <tr>")
            .AppendLine("        </tr>")
            .AppendLine("    </table>")
            .AppendLine("<input name='CmdGrd' type='submit' value='Guardar'>")

            .AppendLine("  </form>")
            .AppendLine("</div>")
            .AppendLine("</div>")

            .AppendLine("</body>")


            .AppendLine("</html>")
        End With

        'Envio la respuest al cliente
        RspHTTP_Escr(Context, sb.ToString)
    End Sub
    ''' <summary>
    ''' Saves the posted form. A missing txtPrto throws KeyNotFoundException, and the message is
    ''' returned as the response body. The running listener is not touched, so a new port takes
    ''' effect only after the service restarts.
    ''' </summary>
    Private Sub Cmd_CfgGrd(ByRef Context As HttpListenerContext, PmtDic As Generic.Dictionary(Of String, String))

        With _CFG
            Try
                _CFG.PrtoSvcW = PmtDic("txtPrto")
                ' Browsers send a checkbox only when it is ticked, so the key's presence is what
                ' means true.
                _CFG.EsAutoIni = IIf(PmtDic.ContainsKey("chkEsAutoIni"), True, False)

                'Almaceno la CFG a almacenamiento Persistente (Archivo)
                _CFG.Sz(_NomArchCFG)

                Dim Rsp As String = "Configuración guardada."
                RspHTTP_Escr(Context, Rsp)

            Catch ex As Exception
                Dim Dsr As String = String.Format("{0}{1}", ex.Message, vbCrLf)
                RspHTTP_Escr(Context, Dsr)
            End Try
        End With

    End Sub
    ''' <summary>
    ''' Lists a directory given by the required "Dir" parameter. "Flt" is an optional file wildcard
    ''' that defaults to "*.*". With Flt=*.xml only .xml files are listed, but every subdirectory is
    ''' still shown.
    ''' </summary>
    Private Sub Cmd_List(ByRef Context As HttpListenerContext, PmtDic As Generic.Dictionary(Of String, String))
        Const ClavePmtDir As String = "Dir"
        Const ClaveFlt As String = "Flt"

        Dim sb As New StringBuilder
        Dim WildCards As String = "*.*"
        Dim Dir As String = PmtDic(ClavePmtDir)

        'Obtengo el Filtro a considerar
        If PmtDic.ContainsKey(ClaveFlt) Then
            WildCards = PmtDic(ClaveFlt)
        Else
            WildCards = "*.*"
        End If

        sb.Append(Dir_Pro(Context, Dir, WildCards))

        'Envio la respuest al cliente
        RspHTTP_Escr(Context, sb.ToString)

    End Sub

    ''' <summary>
    ''' Records an entry through SQL.LogTbjSnlIfo_Anx from request parameters. It answers "1" on
    ''' success, or the exception message on failure after logging it.
    ''' </summary>
    Private Sub Cmd_LogSnlStlAnx(ByRef Context As HttpListenerContext, PmtDic As Generic.Dictionary(Of String, String))

        Dim BdPbc As String
        Dim BdScp As String
        Dim BdStlAnx As String
        Dim Err As Exception = Nothing ' LogTbjSnlIfo_Anx. Err returned exception error
        ' Set after each successful read, so when a key is missing it names the last parameter
        ' that was read. A missing "Mns", for example, is logged as "BdScp".
        Dim IdAux As String = "" '' Aux to identify the param on Exception Handling

        Try
            ' The connection string comes from the registry values read by DatReg_CnxStrIfo_Obt.
            BdStlAnx = SQL.CnxStr_Obt(DatReg_CnxStrIfo_Obt())
            'Obtengo los Parametros
            BdPbc = PmtDic("BdPbc") : IdAux = "BdPbc"
            BdScp = PmtDic("BdScp") : IdAux = "BdScp"
            Dim Mns As String = PmtDic("Mns") : IdAux = "Mns"
            ' The text is converted implicitly to the enum, so it must hold the numeric value, not
            ' the member name.
            Dim StFinTbjSnl As Glb.wenStFinTbjSnl_Enum = PmtDic("StFinTbjSnl") : IdAux = "StFinTbjSnl"
            Dim StmFin As Date
            Dim StmFinTxt As String = PmtDic("StmFin") : IdAux = "StmFin"
            ' Needs an eight-digit year-month-day, a space, a 12-hour time with seconds and an AM
            ' or PM designator, parsed with invariant culture. Any other shape throws
            ' FormatException.
            StmFin = Date.ParseExact(StmFinTxt, "yyyyMMdd hh:mm:ss tt", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim StmIni As Date
            Dim StmIniTxt As String = PmtDic("StmIni") : IdAux = "StmIni"
            StmIni = Date.ParseExact(StmIniTxt, "yyyyMMdd hh:mm:ss tt", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Dim TipPbc As Glb.wenTipPbc_Enum = PmtDic("TipPbc") : IdAux = "TipPbc"
            SQL.LogTbjSnlIfo_Anx(BdPbc, BdPbc, BdScp, Mns, StFinTbjSnl, StmFin, StmIni, TipPbc, Glb.wenTipTbjSnl_Enum.NtfStl, BdStlAnx, Err)

            ' The routine reports failure through its Err argument instead of throwing, so the
            ' error is raised here to reach the shared Catch.
            If Not (Err Is Nothing) Then Throw Err

            'Envio la respuest al cliente
            RspHTTP_Escr(Context, 1)

        Catch ex As Exception
            Logger.WriteToErrorLog(ex.Message, "LogSnlStlAnx - " & IdAux, ex.StackTrace)

            Dim Dsr As String = String.Format("{0}{1}", ex.Message, vbCrLf)
            RspHTTP_Escr(Context, Dsr)

        End Try
    End Sub
    ''' <summary>
    ''' Reads the database name, server, user and password from the registry; user and password are
    ''' decrypted only when they are not blank. If any step throws, the error is logged and the
    ''' values read so far are returned, with the rest left as empty strings. Note the constructor
    ''' order: server first, then database.
    ''' </summary>
    Public Shared Function DatReg_CnxStrIfo_Obt() As CnxStrIfo

        '******************************************************************
        'Desc: Routine that Extract the DataBase parameters from registry
        'Parms: Database Name, Server Name, User, Password
        'Return: Database Name, Server Name, User, Password
        'Mod: 09/06/2016
        '******************************************************************

        'Declaración de Variables
        Dim NomBdSvc As String = ""
        Dim NomSrvBd As String = ""
        Dim UsrBd As String = ""
        Dim PswBd As String = ""

        Try
            'Extraigo del Registro los parametros de conexión por defecto
            'Capturo el nombre de la Base de Datos
            NomBdSvc = Reg.RegKey_Obt("NomBd", "")

            ' Capturo el nombre del servidor de Base de Datos
            NomSrvBd = Reg.RegKey_Obt("NomSrvBd", "")

            ' Capturo el Usuario
            UsrBd = Reg.RegKey_Obt("UsrBd", "")
            If Trim(UsrBd) <> "" Then
                UsrBd = Encrypt.GE_Encrypt.Decrypt_Txt(UsrBd)
            End If

            ' Capturo El Password
            PswBd = Reg.RegKey_Obt("PswBd", "")
            If Trim(PswBd) <> "" Then
                PswBd = Encrypt.GE_Encrypt.Decrypt_Txt(PswBd)
            End If

        Catch ex As Exception
            Logger.WriteToErrorLog(ex.Message, "DatRegPbc_Obt", ex.StackTrace)
        End Try

        'Retorno los datos del Registro
        Return New CnxStrIfo(NomSrvBd, NomBdSvc, UsrBd, PswBd)

    End Function

    ''' <summary>
    ''' Builds an HTML listing of subdirectories followed by files matching WildCards, top level
    ''' only. Links are absolute, built from the request's Host header (HTML-encoded), and lead back
    ''' to the "list" and "archobt" commands. An empty Host gives relative links.
    ''' </summary>
    Private Function Dir_Pro(ByRef context As HttpListenerContext, PthDir As String, WildCards As String) As Object
        Dim Link As String
        Dim DirLst As String
        Dim host As String

        Dim sb As New StringBuilder
        DirLst = PthDir

        host = context.Request.Headers.GetValues("Host")(0)

        If Not (String.IsNullOrEmpty(host)) Then
            Link = String.Format("http://{0}", HttpUtility.HtmlEncode(host))
        Else
            Link = ""
        End If

        With sb
            .AppendLine("<!DOCTYPE html>")
            .AppendLine("<html>")

            .AppendLine("<head>")
            .AppendFormat("<link rel='stylesheet' type='text/css' href='{0}/Base/Base.css'>", Link)
            .AppendFormat("<link rel='icon' type='image/png' href='{0}/Base/Dalrenix.png'>", Link)
            .AppendLine("</head>")

            .AppendLine("  <body>")
            .AppendLine("    <div class='content'>")
            .AppendFormat("<h4><a href='{2}' class='btn btn-info'><span class='glyphicon glyphicon-home'></span></a> Contenido de {0}</h4>{1}", HttpUtility.HtmlEncode(DirLst), vbCrLf, Link)
            .AppendLine("<table class='table table-striped'>")

            .AppendLine("<tr>")
            .AppendLine("<th>&nbsp;</th><th>Nombre</th><th>Fecha</th><th>Tamaño</th><th>&nbsp;</th>")
            .AppendLine("</tr>")


            '--- Cargo SubDirectorios
            For Each SubDir As String In My.Computer.FileSystem.GetDirectories(DirLst)
                Dim DirAux As String

                .AppendLine("<tr>")
                .AppendLine("<td>")
                .AppendFormat("<img src='{0}/Base/Folder.png' alt='carpeta' height='16px' width='16px'/>", Link)
                .AppendLine("<td>")

                '7.3 Tipo
                .AppendLine("<td>")
                ' The full subdirectory path is URL-encoded into the Dir parameter so Cmd_List can
                ' open it directly; only the folder name is shown.
                DirAux = String.Format("<a href='{0}/list?Dir={1}'>{2}</a>", Link, HttpUtility.UrlEncode(SubDir), My.Computer.FileSystem.GetName(SubDir))
                .AppendLine(DirAux)
                .AppendLine("</td>")

                '7.4 Fecha
                .AppendLine("<td>")
                .AppendLine("&nbsp;")
                .AppendLine("</td>")

                '7.5 Tamaño
                .AppendLine("<td>")
                .AppendLine("&nbsp;")
                .AppendLine("</td>")

                .AppendFormat("<td align='center'><a href='{0}/list?Dir={1}' class='btn btn-primary'></a></td>{2}", Link, HttpUtility.UrlEncode(SubDir), vbCrLf)
                .AppendLine("  </td>")

                .AppendLine("</tr>")
            Next

            '--- Cargo Archivos (Coinciden con las WildCards)
            For Each ArchEncontrado As String In My.Computer.FileSystem.GetFiles(DirLst, FileIO.SearchOption.SearchTopLevelOnly, WildCards)
                Dim ext As String
                Dim NomArchAux As String
                Dim InfArchAux As FileInfo

                ext = Gen.DerDe(ArchEncontrado, Chr(46)).ToLower
                NomArchAux = My.Computer.FileSystem.GetName(ArchEncontrado)
                InfArchAux = My.Computer.FileSystem.GetFileInfo(ArchEncontrado)

                .AppendLine("<tr>")

                '7.1 Imagen
                .AppendLine("<td>")

                .AppendFormat("<img src='{0}/Base/Document.png' alt='archivo' height='16px' width='16px' />", Link)

                '7.3 Tipo
                .AppendLine("<td>")
                ' The link carries PthDir combined with the file name, URL-encoded, so Cmd_ArchObt
                ' receives a full path.
                .AppendFormat("<td><a href='{0}/archobt?Arch={1}'>{2}</a></td>{3}", Link, HttpUtility.UrlEncode(Path.Combine(PthDir, NomArchAux)), NomArchAux, vbCrLf)

                '7.4 Fecha
                .AppendFormat("<td class='der'>{1}</td>{0}", vbCrLf, InfArchAux.CreationTime)

                '7.5 Tamaño
                .AppendFormat("<td class='der'>{1}</td>{0}", vbCrLf, TamArch_Edt(InfArchAux.Length))

                '7.6 Operaciones
                .AppendLine("<td>&nbsp;</td>")

                .AppendLine("</tr>")

            Next

            .AppendLine("</table>")

            .AppendLine("    </div>")
            .AppendLine("  </body>")
            .AppendLine("</html>")
        End With

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Maps a request path to a file under _SvcWPth. The path is URL-decoded, both slash kinds
    ''' become the platform separator, and one leading separator is removed. GetFullPath then
    ''' resolves ".." segments. "/base/base.css" becomes "&lt;service dir&gt;\base\base.css" and is
    ''' accepted if it exists; "/../x.txt" resolves outside the folder and is rejected. The caller
    ''' lowercases the path, which still matches on the case-insensitive Windows file system.
    ''' </summary>
    Private Function EsArch_Chk(Pth As String, ByRef NomArch As String) As Boolean
        Dim UrlDecode As String = HttpUtility.UrlDecode(Pth).Replace("\", "/").Replace("/", Path.DirectorySeparatorChar)

        If UrlDecode.IndexOf(Path.DirectorySeparatorChar) = 0 Then
            UrlDecode = UrlDecode.Substring(1)
        End If

        'Solo se sirven archivos dentro de la carpeta del servicio
        Dim PthArch As String = Path.GetFullPath(Path.Combine(_SvcWPth, UrlDecode))

        ' Appending the separator stops a sibling folder whose name starts with the service
        ' folder's name from passing the prefix test.
        If PthArch.StartsWith(_SvcWPth & Path.DirectorySeparatorChar) AndAlso File.Exists(PthArch) Then
            NomArch = PthArch
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The Boolean is converted implicitly to its text, so the "stsobt" command answers with the
    ''' body "True".
    ''' </summary>
    Private Sub RspHTTP_Escr(ByRef context As HttpListenerContext, ByVal EsOk As Boolean)
        Try
            Dim outBuf() As Byte
            outBuf = System.Text.Encoding.Default.GetBytes(EsOk)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Write(outBuf, 0, outBuf.Length)
            context.Response.OutputStream.Close()
        Catch ex As Exception
            ' Even when writing fails, the stream is closed so the connection is released.
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Close()
        End Try

    End Sub
    ''' <summary>
    ''' The integer is sent as its decimal text; Cmd_LogSnlStlAnx uses this to answer "1".
    ''' </summary>
    Private Sub RspHTTP_Escr(ByRef context As HttpListenerContext, Rsp As Integer)
        Try
            Dim outBuf() As Byte
            outBuf = System.Text.Encoding.Default.GetBytes(Rsp)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Write(outBuf, 0, outBuf.Length)
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Text is encoded with the system's default code page and no ContentType is set.
    ''' </summary>
    Private Sub RspHTTP_Escr(ByRef context As HttpListenerContext, ByVal Txt As String)
        Try
            Dim outBuf() As Byte
            outBuf = System.Text.Encoding.Default.GetBytes(Txt)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Write(outBuf, 0, outBuf.Length)
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Writes the bytes unchanged and closes the stream.
    ''' </summary>
    Private Sub RspHTTP_Escr(ByRef context As HttpListenerContext, ByVal BytArr() As Byte)
        Try
            context.Response.OutputStream.Write(BytArr, 0, BytArr.Length)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Close()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            context.Response.StatusCode = 200
            context.Response.OutputStream.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Formats a byte count, taking the first matching case. 1024 gives "1,024 Bytes". 1536 is 1.5
    ''' KB, giving "1.5 Kb". 1048576 still matches the Kb case, giving "1,024.0 Kb". Zero formats to
    ''' an empty number followed by " Bytes". Values above 1099511627776 fall through to the plain
    ''' byte form.
    ''' </summary>
    Public Function TamArch_Edt(ByVal TamBytes As Long) As String
        'Fecha: 03/06/2011
        'Descr: Rutina que formatea el tamaño del archivo, en bytes, kb, mb, gb
        'Parms: Tamaño en bytes
        'Return: Tamaño formateado

        Select Case TamBytes
            Case Is <= 1024
                Return String.Format("{0:#,###} Bytes", TamBytes)

            Case 1024 To 1048576
                Return String.Format("{0:#,###.0} Kb", TamBytes / 1024)

            Case 1048576 To 1073741824
                Return String.Format("{0:#,###.0} Mb", TamBytes / 1048576)

            Case 1073741824 To 1099511627776
                Return String.Format("{0:#,###.0} Gb", TamBytes / 1073741824)

            Case Else
                Return String.Format("{0:#,###} Bytes", TamBytes)

        End Select
    End Function

    ''' <summary>
    ''' Routes each request. Parameters come from the body for POST or from the query string for
    ''' GET. The path "/" gets the home page; a path resolving to a file under the service folder is
    ''' served as a file. Otherwise each segment of the path is compared with the command names in
    ''' order, and the first match handles the request. Any exception is returned as text with
    ''' status 200.
    ''' </summary>
    Private Sub _ws_RequestReceived(sender As Object, context As HttpListenerContext) Handles _ws.RequestReceived
        Dim EsResPro As Boolean = False
        Dim PmtDic As New Generic.Dictionary(Of String, String)
        Dim Pth As String

        'Cargo los Parámetros de la Consulta
        Dim Qry As String
        Dim QryStr As String = ""
        Dim Req As HttpListenerRequest
        Dim Url As String
        Try
            Req = context.Request
            Url = Req.RawUrl

            'Obtengo la ruta y el tipo de contenido del requerimiento
            Pth = Gen.Pth_Obt(Url).ToLower
            Qry = Gen.ContentType_Obt(context.Request.ContentType)

            'Del requerimiento, Separo QueryString si es GET, Si es POST form, o si es POST XML
            If context.Request.HttpMethod = "POST" Then
                Using teoStrm = New StreamReader(context.Request.InputStream, context.Request.ContentEncoding)
                    ' An XML body is read but not kept, and a multipart body is not read, so both
                    ' reach the commands with an empty parameter dictionary.
                    Select Case Qry
                        Case "text/xml"
                            Dim Xml As String
                            Xml = teoStrm.ReadToEnd
                        Case "multipart/form-data"

                        Case Else
                            '--- A Tomar por Defecto que son parameters
                            Dim Prm As String = teoStrm.ReadToEnd
                            PmtDic = Gen.DicPmt_Obt(Prm)

                    End Select
                End Using

            ElseIf context.Request.HttpMethod = "GET" Then
                'Paso 1: Obtengo el Querystring
                QryStr = Gen.QryStr_Obt(Url)
                'Paso 2 Obtengo los parametros de la Url (Los que vienen despues del ?)
                PmtDic = Gen.DicPmt_Obt(QryStr)

            End If

            'Opcions
            '-- Raíz HOME (Menú)
            If Pth = "/" Then
                Cmd_Home(context)
                EsResPro = True
                Exit Sub
            End If

            '--- Pide un Archivo?
            Dim NomArch As String = ""
            ' Checked before the commands, so a file in the service folder named like a command is
            ' served as that file instead.
            If EsArch_Chk(Pth, NomArch) Then
                'Servicio de Archivo Solicitado
                Arch_Pro(context, NomArch)
                Exit Sub
            End If

            ' "/list" splits into "" and "list"; the empty segment matches nothing and "list" runs
            ' Cmd_List. A command segment further down the path, such as "/x/cfg", is also found.
            For Each Op As String In Pth.Split("/")
                Select Case Op
                    Case "archobt"
                        Cmd_ArchObt(context, PmtDic)
                        EsResPro = True

                    Case "cfg"
                        Cmd_Cfg(context)
                        EsResPro = True

                    Case "cfggrd"
                        Cmd_CfgGrd(context, PmtDic)
                        EsResPro = True

                    Case "list"
                        Cmd_List(context, PmtDic)
                        EsResPro = True

                    Case "logsnl"
                        Cmd_LogSnlStlAnx(context, PmtDic)
                        EsResPro = True

                    Case "stsobt"
                        RspHTTP_Escr(context, True)
                        EsResPro = True

                End Select

                ' Only the first matching segment is handled, so one request never runs two
                ' commands or writes the response twice.
                If EsResPro Then Exit For

            Next

            'Ni archivo ni comando: respondo 404 para no dejar la conexión abierta
            If Not EsResPro Then
                ' Closing the stream after setting 404 sends an empty not-found response instead
                ' of leaving the client waiting.
                context.Response.StatusCode = 404
                context.Response.OutputStream.Close()
            End If

        Catch Ex As Exception
            Dim Dsr As String = String.Format("{0}{1}", Ex.Message, vbCrLf)
            RspHTTP_Escr(context, Dsr)

        End Try

    End Sub

    ''' <summary>
    ''' Stops the server if it is running and always clears _ws, so the next WebSvc_Ini builds a new
    ''' instance with the current prefix.
    ''' </summary>
    Private Sub WebSvc_Det()
        If Not (IsNothing(_ws)) Then
            If _ws.IsRunning Then
                _ws.Stop()
            End If
        End If
        _ws = Nothing
    End Sub


    ''' <summary>
    ''' Starts the server if the constructor did not. Failures are logged and a running listener is
    ''' stopped, as in the constructor.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Try
            WebSvc_Ini()
        Catch ex As Exception
            Logger.WriteToErrorLog(ex.Message, "OnStart", ex.StackTrace)

            'El servicio no pudo iniciar, detengo el WebSvc si quedó corriendo
            If Not (IsNothing(_ws)) Then
                If _ws.IsRunning Then
                    WebSvc_Det()
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Releases the listener so the port is free when the service next starts.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WebSvc_Det()
    End Sub
End Class
