' Stand-in for the Windows API Code Pack (Windows 7 shell and taskbar wrappers, Windows only):
' the taskbar progress call the program makes, and the namespaces it imports.
Namespace Microsoft.WindowsAPICodePack.Taskbar
    ''' <summary>The taskbar of the running program. There is no Windows taskbar here, so the
    ''' progress is only kept.</summary>
    Public Class TaskbarManager
        Private Shared ReadOnly one As New TaskbarManager
        Public Shared ReadOnly Property Instance As TaskbarManager
            Get
                Return one
            End Get
        End Property
        Public Property ProgressValue As Integer
        Public Sub SetProgressValue(ByVal currentValue As Integer, ByVal maximumValue As Integer)
            ProgressValue = currentValue * 100 \ maximumValue
        End Sub
    End Class
End Namespace

Namespace Microsoft.WindowsAPICodePack.Dialogs
    ''' <summary>Imported, nothing used: the namespace only.</summary>
    Public NotInheritable Class StandIn
    End Class
End Namespace

Namespace Microsoft.WindowsAPICodePack.Shell
    ''' <summary>Imported, nothing used: the namespace only.</summary>
    Public NotInheritable Class StandIn
    End Class
End Namespace

Namespace Microsoft.WindowsAPICodePack.Shell.PropertySystem
    ''' <summary>Imported, nothing used: the namespace only.</summary>
    Public NotInheritable Class StandIn
    End Class
End Namespace
