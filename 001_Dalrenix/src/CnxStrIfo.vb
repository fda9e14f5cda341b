''' <summary>
''' Datos de la conexión a la base de datos. Sin usuario se usa la autenticación de Windows.
''' </summary>
Public Class CnxStrIfo

    Public Property NomSrvBD As String
    Public Property NomBD As String
    Public Property UsrBd As String
    Public Property PswBD As String
    Public Property TimeOut As Integer = 30

    Public Sub New(ByVal NomSrvBD As String, ByVal NomBD As String, ByVal UsrBd As String, ByVal PswBD As String)
        Me.NomSrvBD = NomSrvBD
        Me.NomBD = NomBD
        Me.UsrBd = UsrBd
        Me.PswBD = PswBD
    End Sub

    Public ReadOnly Property EsWinAut As Boolean
        Get
            Return String.IsNullOrEmpty(UsrBd)
        End Get
    End Property

End Class
