' Runs the form's external tools: MediaInfo reports for the selected files go into tabs on Form5,
' ffprobe scans fill shared fields with frame size, duration and interlacing, and an ffmpeg run
' feeds its stderr lines to the progress worker. start reads ffmpeg's stderr line by line and
' passes each line to progress.ReportProgress, where progress_ProgressChanged turns Duration: and
' time= lines into a percentage and a remaining time. termine then restores the controls and
' clears entrelace and tff, so the next framedata scan starts fresh. Timer1 keeps the counters and
' Form2's option availability in step with the chosen preset.
Imports System.Object
Imports System.ComponentModel
Imports System.IO
Imports DevComponents.DotNetBar

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    Friend WithEvents AC3 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Loudness As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ffmpeg As System.Windows.Forms.TextBox
    Friend WithEvents progress As System.ComponentModel.BackgroundWorker
    Friend WithEvents ProgressBar1 As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents ffmpegshow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tempsrestant As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mediainfo As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' objinfo and objinfo2 are reused for every file in videoinfo: the first yields MediaInfo's
    ''' text report, the second its HTML report.
    ''' </summary>
    Dim objinfo As New Process
    Dim objinfo2 As New Process


    ''' <summary>
    ''' Application title, used as the window caption and as the suffix after the percentage while
    ''' an encode runs.
    ''' </summary>
    Dim nom As String = My.Application.Info.Title

    ''' <summary>
    ''' Duration in seconds written by data as text; a "Duration: 00:01:30.00" line stores "90".
    ''' </summary>
    Public Shared duree As String

    Private Sub mediainfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mediainfo.Click
        videoinfo()
    End Sub

    Public Function videoinfo()

        Form5.ProgressBar1.Value = 0

        ' Each selected file gets its own tab on Form5 holding a text box and a browser at the
        ' same position, and the bar counts finished files out of the selected count.
        For Each video As String In ListBox1.SelectedItems

            Form5.ProgressBar1.Maximum = ListBox1.SelectedItems.Count

            Dim nomvideo As String

            nomvideo = System.IO.Path.GetFileName(video)

            Dim commandeinfo As String
            ' The argument string handed to MediaInfo.exe starts with the word mediainfo followed
            ' by the quoted path, and the executable path is relative to the working directory.
            commandeinfo = "mediainfo """ & video & """"

            objinfo.StartInfo.Arguments = commandeinfo
            objinfo.StartInfo.FileName = "mediainfo\MediaInfo.exe"

            objinfo.StartInfo.UseShellExecute = False
            objinfo.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objinfo.StartInfo.RedirectStandardOutput = True
            objinfo.StartInfo.CreateNoWindow = True


            objinfo.Start()
            Dim objreader As StreamReader = objinfo.StandardOutput

            Dim infores As String
            infores = objreader.ReadToEnd

            ' Keeps the report from the first occurrence of the bare file name onward; when the
            ' name is absent IndexOf gives -1 and Substring throws.
            infores = infores.Substring(infores.IndexOf(nomvideo))

            Dim Onglet_info As TabPage
            Onglet_info = New TabPage(nomvideo)

            Form5.TabControl1.TabPages.Add(Onglet_info)


            Dim zone_info As TextBox
            zone_info = New TextBox

            zone_info.Multiline = True
            zone_info.ForeColor = Color.White
            zone_info.ScrollBars = ScrollBars.Vertical
            zone_info.BackColor = Color.DimGray
            zone_info.Size = New Size(404, 303)
            zone_info.Location = New Point(0, 0)

            zone_info.Text = infores

            Onglet_info.Controls.Add(zone_info)


            Dim commandehtml As String
            commandehtml = "mediainfo """ & video & """ --Output=HTML"

            objinfo2.StartInfo.Arguments = commandehtml
            objinfo2.StartInfo.FileName = "mediainfo\MediaInfo.exe"

            objinfo2.StartInfo.UseShellExecute = False
            objinfo2.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objinfo2.StartInfo.RedirectStandardOutput = True
            objinfo2.StartInfo.CreateNoWindow = True


            objinfo2.Start()
            Dim objreader2 As StreamReader = objinfo2.StandardOutput

            Dim sortiehtml As String
            sortiehtml = objreader2.ReadToEnd

            Dim pagehtml As String
            Dim index1 As Integer
            ' index1 ends at the third "<head>" in the HTML, and the page then starts at the first
            ' "<head>" position plus index1 minus ten: first at 0 and third at 500 gives 490.
            index1 = sortiehtml.IndexOf("<head>")
            index1 = sortiehtml.IndexOf("<head>", index1 + 1)
            index1 = sortiehtml.IndexOf("<head>", index1 + 1)
            pagehtml = sortiehtml.Substring(sortiehtml.IndexOf("<head>") + (index1 - 10))

            Dim MediaInfoWebBrowser As New WebBrowser
            MediaInfoWebBrowser.Size = New Size(404, 303)
            MediaInfoWebBrowser.Location = New Point(0, 0)
            MediaInfoWebBrowser.DocumentText = pagehtml
            Onglet_info.Controls.Add(MediaInfoWebBrowser)

            Form5.ProgressBar1.Value += 1

            ' Show runs on every pass, so Form5 appears after the first file and stays open while
            ' later tabs are added.
            Form5.Show()

        Next
        ' The result is always 0, and mediainfo_Click ignores it.
        Return 0
    End Function

    Public Function data()
        ' Count <> Nothing is true for any nonzero count; only then is ffprobe pointed at the
        ' first list item, otherwise the earlier Arguments stay.
        If Form2.calc <> Nothing And ListBox1.Items.Count <> Nothing Then
            Dim strArg As String
            strArg = "-i """ + CStr(ListBox1.Items(0)) + """"
            objdata.StartInfo.Arguments = strArg
        End If

        objdata.StartInfo.FileName = "ffprobe.exe"
        objdata.StartInfo.UseShellExecute = False
        objdata.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' ffprobe prints its stream summary on standard error, which is the stream the loop below
        ' reads.
        objdata.StartInfo.RedirectStandardError = True
        objdata.StartInfo.RedirectStandardOutput = True
        objdata.StartInfo.CreateNoWindow = True

        objdata.Start()

        Dim ligne As String

        Do
            Dim lecteur As StreamReader = objdata.StandardError
            ligne = lecteur.ReadLine
            ffmpeg.Text = ligne
            ' A VB string compared with Nothing equals it when empty, so end of stream and a blank
            ' line both leave the method here.
            If ligne = Nothing Then
                Return 0
            End If
            If ligne.Contains("Video:") Then

                Dim videobis As String
                videobis = ligne
                videobis = videobis.Substring(videobis.IndexOf("Video:"))
                Dim infovd() As String
                ' "Video: h264 (High), yuv420p, 1920x1080 [SAR 1:1 DAR 16:9], 25 fps" splits at
                ' commas, and the size field keeps its leading space.
                infovd = videobis.Split(",")
                ' The size field goes in the third place: a pixel format such as "yuvj420p(pc,
                ' bt470bg/unknown/unknown)" holds commas too.
                infovd(2) = Array.Find(infovd, Function(field) System.Text.RegularExpressions.Regex.IsMatch(field, "^ \d+x\d+"))

                Dim texthauteur As String
                texthauteur = infovd(2).Substring(infovd(2).IndexOf("x") + 1)

                Dim champshauteur() As String
                champshauteur = texthauteur.Split("[")

                Dim taillepolice As String
                ' texthauteur is the text after "x", such as "1080 [SAR 1:1 DAR 16:9]", and the
                ' split at "[" leaves "1080 ". Multiplying by the string "0,075" converts it with
                ' the current culture, so with a comma decimal separator 1080 gives 81 and tc gets
                ' 81.
                taillepolice = champshauteur(0) * "0,075"
                tc = Int(taillepolice)

                Dim texttaille As String
                texttaille = infovd(2)

                Dim champstaille() As String
                champstaille = texttaille.Split("x")
                Dim width As Integer
                ' champstaille(0) is the part of the size field before "x": for " 1920x1080 [SAR
                ' 1:1 DAR 16:9]" width is 1920 / 2.39 = 803 after rounding, cropheight is "1920"
                ' and croppixels is 1080 - 803 = 277.
                width = champstaille(0) / 2.39

                cropwidth = width
                cropheight = champstaille(0).Replace(" ", "")

                Dim pixels As String
                pixels = champshauteur(0) - width
                croppixels = pixels

            End If

            If ligne.Contains("Duration:") Then
                Dim textduree As String
                ' Takes the text from two characters after the first colon: "  Duration:
                ' 00:01:30.00, start: 0.000000" gives "00:01:30.00, start...", and cutting at the
                ' comma leaves 90 seconds.
                textduree = ligne.Substring(ligne.IndexOf(":") + 2)

                Dim dureefichier As String
                ' When an in/out point is set, Form3's four lengths are hours, minutes, seconds
                ' and milliseconds, so 0, 1, 30 and 500 give 90.5.
                If Form2.inout <> Nothing Then
                    dureefichier = (Form3.length1 * 3600) + (Form3.length2 * 60) + Form3.length3 + (Form3.length4 / 1000)
                Else
                    dureefichier = TimeSpan.Parse(textduree.Remove(textduree.IndexOf(","))).TotalSeconds
                End If

                duree = dureefichier
            End If

        Loop Until ligne = ""
        objdata.Close()
        Return 0
    End Function

    Private Sub framedata_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles framedata.DoWork
        ' With the cross-thread check off, this worker writes ffmpeg.Text straight from its own
        ' thread.
        Control.CheckForIllegalCrossThreadCalls = False

        ' No Arguments are set here, so the process starts with whatever
        ' objframe.StartInfo.Arguments already holds.
        objframe.StartInfo.FileName = "ffprobe.exe"
        objframe.StartInfo.UseShellExecute = False
        objframe.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objframe.StartInfo.RedirectStandardError = True
        objframe.StartInfo.RedirectStandardOutput = True
        objframe.StartInfo.CreateNoWindow = True

        objframe.Start()

        Dim ligne As String


        Do
            ' Frame fields come from standard output, not from standard error as in data.
            Dim lecteur As StreamReader = objframe.StandardOutput
            ligne = lecteur.ReadLine
            ffmpeg.Text = ligne
            If ligne = Nothing Then
                Exit Sub
            End If
            If ligne.Contains("interlaced_frame") Then
                Dim valeurentrelace As String
                ' "interlaced_frame" has 16 characters, so +17 also skips the "=", and
                ' "interlaced_frame=1" gives "1"; the same holds for the 15-character
                ' "top_field_first" with +16.
                valeurentrelace = ligne.Substring(ligne.IndexOf("interlaced_frame") + 17)
                entrelace = valeurentrelace
            End If

            If ligne.Contains("top_field_first") Then
                Dim valeurtff As String
                valeurtff = ligne.Substring(ligne.IndexOf("top_field_first") + 16)
                tff = valeurtff
            End If
        Loop Until entrelace <> Nothing And tff <> Nothing
        objframe.Kill()
    End Sub

    Public Function point()
        ' Only warns; the result is 0 either way.
        If Form2.inout <> Nothing Then
            MessageBox.Show("Le changement du point d'entrée et de sortie peut prendre plusieurs minutes", "Changement du point d'entrée et de sortie", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return 0
    End Function

    Public Function start()
        boxencode.ForeColor = Color.DarkGray

        ' The Loudness preset runs ffmpeg32.exe and every other preset runs ffmpeg.exe, each with
        ' the Arguments objProcess already holds.
        If ComboBox1.Text = "Loudness" Then
            objProcess.StartInfo.FileName = "ffmpeg32.exe"
        Else
            objProcess.StartInfo.FileName = "ffmpeg.exe"
        End If
        objProcess.StartInfo.UseShellExecute = False
        objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objProcess.StartInfo.RedirectStandardError = True
        objProcess.StartInfo.RedirectStandardOutput = True
        objProcess.StartInfo.CreateNoWindow = True

        objProcess.Start()

        Dim ligne As String
        Dim lecteur As StreamReader

        Do
            lecteur = objProcess.StandardError
            ligne = lecteur.ReadLine

            ffmpeg.Text = ligne

            ' Each raw line goes to the progress worker as UserState for parsing; the final
            ' Nothing line is sent as well.
            progress.ReportProgress(0, ligne)


            ' A line "I: -23.0 LUFS" becomes "-23.0LUFS" once the spaces are removed, and the
            ' message shows "-23.0 dBLUFS".
            If ComboBox1.Text = "Loudness" AndAlso ligne IsNot Nothing AndAlso ligne.Contains("I:") Then
                Dim loudnessres As String
                loudnessres = ligne.Substring(ligne.IndexOf("I:") + 2)

                loudnessres = loudnessres.Replace(" ", "")
                MessageBox.Show("Loudness : " & loudnessres.Replace("LUFS", "") & " dBLUFS", "Analyse Loudness", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Loop Until ligne Is Nothing

        objProcess.WaitForExit()
        objProcess.Close()

        ' fencode counts finished runs as text, so "3" becomes "4"; after Timer1 abbreviates it to
        ' "1k" it is no longer numeric and stops changing.
        If IsNumeric(fencode.Text) Then fencode.Text += 1
        Return 0
    End Function

    Private Sub progress_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles progress.ProgressChanged
        Try
            Dim resduree As String
            Dim resduree2 As String
            Dim texte As String

            ' For the Nothing line that start sends last, ToString throws and the empty Catch
            ' drops the update, as it does for any line that fails to parse.
            texte = e.UserState.ToString

            If texte.Contains("Duration:") Then
                resduree = texte.Substring(texte.IndexOf(":") + 2)
                If Form2.inout <> Nothing Then
                    dureetotale = (Form3.length1 * 3600) + (Form3.length2 * 60) + Form3.length3 + (Form3.length4 / 1000)
                Else
                    dureetotale = TimeSpan.Parse(resduree.Remove(resduree.IndexOf(","))).TotalSeconds ' Durée Totale en seconde
                End If
            ElseIf texte.Contains("time=") Then
                resduree2 = texte.Substring(texte.IndexOf(":") - 2)
                ' Starts two characters before the first colon, at the hours of time=, and drops
                ' the space before "bitrate": time=00:01:30.00 with dureetotale = 360 gives 25.
                ProgressBar1.Value = Convert.ToInt32(TimeSpan.Parse(resduree2.Remove(resduree2.IndexOf("b") - 1)).TotalSeconds / dureetotale * 100)
            End If

            If texte.Contains("fps") Then
                Dim textframe As String
                ' For "frame=  250 fps= 50 q=28.0", "frame"+6 skips "frame=" and the split at "f"
                ' leaves "  250 "; "fps"+4 skips "fps=" and the split at "q" leaves " 50 ".
                textframe = texte.Substring(texte.IndexOf("frame") + 6)

                Dim champsframe() As String
                champsframe = textframe.Split("f")

                Dim textfps As String
                textfps = texte.Substring(texte.IndexOf("fps") + 4)

                Dim champsfps() As String
                champsfps = textfps.Split("q")

                Dim fpsegal As String
                ' Dots become commas so that a fractional rate converts under a comma decimal
                ' separator in the division below.
                fpsegal = champsfps(0).Replace(".", ",")

                Dim heures, minutes, secondes As String

                Dim imagestotales As Double
                ' The total frame count is estimated at 25 per second, whatever the source's rate.
                imagestotales = dureetotale * 25

                Dim secondesrestantes As Double
                ' Remaining seconds are the frames left divided by the current rate: with
                ' dureetotale 360 there are 9000 frames, so at frame 250 and 50 fps the result is
                ' 8750 / 50 = 175.
                secondesrestantes = (imagestotales - champsframe(0)) / fpsegal


                ' \ is integer division, so 175 seconds gives 0 hours and 2 minutes, and Mod 60
                ' wraps the hours at 60.
                heures = Int(secondesrestantes \ 3600) Mod 60
                minutes = Int(secondesrestantes \ 60) Mod 60


                ' Zero units are blanked, so only nonzero parts print; 175 seconds shows "2min
                ' 55s".
                If heures > 1 Or heures = 1 Then
                    heures = heures + "h "
                Else
                    heures = Nothing 'remove number of hour
                End If

                If minutes > 1 Or minutes = 1 Then
                    minutes = minutes + "min "
                Else
                    minutes = Nothing 'remove number of min
                End If

                secondes = Int(secondesrestantes) Mod 60

                ' Seconds go negative once the frame count passes the 25 fps estimate, and then
                ' the seconds part is left out.
                If secondes < 0 Then
                    secondes = Nothing
                Else
                    secondes = secondes + "s"
                End If


                tempsrestant.Visible = True
                tempsrestant.Text = "Temps restant : " + heures + minutes + secondes

                ' The caption puts the bar's percent before the title, as in "25% - " followed by
                ' nom.
                Me.Text = ProgressBar1.Value & "%" & " - " & nom

            End If
        Catch

        End Try
    End Sub

    Public Function termine()

        If cancelled Then
            Me.Text = nom
            ' Takes back the one that start added after the cancelled run, and a result of "-1" is
            ' set back to 0.
            If IsNumeric(fencode.Text) Then fencode.Text -= 1
            If fencode.Text = "-1" Then
                fencode.Text = 0
            End If

            If CheckBox3.Checked = False Then
                dest.Text = "Identique à la source"
            End If
            tempsrestant.Visible = False

            parcourir.Enabled = True
            demarrer.Enabled = True
            vider.Enabled = True
            CheckBox2.Enabled = True
            CheckBox3.Enabled = True
            cancel.Enabled = False
            ComboBox1.Enabled = True

            dest.Enabled = True

            ProgressBar1.Value = 0

            boxencode.ForeColor = Color.Firebrick
            boxencode.Text = "Encodage annulé"
            cancelled = False
            ' entrelace and tff must be cleared because framedata's loop stops as soon as both
            ' hold a value; stale values would end the next scan after its first line.
            entrelace = Nothing
            tff = Nothing
        Else
            ' On the finished path the bar is forced to 100 and a sound plays in the background.
            Me.Text = "100% - " + nom
            ProgressBar1.Value = 100
            boxencode.ForeColor = Color.Firebrick

            If CheckBox3.Checked = False Then
                dest.Text = "Identique à la source"
            End If

            tempsrestant.Visible = False
            parcourir.Enabled = True
            demarrer.Enabled = True
            vider.Enabled = True
            CheckBox2.Enabled = True
            CheckBox3.Enabled = True
            cancel.Enabled = False
            ComboBox1.Enabled = True
            entrelace = Nothing
            tff = Nothing
            dest.Enabled = True
            My.Computer.Audio.Play(My.Resources.newalert, AudioPlayMode.Background)
        End If
        Return 0
    End Function

    Private Sub ffmpegshow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ffmpegshow.Click
        ' The raw-output text box and the progress bar swap visibility, and the menu check mark
        ' records which of the two is shown.
        If ffmpegshow.Checked = False Then
            ffmpeg.Visible = True
            ffmpegshow.Checked = True
            ProgressBar1.Visible = False
        ElseIf ffmpegshow.Checked = True Then
            ffmpeg.Visible = False
            ffmpegshow.Checked = False
            ProgressBar1.Visible = True
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' From 1000 items on the label is abbreviated by integer division, so 2500 shows "2k".
        Label2.Text = ListBox1.Items.Count

        ' Converts only while the text is numeric, so once it reads "1k" it stays as it is.
        If IsNumeric(fencode.Text) AndAlso fencode.Text >= 1000 Then
            fencode.Text = (fencode.Text \ 1000) & "k"
        End If

        If ListBox1.Items.Count = 1000 Or ListBox1.Items.Count > 1000 Then
            Label2.Text = (ListBox1.Items.Count \ 1000) & "k"
        End If

        ' Runs on every tick, so Form2 follows changes of ComboBox1: each preset enables only the
        ' Form2 options it uses, and a preset name not listed leaves the controls as they were.
        If ComboBox1.Text = "demo" Or ComboBox1.Text = "tous" Then
            Form2.DNxHD.Enabled = True
            Form2.vignettes.Enabled = True
            Form2.timelapse.Enabled = True
            Form2.h264.Enabled = True
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = True

        ElseIf ComboBox1.Text = "DNxHD 36" Or ComboBox1.Text = "DNxHD 120" Or ComboBox1.Text = "DNxHD 185 X" Then
            Form2.DNxHD.Enabled = True
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "H.264 (très bas débit)" Or ComboBox1.Text = "H.264 (bas débit)" Or ComboBox1.Text = "H.264 (débit standard)" Or ComboBox1.Text = "H.264 (très haut débit)" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = False
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "WAV" Or ComboBox1.Text = "DVD" Or ComboBox1.Text = "MP3" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "Image vidéo" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = True
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "Apple ProRes 422" Or ComboBox1.Text = "Apple ProRes 422 HQ" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "Loudness" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "Timelapse" Then
            ' For Timelapse, h264 is disabled only when Form2.auto is set; otherwise it keeps its
            ' previous state.
            If Form2.auto <> Nothing Then
                Form2.h264.Enabled = False
            End If
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = True
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = False
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "H.264 (paramétrable)" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = True
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "DV PAL" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "AC3 vers PCM" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = False
            Form2.qtjpeg.Enabled = False

        ElseIf ComboBox1.Text = "QT JPEG" Then
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = True

        End If
    End Sub
End Class
