Partial Public Class Form1

    ''' <summary>
    ''' Creates the window: the file list, the mode and its settings button, the destination, the
    ''' state of the running job, the status strip and the workers of each job. Form2 opens as an
    ''' MDI child in the right part when the window grows to its MaximumSize.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.choix = New System.Windows.Forms.GroupBox
        Me.parcourir = New System.Windows.Forms.Button
        Me.vider = New System.Windows.Forms.Button
        Me.filter = New System.Windows.Forms.Label
        Me.ComboBox2 = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.encodage = New System.Windows.Forms.GroupBox
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.settings = New System.Windows.Forms.Button
        Me.demarrer = New System.Windows.Forms.Button
        Me.cancel = New System.Windows.Forms.Button
        Me.destination = New System.Windows.Forms.GroupBox
        Me.dest = New System.Windows.Forms.TextBox
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.CheckBox3 = New System.Windows.Forms.CheckBox
        Me.etat = New System.Windows.Forms.GroupBox
        Me.boxencode = New System.Windows.Forms.TextBox
        Me.ProgressBar1 = New DevComponents.DotNetBar.Controls.ProgressBarX
        Me.ffmpeg = New System.Windows.Forms.TextBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.fencode = New System.Windows.Forms.Label
        Me.slash = New System.Windows.Forms.Label
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.tempsrestant = New System.Windows.Forms.ToolStripStatusLabel
        Me.remaining = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton
        Me.showffmpeg = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSplitButton1 = New System.Windows.Forms.ToolStripSplitButton
        Me.ffmpegshow = New System.Windows.Forms.ToolStripMenuItem
        Me.info = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mediainfo = New System.Windows.Forms.ToolStripMenuItem
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.bw = New System.ComponentModel.BackgroundWorker
        Me.AC3 = New System.ComponentModel.BackgroundWorker
        Me.DNxHD120 = New System.ComponentModel.BackgroundWorker
        Me.DNxHD185X = New System.ComponentModel.BackgroundWorker
        Me.DV = New System.ComponentModel.BackgroundWorker
        Me.h264_TBD = New System.ComponentModel.BackgroundWorker
        Me.h264_BD = New System.ComponentModel.BackgroundWorker
        Me.h264_DS = New System.ComponentModel.BackgroundWorker
        Me.h264_THD = New System.ComponentModel.BackgroundWorker
        Me.Loudness = New System.ComponentModel.BackgroundWorker
        Me.Vignettes = New System.ComponentModel.BackgroundWorker
        Me.h264_parametrable = New System.ComponentModel.BackgroundWorker
        Me.wave = New System.ComponentModel.BackgroundWorker
        Me.Timelapse = New System.ComponentModel.BackgroundWorker
        Me.proreshq = New System.ComponentModel.BackgroundWorker
        Me.prores = New System.ComponentModel.BackgroundWorker
        Me.dvd = New System.ComponentModel.BackgroundWorker
        Me.progress = New System.ComponentModel.BackgroundWorker
        Me.DNxHD36 = New System.ComponentModel.BackgroundWorker
        Me.metadata = New System.ComponentModel.BackgroundWorker
        Me.framedata = New System.ComponentModel.BackgroundWorker
        Me.jpeg = New System.ComponentModel.BackgroundWorker
        Me.mp3 = New System.ComponentModel.BackgroundWorker
        Me.rip = New System.ComponentModel.BackgroundWorker
        Me.youtube = New System.ComponentModel.BackgroundWorker
        Me.ripcd = New System.ComponentModel.BackgroundWorker
        Me.SuspendLayout()
        Me.choix.Location = New System.Drawing.Point(6, 4)
        Me.choix.Size = New System.Drawing.Size(440, 200)
        Me.choix.Name = "choix"
        Me.choix.Text = "Fichiers"
        Me.Controls.Add(Me.choix)
        Me.parcourir.Location = New System.Drawing.Point(6, 18)
        Me.parcourir.Size = New System.Drawing.Size(75, 23)
        Me.parcourir.Name = "parcourir"
        Me.parcourir.Text = "Parcourir"
        Me.choix.Controls.Add(Me.parcourir)
        Me.vider.Location = New System.Drawing.Point(84, 18)
        Me.vider.Size = New System.Drawing.Size(75, 23)
        Me.vider.Name = "vider"
        Me.vider.Text = "Vider"
        Me.choix.Controls.Add(Me.vider)
        Me.filter.Location = New System.Drawing.Point(163, 22)
        Me.filter.Size = New System.Drawing.Size(43, 13)
        Me.filter.Name = "filter"
        Me.filter.Text = "Filtre :"
        Me.filter.AutoSize = True
        Me.choix.Controls.Add(Me.filter)
        Me.ComboBox2.Location = New System.Drawing.Point(209, 18)
        Me.ComboBox2.Size = New System.Drawing.Size(80, 21)
        Me.ComboBox2.Name = "ComboBox2"
        Me.choix.Controls.Add(Me.ComboBox2)
        Me.Label1.Location = New System.Drawing.Point(300, 22)
        Me.Label1.Size = New System.Drawing.Size(60, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Text = "Fichiers :"
        Me.Label1.AutoSize = True
        Me.choix.Controls.Add(Me.Label1)
        Me.Label2.Location = New System.Drawing.Point(362, 22)
        Me.Label2.Size = New System.Drawing.Size(70, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.Text = "0"
        Me.Label2.AutoSize = True
        Me.choix.Controls.Add(Me.Label2)
        Me.ListBox1.Location = New System.Drawing.Point(6, 48)
        Me.ListBox1.Size = New System.Drawing.Size(428, 146)
        Me.ListBox1.Name = "ListBox1"
        Me.choix.Controls.Add(Me.ListBox1)
        Me.encodage.Location = New System.Drawing.Point(6, 206)
        Me.encodage.Size = New System.Drawing.Size(440, 80)
        Me.encodage.Name = "encodage"
        Me.encodage.Text = "Encodage"
        Me.Controls.Add(Me.encodage)
        Me.ComboBox1.Location = New System.Drawing.Point(6, 19)
        Me.ComboBox1.Size = New System.Drawing.Size(250, 21)
        Me.ComboBox1.Name = "ComboBox1"
        Me.encodage.Controls.Add(Me.ComboBox1)
        Me.settings.Location = New System.Drawing.Point(262, 18)
        Me.settings.Size = New System.Drawing.Size(172, 23)
        Me.settings.Name = "settings"
        Me.settings.Text = "Paramètres >>"
        Me.encodage.Controls.Add(Me.settings)
        Me.demarrer.Location = New System.Drawing.Point(6, 48)
        Me.demarrer.Size = New System.Drawing.Size(300, 23)
        Me.demarrer.Name = "demarrer"
        Me.demarrer.Text = "Démarrer l'encodage"
        Me.encodage.Controls.Add(Me.demarrer)
        Me.cancel.Location = New System.Drawing.Point(312, 48)
        Me.cancel.Size = New System.Drawing.Size(122, 23)
        Me.cancel.Name = "cancel"
        Me.cancel.Text = "Annuler"
        Me.encodage.Controls.Add(Me.cancel)
        Me.destination.Location = New System.Drawing.Point(6, 288)
        Me.destination.Size = New System.Drawing.Size(440, 70)
        Me.destination.Name = "destination"
        Me.destination.Text = "Destination"
        Me.Controls.Add(Me.destination)
        Me.dest.Location = New System.Drawing.Point(6, 18)
        Me.dest.Size = New System.Drawing.Size(428, 20)
        Me.dest.Name = "dest"
        Me.dest.Text = "Identique à la source"
        Me.destination.Controls.Add(Me.dest)
        Me.CheckBox2.Location = New System.Drawing.Point(6, 44)
        Me.CheckBox2.Size = New System.Drawing.Size(210, 20)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Text = "Ouvrir le dossier source"
        Me.destination.Controls.Add(Me.CheckBox2)
        Me.CheckBox3.Location = New System.Drawing.Point(222, 44)
        Me.CheckBox3.Size = New System.Drawing.Size(210, 20)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Text = "Choisir un dossier"
        Me.destination.Controls.Add(Me.CheckBox3)
        Me.etat.Location = New System.Drawing.Point(6, 360)
        Me.etat.Size = New System.Drawing.Size(440, 100)
        Me.etat.Name = "etat"
        Me.etat.Text = "État"
        Me.Controls.Add(Me.etat)
        Me.boxencode.Location = New System.Drawing.Point(6, 18)
        Me.boxencode.Size = New System.Drawing.Size(428, 20)
        Me.boxencode.Name = "boxencode"
        Me.boxencode.Text = "Aucun fichier en cours d'encodage"
        Me.etat.Controls.Add(Me.boxencode)
        Me.ProgressBar1.Location = New System.Drawing.Point(6, 44)
        Me.ProgressBar1.Size = New System.Drawing.Size(428, 22)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.etat.Controls.Add(Me.ProgressBar1)
        Me.ffmpeg.Location = New System.Drawing.Point(6, 44)
        Me.ffmpeg.Size = New System.Drawing.Size(428, 22)
        Me.ffmpeg.Name = "ffmpeg"
        Me.etat.Controls.Add(Me.ffmpeg)
        Me.Panel1.Location = New System.Drawing.Point(6, 70)
        Me.Panel1.Size = New System.Drawing.Size(428, 24)
        Me.Panel1.Name = "Panel1"
        Me.etat.Controls.Add(Me.Panel1)
        Me.fencode.Location = New System.Drawing.Point(0, 5)
        Me.fencode.Size = New System.Drawing.Size(40, 13)
        Me.fencode.Name = "fencode"
        Me.fencode.Text = "0"
        Me.fencode.AutoSize = True
        Me.Panel1.Controls.Add(Me.fencode)
        Me.slash.Location = New System.Drawing.Point(40, 5)
        Me.slash.Size = New System.Drawing.Size(12, 13)
        Me.slash.Name = "slash"
        Me.slash.Text = "/"
        Me.slash.AutoSize = True
        Me.Panel1.Controls.Add(Me.slash)
        Me.ListBox1.AllowDrop = True
        Me.ListBox1.HorizontalScrollbar = True
        Me.ListBox1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.dest.AllowDrop = True
        Me.dest.ReadOnly = True
        Me.boxencode.ReadOnly = True
        Me.boxencode.ForeColor = System.Drawing.Color.DarkGray
        Me.ffmpeg.ReadOnly = True
        Me.ffmpeg.Visible = False
        Me.cancel.Enabled = False
        Me.fencode.Visible = False
        Me.slash.Visible = False
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Items.AddRange(New Object() {"WAV", "MP3", "AC3 vers PCM", "DNxHD 36", "DNxHD 120", "DNxHD 185 X", "Apple ProRes 422", "Apple ProRes 422 HQ", "DV PAL", "H.264 (très bas débit)", "H.264 (bas débit)", "H.264 (débit standard)", "H.264 (très haut débit)", "H.264 (paramétrable)", "Timelapse", "Loudness", "QT JPEG", "Image vidéo", "DVD", "DVD RIP", "CD RIP", "Web vidéo"})
        Me.tempsrestant.Visible = False
        Me.ToolStripStatusLabel1.Spring = True
        Me.ffmpegshow.Text = "Afficher la sortie de ffmpeg"
        Me.ToolStripSplitButton1.Text = "Affichage"
        Me.ToolStripSplitButton1.DropDownItems.Add(Me.ffmpegshow)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tempsrestant, Me.ToolStripStatusLabel1, Me.ToolStripSplitButton1})
        Me.Controls.Add(Me.StatusStrip1)
        Me.mediainfo.Text = "Informations sur le média"
        Me.info.Items.Add(Me.mediainfo)
        Me.Timer1.Interval = 200
        Me.Timer1.Enabled = True
        Me.AC3.WorkerSupportsCancellation = True
        Me.DNxHD120.WorkerSupportsCancellation = True
        Me.DNxHD185X.WorkerSupportsCancellation = True
        Me.DV.WorkerSupportsCancellation = True
        Me.h264_TBD.WorkerSupportsCancellation = True
        Me.h264_BD.WorkerSupportsCancellation = True
        Me.h264_DS.WorkerSupportsCancellation = True
        Me.h264_THD.WorkerSupportsCancellation = True
        Me.Loudness.WorkerSupportsCancellation = True
        Me.Vignettes.WorkerSupportsCancellation = True
        Me.h264_parametrable.WorkerSupportsCancellation = True
        Me.wave.WorkerSupportsCancellation = True
        Me.Timelapse.WorkerSupportsCancellation = True
        Me.proreshq.WorkerSupportsCancellation = True
        Me.prores.WorkerSupportsCancellation = True
        Me.dvd.WorkerSupportsCancellation = True
        Me.DNxHD36.WorkerSupportsCancellation = True
        Me.jpeg.WorkerSupportsCancellation = True
        Me.mp3.WorkerSupportsCancellation = True
        Me.rip.WorkerSupportsCancellation = True
        Me.youtube.WorkerSupportsCancellation = True
        Me.ripcd.WorkerSupportsCancellation = True
        Me.progress.WorkerReportsProgress = True
        Me.ClientSize = New System.Drawing.Size(452, 488)
        Me.MinimumSize = New System.Drawing.Size(468, 526)
        Me.MaximumSize = New System.Drawing.Size(916, 526)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.IsMdiContainer = True
        Me.Name = "Form1"
        Me.Text = "FFMPEG"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
