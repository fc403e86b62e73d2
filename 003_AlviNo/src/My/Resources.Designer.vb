Option Strict On
Option Explicit On

Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AlviNo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Green2S() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Green2S"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
