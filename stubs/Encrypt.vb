' Stand-in for the maker's encryption library, which can't be had here.
' Decrypt_Txt reads the text as Base64 of UTF-8; it is no encryption.
Namespace Global.Encrypt

    Public Class GE_Encrypt

        Public Shared Function Decrypt_Txt(ByVal Txt As String) As String
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Txt))
        End Function

    End Class

End Namespace
