' Stand-in for DevComponents DotNetBar (a commercial Windows Forms control suite that cannot be
' had here): only the types the program names, built on the plain Windows Forms controls.
Namespace DevComponents.DotNetBar
    ''' <summary>The styled window that Form1 derives from: a plain Form here.</summary>
    Public Class Office2007Form
        Inherits Form
    End Class
End Namespace

Namespace DevComponents.DotNetBar.Controls
    ''' <summary>The styled progress bar of Form1: a plain ProgressBar here.</summary>
    Public Class ProgressBarX
        Inherits ProgressBar
    End Class
End Namespace

Namespace DevComponents.DotNetBar.Rendering
    ''' <summary>Imported by part 001, nothing used: the namespace only.</summary>
    Public NotInheritable Class StandIn
    End Class
End Namespace

Namespace DevComponents.Editors
    ''' <summary>Imported as a type by Form1.DV_H264.vb, no member used.</summary>
    Public Class ComboItem
    End Class
End Namespace
