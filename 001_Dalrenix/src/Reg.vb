Option Explicit On

Imports Microsoft.Win32

Public Class Reg


#Region "Funciones"

#Region "Obtiene un Registro"
    Public Shared Function RegKey_Obt(ByVal ValueKey As String, Optional ByRef VlrOms As Object = "") As String

        'Devuelve el valor de la variable ValueKey del subregistro de la aplicación

        Dim RKey As Microsoft.Win32.RegistryKey

        ' The key must exist under HKLM. OpenSubKey returns Nothing otherwise, and the return line
        ' then throws.
        RKey = Registry.LocalMachine.OpenSubKey("Software\Evrelix\Lattice Pro\")

        Dim VlrClv As String

        VlrClv = ""

        ' VlrOms is returned when the value is missing, and the result is trimmed. The key is
        ' closed on the way out.
        Using RKey
            Return RKey.GetValue(ValueKey, VlrOms).ToString.Trim()
        End Using
    End Function
#End Region
#End Region

End Class
