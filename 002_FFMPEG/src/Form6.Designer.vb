<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form6
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents adresse As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents qualite As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents utilisateur As System.Windows.Forms.TextBox
    Friend WithEvents motdepasse As System.Windows.Forms.TextBox
    Friend WithEvents garder As System.Windows.Forms.RadioButton
    Friend WithEvents enmp3 As System.Windows.Forms.RadioButton
    Friend WithEvents enwav As System.Windows.Forms.RadioButton
    Friend WithEvents ok As System.Windows.Forms.Button
    Friend WithEvents annuler As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.adresse = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.qualite = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.utilisateur = New System.Windows.Forms.TextBox
        Me.motdepasse = New System.Windows.Forms.TextBox
        Me.garder = New System.Windows.Forms.RadioButton
        Me.enmp3 = New System.Windows.Forms.RadioButton
        Me.enwav = New System.Windows.Forms.RadioButton
        Me.ok = New System.Windows.Forms.Button
        Me.annuler = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.Label1.Name = "Label1"
        Me.Label1.Location = New System.Drawing.Point(8, 11)
        Me.Label1.Size = New System.Drawing.Size(70, 20)
        Me.Label1.Text = "Adresse :"
        Me.Controls.Add(Me.Label1)
        Me.adresse.Name = "adresse"
        Me.adresse.Location = New System.Drawing.Point(80, 8)
        Me.adresse.Size = New System.Drawing.Size(300, 20)
        Me.Controls.Add(Me.adresse)
        Me.Label2.Name = "Label2"
        Me.Label2.Location = New System.Drawing.Point(8, 39)
        Me.Label2.Size = New System.Drawing.Size(70, 20)
        Me.Label2.Text = "Qualité :"
        Me.Controls.Add(Me.Label2)
        Me.qualite.Name = "qualite"
        Me.qualite.Location = New System.Drawing.Point(80, 36)
        Me.qualite.Size = New System.Drawing.Size(150, 21)
        Me.Controls.Add(Me.qualite)
        Me.Label3.Name = "Label3"
        Me.Label3.Location = New System.Drawing.Point(8, 67)
        Me.Label3.Size = New System.Drawing.Size(70, 20)
        Me.Label3.Text = "Compte :"
        Me.Controls.Add(Me.Label3)
        Me.utilisateur.Name = "utilisateur"
        Me.utilisateur.Location = New System.Drawing.Point(80, 64)
        Me.utilisateur.Size = New System.Drawing.Size(145, 20)
        Me.Controls.Add(Me.utilisateur)
        Me.motdepasse.Name = "motdepasse"
        Me.motdepasse.Location = New System.Drawing.Point(235, 64)
        Me.motdepasse.Size = New System.Drawing.Size(145, 20)
        Me.Controls.Add(Me.motdepasse)
        Me.garder.Name = "garder"
        Me.garder.Location = New System.Drawing.Point(80, 92)
        Me.garder.Size = New System.Drawing.Size(90, 20)
        Me.garder.Text = "Vidéo"
        Me.Controls.Add(Me.garder)
        Me.enmp3.Name = "enmp3"
        Me.enmp3.Location = New System.Drawing.Point(175, 92)
        Me.enmp3.Size = New System.Drawing.Size(90, 20)
        Me.enmp3.Text = "MP3"
        Me.Controls.Add(Me.enmp3)
        Me.enwav.Name = "enwav"
        Me.enwav.Location = New System.Drawing.Point(270, 92)
        Me.enwav.Size = New System.Drawing.Size(90, 20)
        Me.enwav.Text = "WAV"
        Me.Controls.Add(Me.enwav)
        Me.ok.Name = "ok"
        Me.ok.Location = New System.Drawing.Point(240, 122)
        Me.ok.Size = New System.Drawing.Size(68, 23)
        Me.ok.Text = "OK"
        Me.Controls.Add(Me.ok)
        Me.annuler.Name = "annuler"
        Me.annuler.Location = New System.Drawing.Point(312, 122)
        Me.annuler.Size = New System.Drawing.Size(68, 23)
        Me.annuler.Text = "Annuler"
        Me.Controls.Add(Me.annuler)
        Me.qualite.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.qualite.Items.AddRange(New Object() {"Meilleure qualité", "Qualité réduite"})
        Me.qualite.SelectedIndex = 0
        Me.motdepasse.UseSystemPasswordChar = True
        Me.garder.Checked = True
        Me.AcceptButton = Me.ok
        Me.CancelButton = Me.annuler
        Me.ClientSize = New System.Drawing.Size(390, 154)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "Form6"
        Me.Text = "Web vidéo"
        Me.ResumeLayout(False)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
