' Builds SQL Server connection strings and writes one row per transfer job to the GE_LogSnlStl log
' table. CnxStr_Obt chooses SQL authentication or integrated security from a CnxStrIfo, and its
' output is the kind of connection string LogTbjSnlIfo_Anx expects. The log insert runs inside a
' TransactionScope, binds every column as a parameter, and reports failures through the ByRef Ierr
' argument and Logger instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports System.Transactions


Public Class SQL


#Region "Funciones"
    Public Shared Function CnxStr_Obt(ByVal CnxIfo As CnxStrIfo) As String
        ' Example: server S, database D, timeout 30 with EsWinAut False gives "Data
        ' Source=S;Initial Catalog=D;User Id=…;Password=…;Timeout=30;"; with True the credentials
        ' are replaced by Integrated Security=SSPI.
        If CnxIfo.EsWinAut = False Then
            CnxStr_Obt = String.Format("Data Source={0};Initial Catalog={1};User Id={2};Password={3};Timeout={4};", _
                                 CnxIfo.NomSrvBD, CnxIfo.NomBD, CnxIfo.UsrBd, CnxIfo.PswBD, CnxIfo.TimeOut)
        Else
            CnxStr_Obt = String.Format("Data Source={0};Initial Catalog={1};Integrated Security=SSPI;Timeout={2};", _
                                    CnxIfo.NomSrvBD, CnxIfo.NomBD, CnxIfo.TimeOut)
        End If

    End Function

#Region "Logs de la Transferencia de Archivos Lattice"
    ''' <summary>
    ''' On success Ierr is left unchanged; it is only assigned when opening the connection or
    ''' running the insert throws, so callers should check it after the call.
    ''' </summary>
    Public Shared Sub LogTbjSnlIfo_Anx(ByVal BdCtl As String, _
                                             ByVal BdPbc As String, _
                                             ByVal BdScp As String, _
                                             ByVal Mns As String, _
                                             ByVal StFinTbjSnl As Glb.wenStFinTbjSnl_Enum, _
                                             ByVal StmFin As Date, _
                                             ByVal StmIni As Date, _
                                             ByVal TipPbc As Glb.wenTipPbc_Enum, _
                                             ByVal TipTbjSnl As Glb.wenTipTbjSnl_Enum, _
                                             ByVal CnxStr As String, _
                                             ByRef Ierr As Exception)
        'Esta funcion inserta cada Archivo de Transferencia que
        'va siendo procesada por el ejecutable


        Dim SntArm As XElement = New XElement("SQL")

        'Si se trata de insertar o de modificar el registro
        Dim EscInsUpd As Integer = Nothing
        'Si es uno se inserta, si es cero se modifica.

        'No insertamos o modificamos esta variable por que le deja el
        'trabajo a la base de datos

        With SntArm
            ' StmMdf comes from the server's GetDate() rather than from a parameter, so it
            ' reflects the database clock.
            .Add(vbLf & _
          "           INSERT INTO [GE_LogSnlStl]" & vbLf & _
          "           ([IdLogSnl],[BdCtl],[BdPbc],[BdScp],[CnsCre],[CnsMdf],[Mns],[StFinTbjSnl],[StmFin],[StmIni],[StmMdf],[TipPbc],[TipTbjSnl]) " & vbLf & _
          "           VALUES " & vbLf & _
          "           (@IdLogSnl, @BdCtl, @BdPbc, @BdScp, @CnsCre, @CnsMdf, @Mns, @StFinTbjSnl, @StmFin, @StmIni, GetDate(), @TipPbc, @TipTbjSnl)" & vbLf & _
          "        ")

        End With

        Dim SntLtt As String
        ' The XElement is converted to its text value, which is the SQL statement without the
        ' surrounding SQL tags.
        SntLtt = SntArm

        ' The id is bound as an empty string, and the creator and modifier columns receive -1.
        Dim IdLogSnl As String = ""
        Dim UsrCre As Integer = -1
        Dim UsrMdf As Integer = -1

        'Se empieza la conversacion con la base de datos
        Using TrnsCpo As New TransactionScope()
            Using CnxSql As New SqlConnection(CnxStr)
                Dim CmdSql As SqlCommand
                CmdSql = New SqlCommand(SntLtt, CnxSql)

                With CmdSql
                    .Parameters.AddWithValue("@IdLogSnl", IdLogSnl)
                    .Parameters.AddWithValue("@BdCtl", BdCtl)
                    .Parameters.AddWithValue("@BdPbc", BdPbc)
                    .Parameters.AddWithValue("@BdScp", BdScp)
                    .Parameters.AddWithValue("@CnsCre", UsrCre)
                    .Parameters.AddWithValue("@CnsMdf", UsrMdf)
                    ' Mns is cut to its first 200 characters: 250 characters become 200, and 50
                    ' stay 50. A Nothing message throws here, before the Try, so that error
                    ' reaches the caller instead of Ierr.
                    .Parameters.AddWithValue("@Mns", Mns.Substring(0, IIf(Mns.Length > 200, 200, Mns.Length)))
                    .Parameters.AddWithValue("@StFinTbjSnl", StFinTbjSnl)
                    .Parameters.AddWithValue("@StmFin", StmFin)
                    .Parameters.AddWithValue("@StmIni", StmIni)
                    .Parameters.AddWithValue("@TipPbc", TipPbc)
                    .Parameters.AddWithValue("@TipTbjSnl", TipTbjSnl)

                End With

                'Comienza la conversacion con la base de datos
                Try
                    CnxSql.Open()
                    CmdSql.ExecuteNonQuery()

                    ' Complete is reached only after the insert succeeds. If an exception skips
                    ' it, disposing the scope rolls the insert back.
                    TrnsCpo.Complete()

                Catch ex As Exception
                    Logger.WriteToErrorLog(ex.Message, "LogTbjTrfIfo_Anx", ex.StackTrace)
                    Ierr = ex
                Finally
                    ' Closes the connection before the transaction scope is disposed; the Using
                    ' block would also dispose it.
                    If CnxSql IsNot Nothing AndAlso CnxSql.State = ConnectionState.Open Then CnxSql.Close()
                End Try

            End Using
        End Using

    End Sub

 
#End Region

#End Region ''

End Class
