Imports System.IO

Public Class Logger

    'Agrega una línea con fecha al registro de errores, junto al ejecutable
    Public Shared Sub WriteToErrorLog(ByVal Msg As String, ByVal Proc As String, ByVal StkTrc As String)
        Dim NomArch As String = Path.Combine(My.Application.Info.DirectoryPath, "ErrorLog.txt")
        File.AppendAllText(NomArch, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}{3}{4}{3}", Now, Proc, Msg, vbCrLf, StkTrc))
    End Sub

End Class
