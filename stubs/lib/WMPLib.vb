' Stand-in for the Windows Media Player interop assemblies (COM, Windows only): imported by the
' program, nothing used, so only the namespaces.
Namespace WMPLib
    Public NotInheritable Class StandIn
    End Class
End Namespace

Namespace AxWMPLib
    Public NotInheritable Class StandIn
    End Class
End Namespace
