Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the project's resources (My\Resources.resx).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' The cached ResourceManager instance used by this module.
        ''' </summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ETwizard.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The logo image shown in the 285x50 picLogo slot.
        ''' </summary>
        Friend ReadOnly Property ets2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ets2"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
