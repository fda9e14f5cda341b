''' <summary>
''' Enumerados globales. Los valores del requerimiento llegan como enteros y pasan tal cual.
''' </summary>
Public Class Glb

    'Estado final del trabajo de sincronización
    Public Enum wenStFinTbjSnl_Enum
        Ok = 1
        Err = 2
    End Enum

    'Tipo de publicación
    Public Enum wenTipPbc_Enum
        Cpl = 1
        Inc = 2
    End Enum

    'Tipo de trabajo de sincronización
    Public Enum wenTipTbjSnl_Enum
        NtfStl = 1
    End Enum

End Class
