Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>Strongly typed access to the project's resources (My Project\Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("lorvoRix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property BotonActualizar() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("BotonActualizar"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BotonAyuda() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("BotonAyuda"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property BotonCancelar24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("BotonCancelar24"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property FactoryGenerico24() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FactoryGenerico24"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property galneLinIcon() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("galneLinIcon"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property LogoYouTube16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LogoYouTube16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PoweredBy() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PoweredBy"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
