''' <summary>
''' Builds a fixed-size window that cannot be maximized, with a tab control filling the top and a
''' thin progress bar beneath it.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Form5
    Inherits System.Windows.Forms.Form

    ''' <summary>The MediaInfo viewer: videoinfo() adds one tab per selected file and counts the
    ''' files on the progress bar.</summary>
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl

    Private Sub InitializeComponent()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.SuspendLayout()
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.Location = New System.Drawing.Point(4, 4)
        Me.TabControl1.Size = New System.Drawing.Size(414, 332)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Location = New System.Drawing.Point(4, 340)
        Me.ProgressBar1.Size = New System.Drawing.Size(414, 12)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.ClientSize = New System.Drawing.Size(422, 356)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Form5"
        Me.Text = "Informations sur le média"
        Me.ResumeLayout(False)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
