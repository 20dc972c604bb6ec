<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    Friend WithEvents DNxHD As System.Windows.Forms.GroupBox
    Friend WithEvents fps As System.Windows.Forms.CheckBox
    Friend WithEvents pointentree As System.Windows.Forms.GroupBox
    Friend WithEvents inandout As System.Windows.Forms.CheckBox
    Friend WithEvents h264 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents vpixels As System.Windows.Forms.ComboBox
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents vdebit As System.Windows.Forms.TextBox
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents vaudio As System.Windows.Forms.TextBox
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents passages As System.Windows.Forms.CheckBox
    Friend WithEvents couleurs As System.Windows.Forms.CheckBox
    Friend WithEvents crop As System.Windows.Forms.CheckBox
    Friend WithEvents widescreenbox As System.Windows.Forms.CheckBox
    Friend WithEvents timecode As System.Windows.Forms.GroupBox
    Friend WithEvents tc As System.Windows.Forms.CheckBox
    Friend WithEvents tc1 As System.Windows.Forms.TextBox
    Friend WithEvents tc2 As System.Windows.Forms.TextBox
    Friend WithEvents tc3 As System.Windows.Forms.TextBox
    Friend WithEvents tc4 As System.Windows.Forms.TextBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents timelapse As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents frame As System.Windows.Forms.TextBox
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents autotime As System.Windows.Forms.CheckBox
    Friend WithEvents compress As System.Windows.Forms.CheckBox
    Friend WithEvents calcul As System.Windows.Forms.CheckBox
    Friend WithEvents vignettes As System.Windows.Forms.GroupBox
    Friend WithEvents vsize As System.Windows.Forms.ComboBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents qtjpeg As System.Windows.Forms.GroupBox
    Friend WithEvents jpixels As System.Windows.Forms.ComboBox
    Friend WithEvents bjpeg As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.DNxHD = New System.Windows.Forms.GroupBox
        Me.fps = New System.Windows.Forms.CheckBox
        Me.pointentree = New System.Windows.Forms.GroupBox
        Me.inandout = New System.Windows.Forms.CheckBox
        Me.h264 = New System.Windows.Forms.GroupBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.vpixels = New System.Windows.Forms.ComboBox
        Me.Button4 = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.vdebit = New System.Windows.Forms.TextBox
        Me.Button3 = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.vaudio = New System.Windows.Forms.TextBox
        Me.Button5 = New System.Windows.Forms.Button
        Me.passages = New System.Windows.Forms.CheckBox
        Me.couleurs = New System.Windows.Forms.CheckBox
        Me.crop = New System.Windows.Forms.CheckBox
        Me.widescreenbox = New System.Windows.Forms.CheckBox
        Me.timecode = New System.Windows.Forms.GroupBox
        Me.tc = New System.Windows.Forms.CheckBox
        Me.tc1 = New System.Windows.Forms.TextBox
        Me.tc2 = New System.Windows.Forms.TextBox
        Me.tc3 = New System.Windows.Forms.TextBox
        Me.tc4 = New System.Windows.Forms.TextBox
        Me.Button8 = New System.Windows.Forms.Button
        Me.timelapse = New System.Windows.Forms.GroupBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.frame = New System.Windows.Forms.TextBox
        Me.Button6 = New System.Windows.Forms.Button
        Me.autotime = New System.Windows.Forms.CheckBox
        Me.compress = New System.Windows.Forms.CheckBox
        Me.calcul = New System.Windows.Forms.CheckBox
        Me.vignettes = New System.Windows.Forms.GroupBox
        Me.vsize = New System.Windows.Forms.ComboBox
        Me.Button2 = New System.Windows.Forms.Button
        Me.qtjpeg = New System.Windows.Forms.GroupBox
        Me.jpixels = New System.Windows.Forms.ComboBox
        Me.bjpeg = New System.Windows.Forms.Button
        Me.SuspendLayout()
        Me.DNxHD.Name = "DNxHD"
        Me.DNxHD.Location = New System.Drawing.Point(6, 6)
        Me.DNxHD.Size = New System.Drawing.Size(210, 45)
        Me.DNxHD.Text = "DNxHD"
        Me.fps.Name = "fps"
        Me.fps.Location = New System.Drawing.Point(8, 18)
        Me.fps.Size = New System.Drawing.Size(190, 20)
        Me.fps.Text = "Forcer 25 i/s"
        Me.DNxHD.Controls.Add(Me.fps)
        Me.Controls.Add(Me.DNxHD)
        Me.pointentree.Name = "pointentree"
        Me.pointentree.Location = New System.Drawing.Point(222, 6)
        Me.pointentree.Size = New System.Drawing.Size(210, 45)
        Me.pointentree.Text = "Point d'entrée / sortie"
        Me.inandout.Name = "inandout"
        Me.inandout.Location = New System.Drawing.Point(8, 18)
        Me.inandout.Size = New System.Drawing.Size(195, 20)
        Me.inandout.Text = "Points d'entrée et de sortie"
        Me.pointentree.Controls.Add(Me.inandout)
        Me.Controls.Add(Me.pointentree)
        Me.h264.Name = "h264"
        Me.h264.Location = New System.Drawing.Point(6, 55)
        Me.h264.Size = New System.Drawing.Size(426, 105)
        Me.h264.Text = "H.264 (paramétrable)"
        Me.Label1.Name = "Label1"
        Me.Label1.Location = New System.Drawing.Point(8, 20)
        Me.Label1.Size = New System.Drawing.Size(50, 20)
        Me.Label1.Text = "Taille :"
        Me.h264.Controls.Add(Me.Label1)
        Me.vpixels.Name = "vpixels"
        Me.vpixels.Location = New System.Drawing.Point(60, 17)
        Me.vpixels.Size = New System.Drawing.Size(110, 21)
        Me.vpixels.Items.AddRange(New Object() {"Source", "1920x1080", "1280x720", "1024x576", "720x576", "640x360"})
        Me.h264.Controls.Add(Me.vpixels)
        Me.Button4.Name = "Button4"
        Me.Button4.Location = New System.Drawing.Point(172, 16)
        Me.Button4.Size = New System.Drawing.Size(36, 23)
        Me.Button4.Text = "OK"
        Me.h264.Controls.Add(Me.Button4)
        Me.Label2.Name = "Label2"
        Me.Label2.Location = New System.Drawing.Point(214, 20)
        Me.Label2.Size = New System.Drawing.Size(80, 20)
        Me.Label2.Text = "Vidéo (kb/s) :"
        Me.h264.Controls.Add(Me.Label2)
        Me.vdebit.Name = "vdebit"
        Me.vdebit.Location = New System.Drawing.Point(296, 17)
        Me.vdebit.Size = New System.Drawing.Size(80, 20)
        Me.h264.Controls.Add(Me.vdebit)
        Me.Button3.Name = "Button3"
        Me.Button3.Location = New System.Drawing.Point(380, 16)
        Me.Button3.Size = New System.Drawing.Size(36, 23)
        Me.Button3.Text = "OK"
        Me.h264.Controls.Add(Me.Button3)
        Me.Label3.Name = "Label3"
        Me.Label3.Location = New System.Drawing.Point(8, 48)
        Me.Label3.Size = New System.Drawing.Size(80, 20)
        Me.Label3.Text = "Audio (kb/s) :"
        Me.h264.Controls.Add(Me.Label3)
        Me.vaudio.Name = "vaudio"
        Me.vaudio.Location = New System.Drawing.Point(90, 45)
        Me.vaudio.Size = New System.Drawing.Size(80, 20)
        Me.h264.Controls.Add(Me.vaudio)
        Me.Button5.Name = "Button5"
        Me.Button5.Location = New System.Drawing.Point(172, 44)
        Me.Button5.Size = New System.Drawing.Size(36, 23)
        Me.Button5.Text = "OK"
        Me.h264.Controls.Add(Me.Button5)
        Me.passages.Name = "passages"
        Me.passages.Location = New System.Drawing.Point(214, 46)
        Me.passages.Size = New System.Drawing.Size(100, 20)
        Me.passages.Text = "Deux passes"
        Me.h264.Controls.Add(Me.passages)
        Me.couleurs.Name = "couleurs"
        Me.couleurs.Location = New System.Drawing.Point(316, 46)
        Me.couleurs.Size = New System.Drawing.Size(105, 20)
        Me.couleurs.Text = "Couleurs 4:2:2"
        Me.h264.Controls.Add(Me.couleurs)
        Me.crop.Name = "crop"
        Me.crop.Location = New System.Drawing.Point(8, 76)
        Me.crop.Size = New System.Drawing.Size(130, 20)
        Me.crop.Text = "Recadrer en 2.39"
        Me.h264.Controls.Add(Me.crop)
        Me.widescreenbox.Name = "widescreenbox"
        Me.widescreenbox.Location = New System.Drawing.Point(140, 76)
        Me.widescreenbox.Size = New System.Drawing.Size(130, 20)
        Me.widescreenbox.Text = "Recadrer en 16:9"
        Me.h264.Controls.Add(Me.widescreenbox)
        Me.Controls.Add(Me.h264)
        Me.timecode.Name = "timecode"
        Me.timecode.Location = New System.Drawing.Point(6, 165)
        Me.timecode.Size = New System.Drawing.Size(426, 50)
        Me.timecode.Text = "Timecode"
        Me.tc.Name = "tc"
        Me.tc.Location = New System.Drawing.Point(8, 20)
        Me.tc.Size = New System.Drawing.Size(80, 20)
        Me.tc.Text = "Incruster"
        Me.timecode.Controls.Add(Me.tc)
        Me.tc1.Name = "tc1"
        Me.tc1.Location = New System.Drawing.Point(92, 18)
        Me.tc1.Size = New System.Drawing.Size(30, 20)
        Me.tc1.Text = "00"
        Me.timecode.Controls.Add(Me.tc1)
        Me.tc2.Name = "tc2"
        Me.tc2.Location = New System.Drawing.Point(126, 18)
        Me.tc2.Size = New System.Drawing.Size(30, 20)
        Me.tc2.Text = "00"
        Me.timecode.Controls.Add(Me.tc2)
        Me.tc3.Name = "tc3"
        Me.tc3.Location = New System.Drawing.Point(160, 18)
        Me.tc3.Size = New System.Drawing.Size(30, 20)
        Me.tc3.Text = "00"
        Me.timecode.Controls.Add(Me.tc3)
        Me.tc4.Name = "tc4"
        Me.tc4.Location = New System.Drawing.Point(194, 18)
        Me.tc4.Size = New System.Drawing.Size(30, 20)
        Me.tc4.Text = "00"
        Me.timecode.Controls.Add(Me.tc4)
        Me.Button8.Name = "Button8"
        Me.Button8.Location = New System.Drawing.Point(230, 16)
        Me.Button8.Size = New System.Drawing.Size(36, 23)
        Me.Button8.Text = "OK"
        Me.timecode.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.timecode)
        Me.timelapse.Name = "timelapse"
        Me.timelapse.Location = New System.Drawing.Point(6, 220)
        Me.timelapse.Size = New System.Drawing.Size(426, 75)
        Me.timelapse.Text = "Timelapse"
        Me.Label4.Name = "Label4"
        Me.Label4.Location = New System.Drawing.Point(8, 20)
        Me.Label4.Size = New System.Drawing.Size(60, 20)
        Me.Label4.Text = "Images/s :"
        Me.timelapse.Controls.Add(Me.Label4)
        Me.frame.Name = "frame"
        Me.frame.Location = New System.Drawing.Point(70, 17)
        Me.frame.Size = New System.Drawing.Size(50, 20)
        Me.timelapse.Controls.Add(Me.frame)
        Me.Button6.Name = "Button6"
        Me.Button6.Location = New System.Drawing.Point(124, 16)
        Me.Button6.Size = New System.Drawing.Size(36, 23)
        Me.Button6.Text = "OK"
        Me.timelapse.Controls.Add(Me.Button6)
        Me.autotime.Name = "autotime"
        Me.autotime.Location = New System.Drawing.Point(170, 18)
        Me.autotime.Size = New System.Drawing.Size(100, 20)
        Me.autotime.Text = "Automatique"
        Me.timelapse.Controls.Add(Me.autotime)
        Me.compress.Name = "compress"
        Me.compress.Location = New System.Drawing.Point(276, 18)
        Me.compress.Size = New System.Drawing.Size(140, 20)
        Me.compress.Text = "Compression H.264"
        Me.timelapse.Controls.Add(Me.compress)
        Me.calcul.Name = "calcul"
        Me.calcul.Location = New System.Drawing.Point(8, 46)
        Me.calcul.Size = New System.Drawing.Size(220, 20)
        Me.calcul.Text = "Taille de la première image"
        Me.timelapse.Controls.Add(Me.calcul)
        Me.Controls.Add(Me.timelapse)
        Me.vignettes.Name = "vignettes"
        Me.vignettes.Location = New System.Drawing.Point(6, 300)
        Me.vignettes.Size = New System.Drawing.Size(210, 50)
        Me.vignettes.Text = "Image vidéo"
        Me.vsize.Name = "vsize"
        Me.vsize.Location = New System.Drawing.Point(8, 19)
        Me.vsize.Size = New System.Drawing.Size(120, 21)
        Me.vsize.Items.AddRange(New Object() {"Source", "1920x1080", "1280x720", "1024x576", "720x576", "640x360"})
        Me.vignettes.Controls.Add(Me.vsize)
        Me.Button2.Name = "Button2"
        Me.Button2.Location = New System.Drawing.Point(134, 18)
        Me.Button2.Size = New System.Drawing.Size(36, 23)
        Me.Button2.Text = "OK"
        Me.vignettes.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.vignettes)
        Me.qtjpeg.Name = "qtjpeg"
        Me.qtjpeg.Location = New System.Drawing.Point(222, 300)
        Me.qtjpeg.Size = New System.Drawing.Size(210, 50)
        Me.qtjpeg.Text = "QT JPEG"
        Me.jpixels.Name = "jpixels"
        Me.jpixels.Location = New System.Drawing.Point(8, 19)
        Me.jpixels.Size = New System.Drawing.Size(120, 21)
        Me.jpixels.Items.AddRange(New Object() {"Source", "1920x1080", "1280x720", "1024x576", "720x576", "640x360"})
        Me.qtjpeg.Controls.Add(Me.jpixels)
        Me.bjpeg.Name = "bjpeg"
        Me.bjpeg.Location = New System.Drawing.Point(134, 18)
        Me.bjpeg.Size = New System.Drawing.Size(36, 23)
        Me.bjpeg.Text = "OK"
        Me.qtjpeg.Controls.Add(Me.bjpeg)
        Me.Controls.Add(Me.qtjpeg)
        Me.tc1.Enabled = False
        Me.tc2.Enabled = False
        Me.tc3.Enabled = False
        Me.tc4.Enabled = False
        Me.Button8.Enabled = False
        Me.ClientSize = New System.Drawing.Size(440, 356)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(452, 0)
        Me.Name = "Form2"
        Me.Text = "Paramètres"
        Me.ResumeLayout(False)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
