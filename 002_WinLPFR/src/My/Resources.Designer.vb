Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WinLPFR.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property ring() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ring"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property ringOK() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ringOK"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property ringBad() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ringBad"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property icons8_globe_1() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("icons8_globe_1"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property card() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("card"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property token() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("token"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property upload() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("upload"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property notifycommand() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("notifycommand"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Myprint() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Myprint"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property clock() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("clock"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property s_ok1() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("s_ok1"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property filter() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("filter"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
