Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Configuración del Servidor Web, almacenada como XML.
''' </summary>
Public Class CFG

    Public Property PrtoSvcW As String
    Public Property EsAutoIni As Boolean

    'Almacena la configuración en el archivo
    Public Sub Sz(ByVal NomArch As String)
        Using fs As New FileStream(NomArch, FileMode.Create)
            Call New XmlSerializer(GetType(CFG)).Serialize(fs, Me)
        End Using
    End Sub

    'Devuelve la configuración del archivo, o una nueva si el archivo no existe
    Public Function Dz(ByVal NomArch As String) As CFG
        If Not File.Exists(NomArch) Then Return New CFG
        Using fs As New FileStream(NomArch, FileMode.Open, FileAccess.Read)
            Return CType(New XmlSerializer(GetType(CFG)).Deserialize(fs), CFG)
        End Using
    End Function

End Class
