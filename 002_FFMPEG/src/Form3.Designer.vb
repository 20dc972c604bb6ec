<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form3
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents h1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents m1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents s1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents ms1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents h2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents m2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents s2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents ms2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents ok As System.Windows.Forms.Button
    Friend WithEvents annuler As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.h1 = New System.Windows.Forms.NumericUpDown
        Me.m1 = New System.Windows.Forms.NumericUpDown
        Me.s1 = New System.Windows.Forms.NumericUpDown
        Me.ms1 = New System.Windows.Forms.NumericUpDown
        Me.h2 = New System.Windows.Forms.NumericUpDown
        Me.m2 = New System.Windows.Forms.NumericUpDown
        Me.s2 = New System.Windows.Forms.NumericUpDown
        Me.ms2 = New System.Windows.Forms.NumericUpDown
        Me.ok = New System.Windows.Forms.Button
        Me.annuler = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.Label1.Name = "Label1"
        Me.Label1.Location = New System.Drawing.Point(8, 10)
        Me.Label1.Size = New System.Drawing.Size(140, 20)
        Me.Label1.Text = "Début (h, min, s, ms) :"
        Me.Controls.Add(Me.Label1)
        Me.Label2.Name = "Label2"
        Me.Label2.Location = New System.Drawing.Point(8, 42)
        Me.Label2.Size = New System.Drawing.Size(140, 20)
        Me.Label2.Text = "Durée (h, min, s, ms) :"
        Me.Controls.Add(Me.Label2)
        Me.h1.Name = "h1"
        Me.h1.Location = New System.Drawing.Point(150, 8)
        Me.h1.Size = New System.Drawing.Size(48, 20)
        Me.h1.Maximum = New Decimal(23)
        Me.Controls.Add(Me.h1)
        Me.m1.Name = "m1"
        Me.m1.Location = New System.Drawing.Point(202, 8)
        Me.m1.Size = New System.Drawing.Size(48, 20)
        Me.m1.Maximum = New Decimal(59)
        Me.Controls.Add(Me.m1)
        Me.s1.Name = "s1"
        Me.s1.Location = New System.Drawing.Point(254, 8)
        Me.s1.Size = New System.Drawing.Size(48, 20)
        Me.s1.Maximum = New Decimal(59)
        Me.Controls.Add(Me.s1)
        Me.ms1.Name = "ms1"
        Me.ms1.Location = New System.Drawing.Point(306, 8)
        Me.ms1.Size = New System.Drawing.Size(48, 20)
        Me.ms1.Maximum = New Decimal(999)
        Me.Controls.Add(Me.ms1)
        Me.h2.Name = "h2"
        Me.h2.Location = New System.Drawing.Point(150, 40)
        Me.h2.Size = New System.Drawing.Size(48, 20)
        Me.h2.Maximum = New Decimal(23)
        Me.Controls.Add(Me.h2)
        Me.m2.Name = "m2"
        Me.m2.Location = New System.Drawing.Point(202, 40)
        Me.m2.Size = New System.Drawing.Size(48, 20)
        Me.m2.Maximum = New Decimal(59)
        Me.Controls.Add(Me.m2)
        Me.s2.Name = "s2"
        Me.s2.Location = New System.Drawing.Point(254, 40)
        Me.s2.Size = New System.Drawing.Size(48, 20)
        Me.s2.Maximum = New Decimal(59)
        Me.Controls.Add(Me.s2)
        Me.ms2.Name = "ms2"
        Me.ms2.Location = New System.Drawing.Point(306, 40)
        Me.ms2.Size = New System.Drawing.Size(48, 20)
        Me.ms2.Maximum = New Decimal(999)
        Me.Controls.Add(Me.ms2)
        Me.ok.Name = "ok"
        Me.ok.Location = New System.Drawing.Point(250, 72)
        Me.ok.Size = New System.Drawing.Size(52, 23)
        Me.ok.Text = "OK"
        Me.Controls.Add(Me.ok)
        Me.annuler.Name = "annuler"
        Me.annuler.Location = New System.Drawing.Point(306, 72)
        Me.annuler.Size = New System.Drawing.Size(52, 23)
        Me.annuler.Text = "Annuler"
        Me.Controls.Add(Me.annuler)
        Me.annuler.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AcceptButton = Me.ok
        Me.CancelButton = Me.annuler
        Me.ClientSize = New System.Drawing.Size(366, 104)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Name = "Form3"
        Me.Text = "Point d'entrée et de sortie"
        Me.ResumeLayout(False)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
