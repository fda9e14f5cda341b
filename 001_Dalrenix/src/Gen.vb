Imports System.Net
Imports System.Web

Public Class Gen

#Region "Funciones"
    'Devuelve las direcciones IP de este equipo
    Public Shared Function LocalHostIPs_Obt() As List(Of IPAddress)
        Return New List(Of IPAddress)(Dns.GetHostAddresses(Dns.GetHostName()))
    End Function

    'Devuelve la ruta de la Url, lo que está antes del ?
    Public Shared Function Pth_Obt(ByVal Url As String) As String
        Return Url.Split("?"c)(0)
    End Function

    'Devuelve el QueryString, lo que está después del ?, o vacío si no hay
    Public Shared Function QryStr_Obt(ByVal Url As String) As String
        Dim Pos As Integer = Url.IndexOf("?"c)
        If Pos < 0 Then Return ""
        Return Url.Substring(Pos + 1)
    End Function

    'Devuelve el tipo de contenido sin sus parámetros (lo que está antes del ;)
    Public Shared Function ContentType_Obt(ByVal ContentType As String) As String
        If ContentType Is Nothing Then Return ""
        Return ContentType.Split(";"c)(0).Trim()
    End Function

    'Convierte "a=1&b=2" en un diccionario, con los valores decodificados
    Public Shared Function DicPmt_Obt(ByVal Txt As String) As Dictionary(Of String, String)
        Dim Dic As New Dictionary(Of String, String)
        For Each Par As String In Txt.Split("&"c)
            If Par = "" Then Continue For
            Dim Pos As Integer = Par.IndexOf("="c)
            If Pos < 0 Then
                Dic(HttpUtility.UrlDecode(Par)) = ""
            Else
                Dic(HttpUtility.UrlDecode(Par.Substring(0, Pos))) = HttpUtility.UrlDecode(Par.Substring(Pos + 1))
            End If
        Next
        Return Dic
    End Function

    'Devuelve el texto a la derecha del último caracter Chr
    Public Shared Function DerDe(ByVal Txt As String, ByVal Chr As Char) As String
        Return Txt.Substring(Txt.LastIndexOf(Chr) + 1)
    End Function
#End Region

End Class
