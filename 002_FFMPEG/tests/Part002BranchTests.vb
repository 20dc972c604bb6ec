''' <summary>The branches that part 002's encoders rest on: an existing output, the burnt-in
''' timecode, two passes with a crop, and the 25 fps choice.</summary>
Public Class Part002BranchTests

    ''' <summary>
    ''' Two sources are queued while clip.wav, the WAV name of the first, already exists. Answering
    ''' No to the overwrite question must end the whole run: the old file keeps its text, autre.mp4
    ''' gets no WAV and no temp folder is left.
    ''' </summary>
    <Fact>
    Public Sub An_existing_output_kept_stops_the_run()
        Dim dir As String = NewFolder("keep")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        Dim other As String = MakeClip(dir, "autre.mp4")
        File.WriteAllText(Path.Combine(dir, "clip.wav"), "gardé")
        Answers("Voulez-vous écraser le fichier ?") = DialogResult.No
        ' The box is answered after a user's pause, once demarrer has locked the window; answered
        ' at once, the worker's cancel click could come before the cancel button is enabled.
        Hold = 1000
        OnForm(Sub(f)
                   Encode(f, "WAV", clip, other)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
        Assert.Equal("gardé", File.ReadAllText(Path.Combine(dir, "clip.wav")))
        Assert.False(File.Exists(Path.Combine(dir, "autre.wav")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
    End Sub

    ''' <summary>
    ''' DV and then QT JPEG run in the same window, but the timecode boxes are set only for DV. The
    ''' _TC in the QT JPEG output name therefore shows those settings carried over to the second
    ''' mode.
    ''' </summary>
    <Fact>
    Public Sub Timecode_is_burnt_into_DV_and_QT_JPEG()
        Dim dir As String = NewFolder("timecode")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "DV PAL"
                   f.settings.PerformClick()
                   ' The boxes below are set only after Form2 shows DV's controls, with timecode
                   ' enabled and h264 disabled.
                   WaitFor(f, Function() Form2.timecode.Enabled AndAlso Not Form2.h264.Enabled)
                   Form2.tc.Checked = True
                   Form2.tc1.Text = "10"
                   Form2.Button8.PerformClick()
                   StartAndWait(f)
                   Assert.Equal("Encodage en DV PAL terminé !", f.boxencode.Text)
                   f.ComboBox1.Text = "QT JPEG"
                   ' Only ComboBox1 changes here, so the wait confirms that Form2 has followed the
                   ' new mode before jpixels is set.
                   WaitFor(f, Function() Form2.qtjpeg.Enabled)
                   SetValue(f, Form2.jpixels, "Source", Form2.bjpeg)
                   StartAndWait(f)
                   Assert.Equal("Encodage en QT JPEG terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip_DV_TC.mov")))
        Assert.True(File.Exists(Path.Combine(dir, "clip_QT_JPEG_TC.mov")))
    End Sub

    ''' <summary>
    ''' Two passes and crop are both on, so the output is named _2pass and its picture must come out
    ''' at 320x134, the size left by the crop.
    ''' </summary>
    <Fact>
    Public Sub H264_parametrable_crops_in_two_passes()
        Dim dir As String = NewFolder("twopass")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "H.264 (paramétrable)"
                   SetValue(f, Form2.vpixels, "Source", Form2.Button4)
                   SetValue(f, Form2.vdebit, "300", Form2.Button3)
                   SetValue(f, Form2.vaudio, "96", Form2.Button5)
                   Form2.passages.Checked = True
                   Form2.crop.Checked = True
                   StartAndWait(f)
                   Assert.Equal("Encodage en H.264 terminé !", f.boxencode.Text)
               End Sub)
        ' ffprobe prints width and height joined by x with no section prefix, such as 320x134;
        ' Trim drops the line end before the comparison.
        Assert.Equal("320x134", Run("ffprobe", "-v error -show_entries stream=width,height -of csv=s=x:p=0 """ & Path.Combine(dir, "clip_H.264_2pass.mp4") & """").Trim())
    End Sub

    ''' <summary>
    ''' The source is made at 30 fps, so a 25/1 frame rate in the DNxHD 120 output can only come
    ''' from the fps box.
    ''' </summary>
    <Fact>
    Public Sub DNxHD_is_made_at_25_fps_when_asked()
        Dim dir As String = NewFolder("fps")
        Dim clip As String = MakeClip(dir, "clip.mov", 1, "-s 1920x1080 -r 30 -pix_fmt yuv420p")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "DNxHD 120"
                   f.settings.PerformClick()
                   WaitFor(f, Function() Form2.DNxHD.Enabled AndAlso Not Form2.h264.Enabled)
                   Form2.fps.Checked = True
                   StartAndWait(f)
                   Assert.Equal("Encodage en DNxHD 120 terminé !", f.boxencode.Text)
               End Sub)
        ' r_frame_rate is printed as a fraction, so 25 fps reads as 25/1.
        Assert.Equal("25/1", Run("ffprobe", "-v error -select_streams v -show_entries stream=r_frame_rate -of csv=p=0 """ & Path.Combine(dir, "clip_DNxHD_120.mov") & """").Trim())
    End Sub

    <Fact>
    Public Sub Each_file_of_a_DNxHD_batch_keeps_its_own_interlacing()
        ' One value per batch file, in list order: the first must read "1" and the second "0", so
        ' the first file's value must not carry over to the second.
        Assert.Equal({"1", "0"}, InterlacingOfABatch("entrelace"))
    End Sub

    ''' <summary>
    ''' The text file named abime.mp4 is queued first and cannot be decoded. The overall status is
    ''' still "Encodage annulé", but the error box is shown and clip_DV.mov is written for the
    ''' second source.
    ''' </summary>
    <Fact>
    Public Sub A_file_that_fails_leaves_the_next_one_encoded()
        Dim dir As String = NewFolder("echec")
        Dim broken As String = Path.Combine(dir, "abime.mp4")
        File.WriteAllText(broken, "pas une vidéo")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   Encode(f, "DV PAL", broken, clip)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
        ' Each entry of Shown() is a box's title and message joined by |.
        Assert.Contains("Erreur|Problème d'encodage", Shown())
        Assert.True(File.Exists(Path.Combine(dir, "clip_DV.mov")))
    End Sub

    <Fact>
    Public Sub Timecode_moved_back_by_the_in_point_shows_as_entered_on_the_first_image_kept()
        ' The still picture cut at 1.5 s (more seconds than the timecode has, between two images)
        ' starts on 10:00:00:00, as the whole one does.
        Dim images() As String = FirstImagesWithTimecode("decale", "fixe_DV_TC.mov",
                                                         Sub(f)
                                                             f.ComboBox1.Text = "DV PAL"
                                                             f.settings.PerformClick()
                                                             ' This is the same wait as in the DV and QT JPEG
                                                             ' test, so Form2 shows DV's timecode control before
                                                             ' the helper goes on.
                                                             WaitFor(f, Function() Form2.timecode.Enabled AndAlso Not Form2.h264.Enabled)
                                                         End Sub, 0, 0, 1, 500, 0, 0, 1, 0)
        Assert.Equal(images(0), images(1))
    End Sub

    <Fact>
    Public Sub A_file_dropped_as_the_destination_ends_the_run_without_success()
        Dim dir As String = NewFolder("fichierdest")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   ' The dropped item is the clip file itself, not a folder, so dest holds a file
                   ' path when the WAV run starts.
                   Raise(f.dest, "OnDragDrop", Dropping(clip))
                   Encode(f, "WAV", clip)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
    End Sub
End Class
