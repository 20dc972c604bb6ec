''' <summary>Part 001's jobs, each started from its own window as a user starts them.</summary>
Public Class Part001Tests

    <Fact>
    Public Sub Window_opens_with_the_modes_it_has_workers_for()
        OnForm(Sub(f)
                   ' The list holds exactly 18 modes, and WAV is not among them even though
                   ' demarrer_Click still has a WAV branch, so the wave worker cannot be picked
                   ' from the list.
                   Assert.Equal(18, f.ComboBox1.Items.Count)
                   Assert.DoesNotContain("WAV", f.ComboBox1.Items.Cast(Of String)())
                   Assert.True(f.IsMdiContainer)
                   Assert.Equal("0", f.fencode.Text)
               End Sub)
    End Sub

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
    <InlineData("DVD", "clip.mp4", "", "clip_DVD.mpg", "Encodage du DVD terminé !")>
    Public Sub Mode_writes_its_output_beside_the_source_and_opens_its_folder(ByVal mode As String, ByVal source As String, ByVal sourceOptions As String, ByVal output As String, ByVal status As String)
        ' Each case gets its own folder, named from the mode with spaces and parentheses removed,
        ' so "H.264 (bas débit)" gives "H.264basdébit"; the four H.264 cases all write
        ' clip_H.264.mp4 and would otherwise share one folder.
        Dim dir As String = NewFolder(mode.Replace(" ", "").Replace("(", "").Replace(")", ""))
        ' The extra options shape the clip for its mode: "-c:a ac3" gives the AC3 case an AC3
        ' track to convert, and "-s 1920x1080" gives the DNxHD cases a 1080 frame.
        Dim clip As String = MakeClip(dir, source, 1, sourceOptions)
        ' A folder of the user's named temp stands beside the sources.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(dir, "temp")).FullName, "mien.txt"), "à moi")
        Dim opened() As String = FoldersOpened(Sub() OnForm(Sub(f)
                                                                 ' Checking CheckBox2 clears CheckBox3 through its
                                                                 ' handler, so the output goes beside the source and
                                                                 ' the worker is asked to open a folder.
                                                                 f.CheckBox2.Checked = True
                                                                 Encode(f, mode, clip)
                                                                 Assert.Equal(status, f.boxencode.Text)
                                                             End Sub))
        Assert.Equal({dir}, opened)
        Assert.True(File.Exists(Path.Combine(dir, output)), output & " manque")
        ' Because temp already exists, nomtemp picks temp1 as the working folder, so the user's
        ' file must survive and temp1 must be gone after the run.
        Assert.Equal("à moi", File.ReadAllText(Path.Combine(dir, "temp", "mien.txt")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp1")))
    End Sub

    <Fact>
    Public Sub QT_JPEG_asks_for_a_resolution_then_encodes()
        Dim dir As String = NewFolder("qtjpeg")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   Encode(f, "QT JPEG", clip)
                   ' With no resolution chosen, the QT JPEG branch opens the settings panel if it
                   ' is closed, shows its message and starts nothing.
                   Assert.Contains("Paramètres|Vous devez choisir une résolution", Shown())
                   Assert.Equal("<< Paramètres", f.settings.Text)
                   SetValue(f, Form2.jpixels, "160x120", Form2.bjpeg)
                   StartAndWait(f)
                   Assert.Equal("Encodage en QT JPEG terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip_QT_JPEG.mov")))
    End Sub
End Class
