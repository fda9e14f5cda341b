' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1 and speaks only the part
' of TDS 7.4 that SqlClient sends for STLWinSvc's sync log: PRELOGIN, LOGIN7 (it holds no users and
' accepts any login) and sp_executesql RPCs with NVARCHAR, INT and DATETIME parameters, which it
' runs on a SQLite file. A new SQLite file gets its table from the schema file.
' Usage: mono SqlSrv.exe <port> <SQLite file> <schema file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Module SqlSrv

    Private CnxStr As String

    Sub Main(ByVal args() As String)
        Dim EsNvo As Boolean = Not File.Exists(args(1))
        CnxStr = "Data Source=" & args(1)
        SqliteFunction.RegisterFunction(GetType(GetDateFn))
        If EsNvo Then Ejecutar(File.ReadAllText(args(2)), New List(Of SqliteParameter))
        Dim Lsn As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Lsn.Start()
        Console.WriteLine("SqlSrv listening on 127.0.0.1:" & args(0))
        Do
            Dim Cli As TcpClient = Lsn.AcceptTcpClient()
            Dim Hlo As New Thread(Sub() Atender(Cli))
            Hlo.IsBackground = True
            Hlo.Start()
        Loop
    End Sub

    Private Function Ejecutar(ByVal Snt As String, ByVal Pmts As List(Of SqliteParameter)) As Integer
        Using Cnx As New SqliteConnection(CnxStr)
            Cnx.Open()
            Using Cmd As New SqliteCommand(Snt, Cnx)
                Cmd.Parameters.AddRange(Pmts.ToArray())
                Return Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Private Sub Atender(ByVal Cli As TcpClient)
        Using Cli
            Dim Strm As NetworkStream = Cli.GetStream()
            Dim Tipo As Integer
            Dim Msj As Byte() = Leer(Strm, Tipo)
            Do While Msj IsNot Nothing
                Select Case Tipo
                    ' Any other message type, such as a SQL batch (0x01) or an attention (0x06),
                    ' gets no answer here, whereas SQL Server answers both.
                    Case &H12 : Enviar(Strm, PreLogin())
                    Case &H10 : Enviar(Strm, Login())
                    Case &H3 : Enviar(Strm, Rpc(Msj))
                End Select
                Msj = Leer(Strm, Tipo)
            Loop
        End Using
    End Sub

#Region "Paquetes"
    ' Reads one message, all its packets up to the one with status bit 1; Nothing once the client
    ' has gone.
    Private Function Leer(ByVal Strm As Stream, ByRef Tipo As Integer) As Byte()
        Dim Msj As New MemoryStream
        Do
            Dim Cab As Byte() = LeerBytes(Strm, 8)
            If Cab Is Nothing Then Return Nothing
            Tipo = Cab(0)
            Dim Dat As Byte() = LeerBytes(Strm, Cab(2) * 256 + Cab(3) - 8)
            If Dat Is Nothing Then Return Nothing
            Msj.Write(Dat, 0, Dat.Length)
            If (Cab(1) And 1) = 1 Then Return Msj.ToArray()
        Loop
    End Function

    Private Function LeerBytes(ByVal Strm As Stream, ByVal Lrg As Integer) As Byte()
        Dim Buf(Lrg - 1) As Byte
        Dim Pos As Integer = 0
        Do While Pos < Lrg
            Dim Lei As Integer = Strm.Read(Buf, Pos, Lrg - Pos)
            If Lei = 0 Then Return Nothing
            Pos += Lei
        Loop
        Return Buf
    End Function

    ' Sends a tabular result (type 4) in packets of at most 4096 bytes.
    Private Sub Enviar(ByVal Strm As Stream, ByVal Dat As Byte())
        Dim Pos As Integer = 0
        Dim Nro As Integer = 1
        Do
            Dim Lrg As Integer = Math.Min(4088, Dat.Length - Pos)
            Dim EsFin As Boolean = Pos + Lrg = Dat.Length
            Dim Cab As Byte() = {4, If(EsFin, 1, 0), (Lrg + 8) >> 8, (Lrg + 8) And 255, 0, 0, Nro And 255, 0}
            Strm.Write(Cab, 0, 8)
            Strm.Write(Dat, Pos, Lrg)
            Pos += Lrg
            Nro += 1
            If EsFin Then Exit Do
        Loop
    End Sub
#End Region

#Region "Mensajes"
    Private Function PreLogin() As Byte()
        ' VERSION, ENCRYPTION = 2 (not supported), INSTOPT, MARS
        Dim Opc As Byte() = {0, 1, 2, 4}
        Dim Vlr As Byte()() = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim Ms As New MemoryStream
        Dim Pos As Integer = Opc.Length * 5 + 1
        For i As Integer = 0 To Opc.Length - 1
            Ms.Write(New Byte() {Opc(i), Pos >> 8, Pos And 255, 0, Vlr(i).Length}, 0, 5)
            Pos += Vlr(i).Length
        Next
        Ms.WriteByte(&HFF)
        For Each V As Byte() In Vlr
            Ms.Write(V, 0, V.Length)
        Next
        Return Ms.ToArray()
    End Function

    Private Function Login() As Byte()
        Dim Ms As New MemoryStream
        Dim W As New BinaryWriter(Ms)
        ' The database ENVCHANGE always names master, whatever database the login asked for; SQL
        ' Server reports the requested database.
        Token(W, &HE3, Concat(New Byte() {1}, BVarChar("master"), BVarChar("master")))
        Token(W, &HE3, New Byte() {7, 5, &H9, &H4, &HD0, 0, &H34, 0})
        Token(W, &HE3, Concat(New Byte() {4}, BVarChar("4096"), BVarChar("4096")))
        Token(W, &HAD, Concat(New Byte() {1, &H74, 0, 0, 4}, BVarChar("SqlSrv"), New Byte() {16, 0, 0, 0}))
        Done(W, &HFD, 0, 0)
        Return Ms.ToArray()
    End Function

    ' sp_executesql: the statement, its declaration, then the named parameters.
    Private Function Rpc(ByVal Msj As Byte()) As Byte()
        Dim R As New BinaryReader(New MemoryStream(Msj), Encoding.Unicode)
        R.BaseStream.Position = R.ReadInt32()  ' ALL_HEADERS
        ' The procedure id is skipped, not checked, so every RPC is run as if it were
        ' sp_executesql, and the transaction descriptor in ALL_HEADERS is ignored.
        R.ReadBytes(6)                         ' 0xFFFF, proc id 10 (sp_executesql), option flags
        Dim Snt As String = Nothing
        Dim Pmts As New List(Of SqliteParameter)
        Dim Ms As New MemoryStream
        Dim W As New BinaryWriter(Ms)
        Try
            Dim Idx As Integer = 0
            Do While R.BaseStream.Position < R.BaseStream.Length
                Dim Nom As New String(R.ReadChars(R.ReadByte()))
                R.ReadByte()                   ' status flags
                Dim Vlr As Object = LeerVlr(R)
                If Idx = 0 Then Snt = Vlr
                If Idx > 1 Then Pmts.Add(New SqliteParameter(Nom, Vlr))
                Idx += 1
            Loop
            Done(W, &HFF, &H10, Ejecutar(Snt, Pmts))
            W.Write(CByte(&H79))
            W.Write(0)
            Done(W, &HFE, 0, 0)
        Catch ex As Exception
            Dim Txt As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            Token(W, &HAA, Concat(BitConverter.GetBytes(50000), New Byte() {1, 16}, BitConverter.GetBytes(CUShort(ex.Message.Length)), Txt, BVarChar("SqlSrv"), New Byte() {0}, BitConverter.GetBytes(1)))
            Done(W, &HFE, 2, 0)
        End Try
        Return Ms.ToArray()
    End Function

    Private Function LeerVlr(ByVal R As BinaryReader) As Object
        Dim Tipo As Byte = R.ReadByte()
        Select Case Tipo
            Case &HE7                          ' NVARCHAR
                R.ReadBytes(7)                 ' max length, collation
                Dim Lrg As UShort = R.ReadUInt16()
                If Lrg = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(R.ReadBytes(Lrg))
            Case &H26                          ' INTN
                R.ReadByte()
                Select Case R.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return R.ReadByte()
                    Case 2 : Return R.ReadInt16()
                    Case 4 : Return R.ReadInt32()
                    Case Else : Return R.ReadInt64()
                End Select
            Case &H6F                          ' DATETIMN: days since 1900-01-01, 1/300 s since midnight
                R.ReadByte()
                If R.ReadByte() = 0 Then Return DBNull.Value
                Dim Dias As Integer = R.ReadInt32()
                Return New Date(1900, 1, 1).AddDays(Dias).AddMilliseconds(R.ReadUInt32() * 10 / 3)
            Case Else
                Throw New NotSupportedException("TDS type not supported: 0x" & Tipo.ToString("X2"))
        End Select
    End Function
#End Region

#Region "Tokens"
    Private Sub Token(ByVal W As BinaryWriter, ByVal Tipo As Byte, ByVal Dat As Byte())
        W.Write(Tipo)
        W.Write(CUShort(Dat.Length))
        W.Write(Dat)
    End Sub

    Private Sub Done(ByVal W As BinaryWriter, ByVal Tipo As Byte, ByVal St As UShort, ByVal Filas As Long)
        W.Write(Tipo)
        W.Write(St)
        W.Write(CUShort(0))
        W.Write(Filas)
    End Sub

    Private Function BVarChar(ByVal Txt As String) As Byte()
        Return Concat(New Byte() {Txt.Length}, Encoding.Unicode.GetBytes(Txt))
    End Function

    Private Function Concat(ParamArray Prts As Byte()()) As Byte()
        Return Prts.SelectMany(Function(P) P).ToArray()
    End Function
#End Region

End Module

<SqliteFunction(Name:="GetDate", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class GetDateFn
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        ' Returns local time as text to the second, where SQL Server's GETDATE returns a datetime
        ' with fractions of a second.
        Return Now.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

End Class
