Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  The My.Resources strings of the line topology (progress and log texts), read from
    '''  My/Resources.resx (base name "Resources").
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this module.
        '''</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property strETGFLW() As String
            Get
                Return ResourceManager.GetString("strETGFLW")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWConstTop1() As String
            Get
                Return ResourceManager.GetString("strETGFLWConstTop1")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWConstTop2() As String
            Get
                Return ResourceManager.GetString("strETGFLWConstTop2")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWConstTop3() As String
            Get
                Return ResourceManager.GetString("strETGFLWConstTop3")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWConstTop4() As String
            Get
                Return ResourceManager.GetString("strETGFLWConstTop4")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWCreatingPolys() As String
            Get
                Return ResourceManager.GetString("strETGFLWCreatingPolys")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWDangles() As String
            Get
                Return ResourceManager.GetString("strETGFLWDangles")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWPolys() As String
            Get
                Return ResourceManager.GetString("strETGFLWPolys")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWReading() As String
            Get
                Return ResourceManager.GetString("strETGFLWReading")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWRemovingDangles() As String
            Get
                Return ResourceManager.GetString("strETGFLWRemovingDangles")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWTopology() As String
            Get
                Return ResourceManager.GetString("strETGFLWTopology")
            End Get
        End Property

        Friend ReadOnly Property strETGFLWWriting() As String
            Get
                Return ResourceManager.GetString("strETGFLWWriting")
            End Get
        End Property

        Friend ReadOnly Property strPctComplete() As String
            Get
                Return ResourceManager.GetString("strPctComplete")
            End Get
        End Property
    End Module
End Namespace
