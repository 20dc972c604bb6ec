' Keeps Form1's controls in step with the chosen preset and with the encoding state. termine runs
' when an encode stops. After a cancel it restores the form and clears the shared cancelled flag;
' otherwise it marks completion at 100% with a sound. In both cases it then re-enables the inputs
' and options that fit the preset in ComboBox1. Timer1_Tick reads that same preset text on every
' tick to mirror progress to the taskbar, relabel the filter field, show the file counts and
' enable the matching Form2 option groups, so it can overwrite the ComboBox2 state that termine
' sets. ffmpegshow_Click swaps the progress bar for the ffmpeg output view.
Imports Microsoft.Win32
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Taskbar
Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Runs once an encode stops, and the cancelled flag picks the branch. The return type is
    ''' untyped, so it returns Object, and every path returns 0.
    ''' </summary>
    Function termine()
        If cancelled Then
            ' The title drops any percentage prefix and goes back to nom.
            Me.Text = nom
            ' The cancelled file is taken off the count while the label holds plain digits, not
            ' the thousands form. A count of 0 would fall to -1, so it is clamped back to 0.
            If IsNumeric(fencode.Text) Then fencode.Text = fencode.Text - 1
            If fencode.Text = "-1" Then
                fencode.Text = 0
            End If
            tempsrestant.Visible = False
            parcourir.Enabled = True
            demarrer.Enabled = True
            vider.Enabled = True
            ComboBox1.Enabled = True
            dest.Enabled = True
            ProgressBar1.Value = 0
            boxencode.ForeColor = Color.Firebrick
            boxencode.Text = "Encodage annulé"
            ' Cleared here so the next run counts as finished unless it is cancelled again.
            cancelled = False
        Else
            ' On success the title and bar are forced to 100% whatever value was last reported.
            ' The alert plays in the background, so the UI is not held up while it sounds.
            Me.Text = "100% - " & nom
            ProgressBar1.Value = 100
            boxencode.ForeColor = Color.Firebrick
            tempsrestant.Visible = False
            parcourir.Enabled = True
            demarrer.Enabled = True
            vider.Enabled = True
            ComboBox1.Enabled = True
            dest.Enabled = True
            My.Computer.Audio.Play(My.Resources.newalert, AudioPlayMode.Background)
        End If
        ' Both branches end here: cancel is locked again, and entrelace and tff are cleared so
        ' they do not carry over into the next encode.
        cancel.Enabled = False
        entrelace = Nothing
        tff = Nothing
        ' The destination goes back to the source default unless CheckBox3 is checked; the Web
        ' vidéo and CD RIP presets keep their destination.
        If CheckBox3.Checked = False And ComboBox1.Text <> "Web vidéo" And ComboBox1.Text <> "CD RIP" Then
            dest.Text = "Identique à la source"
        End If
        ' ComboBox2 is offered only for the five H.264 presets.
        If ComboBox1.Text = "H.264 (très bas débit)" Or ComboBox1.Text = "H.264 (bas débit)" Or ComboBox1.Text = "H.264 (débit standard)" Or ComboBox1.Text = "H.264 (très haut débit)" Or ComboBox1.Text = "H.264 (paramétrable)" Then
            ComboBox2.Enabled = True
        Else
            ComboBox2.Enabled = False
        End If

        ' Loudness and the two DVD presets lock both check boxes, Web vidéo leaves only CheckBox3
        ' usable, and every other preset unlocks both.
        If ComboBox1.Text = "Loudness" Or ComboBox1.Text = "DVD" Or ComboBox1.Text = "DVD RIP" Then
            CheckBox2.Enabled = False
            CheckBox3.Enabled = False
        ElseIf ComboBox1.Text = "Web vidéo" Then
            CheckBox2.Enabled = False
            CheckBox3.Enabled = True
        Else
            CheckBox2.Enabled = True
            CheckBox3.Enabled = True
        End If

        Return 0
    End Function

    ''' <summary>
    ''' ffmpeg and ProgressBar1 take turns: exactly one is visible, and the menu item's check mark
    ''' is flipped by hand to record which one is showing.
    ''' </summary>
    Private Sub ffmpegshow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ffmpegshow.Click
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

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Taskbar progress is pushed only when the OS name contains "7" and the bar is above 0, so
        ' an idle bar leaves the taskbar alone. The value is given out of 100, matching the bar's
        ' range.
        If My.Computer.Info.OSFullName.Contains("7") And ProgressBar1.Value > 0 And ProgressBar1.Value <> 0 Then
            TaskbarManager.Instance.SetProgressValue(ProgressBar1.Value, 100)
        End If

        ' Each H.264 clause is paired with a non-empty list, because And binds tighter than Or.
        ' With files queued, the label reads "Ext. :" and ComboBox2 follows demarrer. It is locked
        ' while demarrer is disabled and unlocked once termine re-enables demarrer.
        If ComboBox1.Text = "H.264 (très bas débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (bas débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (débit standard)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (très haut débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (paramétrable)" And ListBox1.Items.Count > 0 Then
            filter.Size = New System.Drawing.Size(37, 13)
            filter.Location = New System.Drawing.Point(169, 22)
            filter.Text = "Ext. :"
            If demarrer.Enabled = True Then
                ComboBox2.Enabled = True
            Else
                ComboBox2.Enabled = False
            End If
        ElseIf ListBox1.Items.Count > 0 Or ComboBox1.Text = "DVD RIP" Or ComboBox1.Text = "Web vidéo" Or ComboBox1.Text = "CD RIP" Then
            filter.Size = New System.Drawing.Size(43, 13)
            filter.Location = New System.Drawing.Point(163, 22)
            filter.Text = "Filtre :"
            ComboBox2.Enabled = False

        Else
            filter.Size = New System.Drawing.Size(43, 13)
            filter.Location = New System.Drawing.Point(163, 22)
            filter.Text = "Filtre :"
            ComboBox2.Enabled = True
        End If

        ' Label2 is rebuilt from the item count on every tick, so unlike fencode it goes back to
        ' plain digits when the list drops below 1000.
        Label2.Text = ListBox1.Items.Count
        ' Once a count reaches 1000 it is shown in thousands with integer division, so 2500
        ' becomes "2k"; the count then stays in that form, which no step reads as a number.
        If IsNumeric(fencode.Text) AndAlso fencode.Text >= 1000 Then
            fencode.Text = CLng(fencode.Text) \ 1000 & "k"
        End If
        ' This uses the same integer division as fencode, so 1999 items show "1k".
        If ListBox1.Items.Count = 1000 Or ListBox1.Items.Count > 1000 Then
            Label2.Text = ListBox1.Items.Count \ 1000 & "k"
        End If

        ' Each preset enables only the Form2 option groups it uses. A preset not named in this
        ' chain leaves the previous enabled states untouched. Form2 is reached through its default
        ' instance.
        If ComboBox1.Text = "demo" Or ComboBox1.Text = "tous" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = True
            Form2.vignettes.Enabled = True
            Form2.timelapse.Enabled = True
            Form2.h264.Enabled = True
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = True
            settings.Enabled = True

        ElseIf ComboBox1.Text = "DNxHD 36" Or ComboBox1.Text = "DNxHD 120" Or ComboBox1.Text = "DNxHD 185 X" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = True
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "H.264 (très bas débit)" Or ComboBox1.Text = "H.264 (bas débit)" Or ComboBox1.Text = "H.264 (débit standard)" Or ComboBox1.Text = "H.264 (très haut débit)" Or ComboBox1.Text = "AC3 vers PCM" Or ComboBox1.Text = "Web vidéo" Or ComboBox1.Text = "CD RIP" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = False
            Form2.qtjpeg.Enabled = False
            ' These three presets have no settings of their own. The window shrinks to its minimum
            ' size, Form2 closes, and the settings button gets its caption back and is disabled.
            If ComboBox1.Text = "AC3 vers PCM" Or ComboBox1.Text = "Web vidéo" Or ComboBox1.Text = "CD RIP" Then
                Me.Size = Me.MinimumSize
                Form2.Close()
                settings.Text = "Paramètres >>"
                settings.Enabled = False
            Else
                settings.Enabled = True
            End If

        ElseIf ComboBox1.Text = "WAV" Or ComboBox1.Text = "MP3" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "Image vidéo" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = True
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "Apple ProRes 422" Or ComboBox1.Text = "Apple ProRes 422 HQ" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True
        ElseIf ComboBox1.Text = "Loudness" Then
            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True
        ElseIf ComboBox1.Text = "Timelapse" Then

            ' Timelapse is the only preset that sorts the list, so its files are taken in the
            ' ListBox's alphabetical order. Every other branch turns sorting off again.
            ListBox1.Sorted = True
            ' h264 is disabled only when Form2.auto is set; otherwise its enabled state stays as
            ' it was.
            If Form2.auto <> Nothing Then Form2.h264.Enabled = False
            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = True
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = False
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True
        ElseIf ComboBox1.Text = "H.264 (paramétrable)" Then
            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = True
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "DV PAL" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "DVD" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "DVD RIP" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = False
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = False
            settings.Enabled = True

        ElseIf ComboBox1.Text = "QT JPEG" Then

            ListBox1.Sorted = False

            Form2.DNxHD.Enabled = False
            Form2.vignettes.Enabled = False
            Form2.timelapse.Enabled = False
            Form2.h264.Enabled = False
            Form2.timecode.Enabled = True
            Form2.pointentree.Enabled = True
            Form2.qtjpeg.Enabled = True
            settings.Enabled = True

        End If

        ' The start button's caption follows the preset. choix is locked for DVD RIP, CD RIP and
        ' Web vidéo and unlocked for every other preset.
        If ComboBox1.Text = "DVD RIP" Then
            demarrer.Text = "R" & [Char].ConvertFromUtf32(233) & "cup" & [Char].ConvertFromUtf32(233) & "rer le DVD"
            choix.Enabled = False
        ElseIf ComboBox1.Text = "CD RIP" Then
            demarrer.Text = "R" & [Char].ConvertFromUtf32(233) & "cup" & [Char].ConvertFromUtf32(233) & "rer le CD"
            choix.Enabled = False
        ElseIf ComboBox1.Text = "Web vidéo" Then
            demarrer.Text = "T" & [Char].ConvertFromUtf32(233) & "l" & [Char].ConvertFromUtf32(233) & "charger une vidéo web"
            choix.Enabled = False
        ElseIf ComboBox1.Text = "Loudness" Then
            choix.Enabled = True
            demarrer.Text = "Démarrer l'analyse"

        Else
            choix.Enabled = True
            demarrer.Text = "Démarrer l'encodage"
        End If

    End Sub

End Class
