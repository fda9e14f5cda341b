Namespace My.Resources

    'Clase de recurso fuertemente tipado, para buscar cadenas traducidas, etc.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Dalrenix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Play2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Play2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Stop2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Stop2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property STL() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("STL"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property STL_Play() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("STL_Play"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property STL_Pause() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("STL_Pause"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property STL_Stop() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("STL_Stop"), System.Drawing.Icon)
            End Get
        End Property

    End Module

End Namespace
