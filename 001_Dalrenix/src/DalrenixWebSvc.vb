Imports System.Net
Imports System.Threading

''' <summary>
''' Servidor Web sobre HttpListener: escucha en el prefijo y levanta RequestReceived por cada
''' requerimiento, desde un hilo de fondo, hasta que se llame a Stop.
''' </summary>
Public Class DalrenixWebSvc

    Private _Lsn As New HttpListener

    Public Event RequestReceived(ByVal sender As Object, ByVal context As HttpListenerContext)

    Public Sub New(ByVal Pfj As String)
        _Lsn.Prefixes.Add(Pfj)
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _Lsn.IsListening
        End Get
    End Property

    Public Sub Start()
        _Lsn.Start()
        Dim Hlo As New Thread(AddressOf Req_Esc)
        Hlo.IsBackground = True
        Hlo.Start()
    End Sub

    Public Sub [Stop]()
        _Lsn.Stop()
    End Sub

    Private Sub Req_Esc()
        Do While _Lsn.IsListening
            Dim Ctx As HttpListenerContext
            Try
                Ctx = _Lsn.GetContext()
            Catch ex As HttpListenerException
                Exit Do
            Catch ex As ObjectDisposedException
                Exit Do
            End Try
            Try
                RaiseEvent RequestReceived(Me, Ctx)
            Catch ex As Exception
                Logger.WriteToErrorLog(ex.Message, "RequestReceived", ex.StackTrace)
            End Try
        Loop
    End Sub

End Class
