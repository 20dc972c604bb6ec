''' <summary>Part 001's window jobs and the modes that take their values from the settings panel.</summary>
Public Class Part001WindowTests

    <Fact>
    Public Sub Drops_fill_the_list_and_the_destination_and_clear_empties_it()
        Dim dir As String = NewFolder("drop001")
        Dim outputs As String = Directory.CreateDirectory(Path.Combine(dir, "sorties")).FullName
        Directory.CreateDirectory(Path.Combine(dir, "dossier", "sous"))
        File.WriteAllText(Path.Combine(dir, "dossier", "a.mp4"), "")
        File.WriteAllText(Path.Combine(dir, "dossier", "sous", "b.mp4"), "")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        ' The file that the browse dialog will return is set before the window opens, so parcourir
        ' later adds clip to the emptied list.
        ChooseInDialog(clip)
        OnForm(Sub(f)
                   ' Only a.mp4, directly inside the dropped folder, is listed; b.mp4 in its
                   ' subfolder sous is left out.
                   Raise(f.ListBox1, "OnDragDrop", Dropping(Path.Combine(dir, "dossier")))
                   Assert.Equal({Path.Combine(dir, "dossier", "a.mp4")}, f.ListBox1.Items.Cast(Of String)())
                   f.vider.PerformClick()
                   Assert.Equal(0, f.ListBox1.Items.Count)
                   f.parcourir.PerformClick()
                   ' Dropping a folder on dest checks CheckBox3, so the MP3 output goes to sorties
                   ' rather than beside the source.
                   Raise(f.dest, "OnDragDrop", Dropping(outputs))
                   Assert.True(f.CheckBox3.Checked)
                   Encode(f, "MP3")
                   ' The run is waited on until Label2, which vider reset to 0, reads "1", and
                   ' only then is the status read.
                   WaitFor(f, Function() f.Label2.Text = "1")
                   Assert.Equal("Conversion en MP3 terminée !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(outputs, "clip.mp3")))
    End Sub

    <Fact>
    Public Sub Cancel_stops_the_encode_and_an_existing_output_kept_stops_the_run()
        Dim dir As String = NewFolder("cancel001")
        ' The clip is made larger than in the other tests so that the DNxHD 185 X encode is still
        ' running when cancel is clicked.
        Dim clip As String = MakeClip(dir, "clip.mp4", 60, "-s 1920x1080")
        File.WriteAllText(Path.Combine(dir, "clip.mp3"), "gardé")
        ' Refusing to overwrite the existing clip.mp3 ends the MP3 run as cancelled before any
        ' encode, and the kept file is checked at the end.
        Answers("Voulez-vous écraser le fichier ?") = DialogResult.No
        ' The box is answered after a user's pause, once demarrer has locked the window; answered
        ' at once, the worker's cancel click could come before the cancel button is enabled.
        Hold = 1000
        OnForm(Sub(f)
                   Encode(f, "MP3", clip)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
                   f.ComboBox1.Text = "DNxHD 185 X"
                   f.demarrer.PerformClick()
                   ' ffmpeg prints "time=" in its progress lines, so this waits until the DNxHD
                   ' encode has really started before cancelling.
                   WaitFor(f, Function() f.ffmpeg.Text IsNot Nothing AndAlso f.ffmpeg.Text.Contains("time="))
                   f.cancel.PerformClick()
                   ' The status is read only after demarrer is enabled again, when the run has
                   ' ended.
                   WaitFor(f, Function() f.demarrer.Enabled)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
        Assert.Equal("gardé", File.ReadAllText(Path.Combine(dir, "clip.mp3")))
        ' Neither a partial DNxHD file nor a working folder may remain after the cancel.
        Assert.False(File.Exists(Path.Combine(dir, "clip_DNxHD_185_X.mov")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
    End Sub

    <Fact>
    Public Sub Settings_panel_gives_H264_a_preset_kept_when_it_is_opened_again()
        Dim dir As String = NewFolder("param001")
        Dim clip As String = MakeClip(dir, "clip.mov")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "H.264 (débit standard)"
                   ' Opening the settings while a fixed H.264 mode is selected switches the list
                   ' to H.264 (paramétrable) and fills the resolution, video bitrate and audio
                   ' bitrate with that mode's values.
                   f.settings.PerformClick()
                   Assert.Equal("H.264 (paramétrable)", f.ComboBox1.Text)
                   Assert.Equal({"Source", "20000", "320"}, {Form2.pixels, Form2.debit, Form2.audio})
                   ' Two passes change the output name to clip_H.264_2pass.mp4, which is checked
                   ' after the window closes.
                   Form2.passages.Checked = True
                   StartAndWait(f)
                   Assert.Equal("Encodage en H.264 terminé !", f.boxencode.Text)
                   ' The first click closes the panel, so its button reads "Paramètres >>"; the
                   ' second click reopens it, and the two-pass choice and the 20000 bitrate, still
                   ' locked, must have survived.
                   f.settings.PerformClick()
                   Assert.Equal("Paramètres >>", f.settings.Text)
                   f.settings.PerformClick()
                   Assert.True(Form2.passages.Checked)
                   Assert.Equal("20000", Form2.vdebit.Text)
                   Assert.False(Form2.vdebit.Enabled)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip_H.264_2pass.mp4")))
    End Sub

    <Fact>
    Public Sub In_and_out_points_cut_the_video_image()
        Dim dir As String = NewFolder("inout001")
        Dim clip As String = MakeClip(dir, "clip.mp4", 3)
        ' As in the timecode test below, the first four values give the start and the last four
        ' the length, so the image is cut from 1 s for 1 s.
        InAndOut(0, 0, 1, 0, 0, 0, 1, 0)
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "Image vidéo"
                   ' Without a size, demarrer_Click refuses Image vidéo and opens the settings
                   ' panel, so a 160x120 size is set first.
                   SetValue(f, Form2.vsize, "160x120", Form2.Button2)
                   Form2.inandout.Checked = True
                   StartAndWait(f)
                   Assert.Equal("Création d'image vidéo terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip.jpg")))
    End Sub

    <Fact>
    Public Sub Loudness_shows_the_measured_value_of_each_file()
        Dim dir As String = NewFolder("loudness001")
        Dim clips() As String = {MakeClip(dir, "un.mp4", 1), MakeClip(dir, "deux.mp4", 1)}
        ' Each file's result is followed by a save question, answered No here.
        Answers("Voulez-vous sauvegarder le résultat ?") = DialogResult.No
        ' Each box is left open while ffmpeg ends its analysis, as a user reading it does.
        Hold = 2000
        OnForm(Sub(f)
                   Encode(f, "Loudness", clips)
                   Assert.Equal("Analyse terminée !", f.boxencode.Text)
               End Sub)
        ' Measured results begin with "Analyse Loudness|Loudness : -", and boxes holding "-70.0"
        ' are not counted, which leaves one per file, two in all, each ending in dBLUFS.
        Dim measured = Shown().Where(Function(m) m.StartsWith("Analyse Loudness|Loudness : -") AndAlso Not m.Contains("-70.0"))
        Assert.Equal(2, measured.Count())
        Assert.All(measured, Sub(m) Assert.EndsWith(" dBLUFS", m))
    End Sub

    <Fact>
    Public Sub Timelapse_and_media_info_run_from_the_window()
        Dim dir As String = NewFolder("timelapse001")
        ' ffmpeg's test pattern source writes 10 still JPEG images, photo01.jpg to photo10.jpg,
        ' into the folder.
        Run("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=320x240:rate=25 -frames:v 10 """ & dir & "/photo%02d.jpg""")
        OnForm(Sub(f)
                   f.ListBox1.Items.AddRange(Directory.GetFiles(dir))
                   f.ListBox1.SelectedIndex = 0
                   ' Media info on the selected first image opens a single tab that names JPEG,
                   ' and the list's context menu is the info menu that ListBox1_MouseDown shows.
                   f.mediainfo.PerformClick()
                   Assert.Equal(1, Form5.TabControl1.TabPages.Count)
                   Assert.Contains("JPEG", Form5.TabControl1.TabPages(0).Controls(0).Text)
                   Assert.Same(f.info, f.ListBox1.ContextMenuStrip)
                   f.settings.PerformClick()
                   ' Each value is entered and confirmed with its own button: source resolution, a
                   ' 2000 video bitrate and 10 images a second, with compression checked.
                   SetValue(f, Form2.vpixels, "Source", Form2.Button4)
                   SetValue(f, Form2.vdebit, "2000", Form2.Button3)
                   SetValue(f, Form2.frame, "10", Form2.Button6)
                   Form2.compress.Checked = True
                   Encode(f, "Timelapse")
                   Assert.Equal("Timelapse terminé !", f.boxencode.Text)
               End Sub)
        ' Each of the 10 images is one frame at the chosen 10 images a second.
        Assert.Equal("10/1,10", Run("ffprobe", "-v error -count_frames -show_entries stream=avg_frame_rate,nb_read_frames -of csv=p=0 """ & Path.Combine(dir, "Timelapse.mp4") & """").Trim())
    End Sub

    <Fact>
    Public Sub Each_file_of_a_DNxHD_batch_keeps_its_own_interlacing()
        ' The batch's two files must report "1" then "0"; demarrer_Click clears entrelace only
        ' once per run, so a value carried from the first file to the second would show as
        ' "1","1".
        Assert.Equal({"1", "0"}, InterlacingOfABatch("entrelace001"))
    End Sub

    <Fact>
    Public Sub QT_JPEG_timecode_moved_back_by_the_in_point_shows_as_entered_on_the_first_image_kept()
        ' Cut at 1.5 s with no length, the still picture starts on 10:00:00:00 as the whole one does.
        Dim images() As String = FirstImagesWithTimecode("decale001", "fixe_QT_JPEG_TC.mov",
                                                         Sub(f)
                                                             f.ComboBox1.Text = "QT JPEG"
                                                             SetValue(f, Form2.jpixels, "Source", Form2.bjpeg)
                                                         End Sub, 0, 0, 1, 500, 0, 0, 0, 0)
        Assert.Equal(images(0), images(1))
    End Sub

    <Fact>
    Public Sub A_file_dropped_as_the_destination_ends_the_run_without_success()
        Dim dir As String = NewFolder("fichierdest001")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   ' With a file path dropped on dest, the MP3 run must end as cancelled rather
                   ' than report success.
                   Raise(f.dest, "OnDragDrop", Dropping(clip))
                   Encode(f, "MP3", clip)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub Timelapse_in_two_passes_asks_before_overwriting_and_the_next_run_numbers_from_one()
        Dim dir As String = NewFolder("timelapse2pass001")
        Run("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=320x240:rate=25 -frames:v 10 """ & dir & "/photo%02d.jpg""")
        File.WriteAllText(Path.Combine(dir, "Timelapse_2pass.mp4"), "ancien")
        ' Refusing to overwrite the old Timelapse_2pass.mp4 ends the first run as cancelled and
        ' leaves the file as it was.
        Answers("Voulez-vous écraser le fichier ?") = DialogResult.No
        ' The box is answered after a user's pause, once demarrer has locked the window.
        Hold = 1000
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   SetValue(f, Form2.vpixels, "Source", Form2.Button4)
                   SetValue(f, Form2.vdebit, "2000", Form2.Button3)
                   SetValue(f, Form2.frame, "10", Form2.Button6)
                   Form2.compress.Checked = True
                   Form2.passages.Checked = True
                   Encode(f, "Timelapse", Directory.GetFiles(dir, "*.jpg"))
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
                   f.ListBox1.Items.Clear()
                   ' The second run takes its images from the photos folder that the first run
                   ' left in dir; its numbered copies go to photos\photos starting at 000001, and
                   ' its output lands in photos.
                   Encode(f, "Timelapse", Directory.GetFiles(Path.Combine(dir, "photos")))
                   Assert.Equal("Timelapse terminé !", f.boxencode.Text)
               End Sub)
        Assert.Contains("Le fichier Timelapse_2pass.mp4 existe déjà|Voulez-vous écraser le fichier ?", Shown())
        Assert.Equal("ancien", File.ReadAllText(Path.Combine(dir, "Timelapse_2pass.mp4")))
        Assert.True(File.Exists(Path.Combine(dir, "photos", "photos", "000001.jpg")))
        Assert.True(File.Exists(Path.Combine(dir, "photos", "Timelapse_2pass.mp4")))
    End Sub
End Class
