''' <summary>Part 002's encoding modes, each started from the window on made media.</summary>
Public Class Part002ModeTests

    ''' <summary>
    ''' Each row gives a mode, the source file name, the ffmpeg options used to make it, the
    ''' expected output name and the final status. AC3 vers PCM, for example, takes an mkv with AC3
    ''' audio and writes clip.mp4.
    ''' </summary>
    <Theory>
    <InlineData("MP3", "clip.mp4", "", "clip.mp3", "Conversion en MP3 terminée !")>
    <InlineData("AC3 vers PCM", "clip.mkv", "-c:a ac3", "clip.mp4", "Conversion en PCM terminée !")>
    <InlineData("Apple ProRes 422", "clip.mp4", "", "clip_ProRes_422.mov", "Encodage en Apple ProRes terminé !")>
    <InlineData("Apple ProRes 422 HQ", "clip.mp4", "", "clip_ProRes_422_HQ.mov", "Encodage en Apple ProRes terminé !")>
    <InlineData("DV PAL", "clip.mp4", "", "clip_DV.mov", "Encodage en DV PAL terminé !")>
    <InlineData("H.264 (très bas débit)", "clip.mov", "", "clip_H.264.mp4", "Encodage en H.264 terminé !")>
    <InlineData("H.264 (bas débit)", "clip.mov", "", "clip_H.264.mp4", "Encodage en H.264 terminé !")>
    <InlineData("H.264 (débit standard)", "clip.mov", "", "clip_H.264.mp4", "Encodage en H.264 terminé !")>
    <InlineData("H.264 (très haut débit)", "clip.mov", "", "clip_H.264.mp4", "Encodage en H.264 terminé !")>
    <InlineData("DNxHD 36", "clip.mov", "-s 1920x1080", "clip_DNxHD_36.mov", "Encodage en DNxHD 36 terminé !")>
    <InlineData("DNxHD 120", "clip.mov", "-s 1920x1080", "clip_DNxHD_120.mov", "Encodage en DNxHD 120 terminé !")>
    <InlineData("DNxHD 185 X", "clip.mov", "-s 1920x1080", "clip_DNxHD_185_X.mov", "Encodage en DNxHD 185 X terminé !")>
    Public Sub Mode_writes_its_output_beside_each_source_and_opens_its_folder(ByVal mode As String, ByVal source As String, ByVal sourceOptions As String, ByVal output As String, ByVal status As String)
        ' Spaces and parentheses are dropped from the folder name, so "H.264 (très bas débit)"
        ' gives H.264trèsbasdébit.
        Dim dir As String = NewFolder(mode.Replace(" ", "").Replace("(", "").Replace(")", ""))
        Dim clip As String = MakeClip(dir, source, 1, sourceOptions)
        ' The second source swaps clip for autre and uses the same options, so clip.mkv becomes
        ' autre.mkv.
        Dim other As String = MakeClip(dir, source.Replace("clip", "autre"), 1, sourceOptions)
        ' A folder of the user's named temp stands beside the sources.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "temp")).FullName, "mien.txt"), "à moi")
        Dim opened() As String = FoldersOpened(Sub() OnForm(Sub(f)
                                                                 ' CheckBox2 is checked before the run, and the
                                                                 ' folders opened are then expected to be dir, once
                                                                 ' for each of the two sources.
                                                                 f.CheckBox2.Checked = True
                                                                 Encode(f, mode, clip, other)
                                                                 Assert.Equal(status, f.boxencode.Text)
                                                                 Assert.Equal("2", f.fencode.Text)
                                                             End Sub))
        Assert.Equal({dir, dir}, opened)
        Assert.True(File.Exists(Path.Combine(dir, output)), output & " manque")
        ' The second output follows the same swap, so clip_DV.mov becomes autre_DV.mov.
        Assert.True(File.Exists(Path.Combine(dir, output.Replace("clip", "autre"))))
        ' The user's temp folder and its file must be left as they were, and no temp1 may be made
        ' beside them.
        Assert.Equal("à moi", File.ReadAllText(Path.Combine(dir, "temp", "mien.txt")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp1")))
    End Sub

    ''' <summary>
    ''' The first run, with no resolution chosen, shows the resolution box and leaves settings
    ''' reading "&lt;&lt; Paramètres". Only after the size and the two rates are set does the second
    ''' run write a 160x120 clip_H.264.mp4.
    ''' </summary>
    <Fact>
    Public Sub H264_parametrable_asks_for_a_resolution_then_encodes_with_the_settings()
        Dim dir As String = NewFolder("h264param")
        Dim clip As String = MakeClip(dir, "clip.mov")
        OnForm(Sub(f)
                   Encode(f, "H.264 (paramétrable)", clip)
                   Assert.Contains("Problème de résolution|Vous devez choisir une résolution", Shown())
                   Assert.Equal("<< Paramètres", f.settings.Text)
                   SetValue(f, Form2.vpixels, "160x120", Form2.Button4)
                   SetValue(f, Form2.vdebit, "300", Form2.Button3)
                   SetValue(f, Form2.vaudio, "96", Form2.Button5)
                   StartAndWait(f)
                   Assert.Equal("Encodage en H.264 terminé !", f.boxencode.Text)
               End Sub)
        Assert.Contains("160x120", Run("ffprobe", "-v error -show_entries stream=width,height -of csv=s=x:p=0 """ & Path.Combine(dir, "clip_H.264.mp4") & """"))
    End Sub

    <Fact>
    Public Sub Timelapse_turns_numbered_photos_into_a_video()
        Dim dir As String = NewFolder("timelapse")
        ' ffmpeg's test pattern is written as ten JPEG frames, photo01.jpg to photo10.jpg, because
        ' the image muxer numbers from 1.
        Run("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=320x240:rate=25 -frames:v 10 """ & dir & "/photo%02d.jpg""")
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   ' With autotime and compress checked, every file of the folder is listed as a
                   ' source.
                   Form2.autotime.Checked = True
                   Form2.compress.Checked = True
                   Encode(f, "Timelapse", Directory.GetFiles(dir))
                   Assert.Equal("Timelapse terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "Timelapse.mp4")))
        ' The tenth photo must appear in photos as 000010.jpg, with a six-digit name.
        Assert.True(File.Exists(Path.Combine(dir, "photos", "000010.jpg")))
    End Sub

    <Fact>
    Public Sub Timelapse_kept_from_overwriting_leaves_the_next_run_numbered_from_one()
        Dim dir As String = NewFolder("timelapsegarde")
        Run("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=320x240:rate=25 -frames:v 10 """ & dir & "/photo%02d.jpg""")
        ' A text file already named Timelapse.mp4 takes the output name, so the first run meets
        ' the overwrite question and stops on No.
        File.WriteAllText(Path.Combine(dir, "Timelapse.mp4"), "ancien")
        Answers("Voulez-vous écraser le fichier ?") = DialogResult.No
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   Form2.autotime.Checked = True
                   Form2.compress.Checked = True
                   ' Only the .jpg files are listed, which keeps the old Timelapse.mp4 out of the
                   ' sources.
                   Encode(f, "Timelapse", Directory.GetFiles(dir, "*.jpg"))
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
                   ' The list is cleared so that the second run gets only the photos folder.
                   f.ListBox1.Items.Clear()
                   ' The photos folder left by the first run now supplies the sources. The results
                   ' land inside it as photos/photos/000001.jpg and photos/Timelapse.mp4, numbered
                   ' from 1 again.
                   Encode(f, "Timelapse", Directory.GetFiles(Path.Combine(dir, "photos")))
                   Assert.Equal("Timelapse terminé !", f.boxencode.Text)
               End Sub)
        Assert.Equal("ancien", File.ReadAllText(Path.Combine(dir, "Timelapse.mp4")))
        Assert.True(File.Exists(Path.Combine(dir, "photos", "photos", "000001.jpg")))
        Assert.True(File.Exists(Path.Combine(dir, "photos", "Timelapse.mp4")))
    End Sub

    <Fact>
    Public Sub Loudness_shows_the_integrated_loudness_and_saves_the_analysis()
        Dim dir As String = NewFolder("loudness")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        ' Answering Yes to saving, together with the chosen path, must produce analyse.webm.
        Answers("Voulez-vous sauvegarder le résultat ?") = DialogResult.Yes
        ChooseInDialog(Path.Combine(dir, "analyse"))
        ' The box is left open while ffmpeg ends its analysis, as a user reading it does.
        Hold = 2000
        OnForm(Sub(f)
                   Encode(f, "Loudness", clip)
                   Assert.Equal("Analyse terminée !", f.boxencode.Text)
               End Sub)
        ' The integrated loudness that ffmpeg itself reports for the clip, last in its summary.
        Dim report As String = Run("sh", "-c ""ffmpeg -nostats -i '" & clip & "' -af ebur128 -f null - 2>&1""")
        ' The text after the last "I:", which is the summary's integrated value, is cut at "LUFS"
        ' and trimmed; for example, "I:  -20.5 LUFS" gives -20.5.
        Dim measured As String = report.Substring(report.LastIndexOf("I:") + 2).Split({"LUFS"}, StringSplitOptions.None)(0).Trim()
        Assert.Contains("Analyse Loudness|Loudness : " & measured & " dBLUFS", Shown())
        Assert.True(File.Exists(Path.Combine(dir, "analyse.webm")))
    End Sub

    ''' <summary>
    ''' QT JPEG and Image vidéo run in turn, with 160x120 set through jpixels and vsize, and must
    ''' give clip_QT_JPEG.mov and clip.jpg.
    ''' </summary>
    <Fact>
    Public Sub QT_JPEG_and_video_image_take_their_size_from_the_panel()
        Dim dir As String = NewFolder("jpeg")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "QT JPEG"
                   SetValue(f, Form2.jpixels, "160x120", Form2.bjpeg)
                   StartAndWait(f)
                   Assert.Equal("Encodage en QT JPEG terminé !", f.boxencode.Text)
                   f.ComboBox1.Text = "Image vidéo"
                   ' The wait lets Form2 show the image controls before vsize is set.
                   WaitFor(f, Function() Form2.vignettes.Enabled)
                   SetValue(f, Form2.vsize, "160x120", Form2.Button2)
                   StartAndWait(f)
                   Assert.Equal("Création d'image vidéo terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip_QT_JPEG.mov")))
        Assert.True(File.Exists(Path.Combine(dir, "clip.jpg")))
    End Sub

    ''' <summary>
    ''' Answering No to burning must put the authored VIDEO_TS into the chosen mondvd folder, and no
    ''' temp folder may stay.
    ''' </summary>
    <Fact>
    Public Sub DVD_not_burnt_is_authored_into_the_chosen_folder()
        Dim dir As String = NewFolder("dvd")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        Answers("Voulez-vous graver sur DVD ?") = DialogResult.No
        ChooseInDialog(Path.Combine(dir, "mondvd"))
        OnForm(Sub(f)
                   Encode(f, "DVD", clip)
                   Assert.Equal("Création DVD terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "mondvd", "VIDEO_TS", "VIDEO_TS.IFO")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
    End Sub
End Class
