Namespace My.Resources

    ''' <summary>
    ''' The sounds of Resources.resx: newalert when a job ends, _error when it fails.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("FFMPEG.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property newalert() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("newalert")
            End Get
        End Property

        Friend ReadOnly Property _error() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("error")
            End Get
        End Property
    End Module
End Namespace
