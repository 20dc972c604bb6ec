''' <summary>Part 002's modes that drive a disc drive, a burner or a web site, through the
''' stand-ins of stubs/tools: the drive's disc is Work/lecteur, its open tray Work/plateau.</summary>
Public Class Part002DiscTests

    Private Shared ReadOnly Drive As String = Path.Combine(Work, "lecteur")
    Private Shared ReadOnly Tray As String = Path.Combine(Work, "plateau")

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test and clears the
    ''' disc and tray folders left by the previous one.
    ''' </summary>
    Public Sub New()
        For Each folder As String In {Drive, Tray}
            ' The existence check is needed because Directory.Delete throws when the folder is
            ' missing.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>A DVD folder (VIDEO_TS) authored from a made clip, as a burnt disc holds it.</summary>
    ''' <summary>A DVD folder (VIDEO_TS) authored from a made clip with the program's own dvd.xml,
    ''' as a burnt disc holds it.</summary>
    Private Shared Function AuthorDisc(ByVal folder As String, Optional ByVal seconds As Integer = 2) As String
        ' -target pal-dvd turns the clip into a PAL DVD MPEG stream that dvdauthor accepts.
        Dim clip As String = MakeClip(folder, "film.mpg", seconds, "-target pal-dvd")
        ' The program's template is copied into the folder, with every "path" in it replaced by
        ' the clip's full path.
        File.WriteAllText(Path.Combine(folder, "dvd.xml"), File.ReadAllText(Path.Combine(Work, "dvdauthor", "dvd.xml")).Replace("path", clip))
        ' dvdauthor writes the disc into folder/dvd, and its VIDEO_TS is what the tests move into
        ' the tray or add to the list.
        Run("dvdauthor", "-x """ & Path.Combine(folder, "dvd.xml") & """ -o """ & Path.Combine(folder, "dvd") & """")
        Return Path.Combine(folder, "dvd")
    End Function

    ''' <summary>
    ''' The tray must end up holding the ejected second copy, labelled with the clip name minus its
    ''' extension ("mon clip.mp4" gives "mon clip"). The chosen copy folder must get VIDEO_TS, and
    ''' no temp folder may stay.
    ''' </summary>
    <Fact>
    Public Sub DVD_is_burnt_onto_a_blank_disc_then_copied_again_and_kept()
        Dim dir As String = NewFolder("burn")
        Dim clip As String = MakeClip(dir, "mon clip.mp4")
        ChooseInDialog(Path.Combine(dir, "copie"))
        Hold = 1000
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "DVD"
                   f.demarrer.PerformClick()
                   ' The burnt disc goes back in for the new copy: it is asked out, and while the
                   ' box is open the tray is left empty, a blank disc.
                   WaitFor(f, Function() Shown().Contains("Lecteur DVD|Veuillez insérer un DVD vierge"))
                   ' The answer is set only once the insert box is up, ready for the copy question
                   ' that follows the new burn.
                   Answers("Voulez-vous faire une nouvelle copie ?") = DialogResult.No
                   Directory.Delete(Tray, True)
                   WaitFor(f, Function() f.demarrer.Enabled)
                   Assert.Equal("Création DVD terminé !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(Tray, "VIDEO_TS", "VIDEO_TS.IFO")), "la nouvelle copie est gravée puis éjectée")
        Assert.Equal("mon clip", File.ReadAllText(Path.Combine(Tray, ".label")).Trim())
        Assert.True(File.Exists(Path.Combine(dir, "copie", "VIDEO_TS", "VIDEO_TS.IFO")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
    End Sub

    ''' <summary>
    ''' The authored disc is renamed "Mon voyage" and its VIDEO_TS.IFO is listed. The label must
    ''' then come from the folder above VIDEO_TS, and the VOB must be burnt unchanged.
    ''' </summary>
    <Fact>
    Public Sub A_VIDEO_TS_folder_in_the_list_is_burnt_as_it_is()
        Dim dir As String = NewFolder("burnfolder")
        Dim disc As String = AuthorDisc(dir)
        Directory.Move(disc, Path.Combine(dir, "Mon voyage"))
        Answers("Voulez-vous faire une nouvelle copie ?") = DialogResult.No
        OnForm(Sub(f) Encode(f, "DVD", Path.Combine(dir, "Mon voyage", "VIDEO_TS", "VIDEO_TS.IFO")))
        Assert.Equal("Mon voyage", File.ReadAllText(Path.Combine(Tray, ".label")).Trim())
        Assert.True(File.Exists(Path.Combine(Tray, "VIDEO_TS", "VTS_01_1.VOB")))
    End Sub

    ''' <summary>
    ''' The disc is moved into the tray only after the insert box appears, so the rip has to wait
    ''' for it. The in and out points must cut the 2-second disc to about one second.
    ''' </summary>
    <Fact>
    Public Sub DVD_rip_asks_for_a_disc_then_rips_the_cut_to_mp4()
        Dim dir As String = NewFolder("rip")
        Dim disc As String = AuthorDisc(dir)
        ChooseInDialog(Path.Combine(dir, "film"))
        InAndOut(0, 0, 0, 200, 0, 0, 1, 0)
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   Form2.inandout.Checked = True
                   f.ComboBox1.Text = "DVD RIP"
                   f.demarrer.PerformClick()
                   WaitFor(f, Function() Shown().Contains("Lecteur DVD|Veuillez insérer un DVD"))
                   Directory.Move(disc, Tray)
                   WaitFor(f, Function() f.demarrer.Enabled)
                   Assert.Equal("Récupération du DVD terminé !", f.boxencode.Text)
               End Sub)
        Assert.InRange(Duration(Path.Combine(dir, "film.mp4")), 0.9, 1.2)
    End Sub

    ''' <summary>
    ''' The drive folder holds two audio files with number prefixes, and the outputs must be named
    ''' Titre_01.wav and Titre_02.wav whatever the sources are called.
    ''' </summary>
    <Fact>
    Public Sub CD_rip_writes_each_track_as_CD_audio_into_the_chosen_folder()
        Dim dir As String = NewFolder("cd")
        Dim outputs As String = Directory.CreateDirectory(Path.Combine(dir, "pistes")).FullName
        Directory.CreateDirectory(Drive)
        MakeClip(Drive, "1 intro.mp3")
        MakeClip(Drive, "2 final.flac")
        ChooseInDialog(outputs)
        OnForm(Sub(f)
                   f.ComboBox1.Text = "CD RIP"
                   f.CheckBox3.Checked = True
                   ' Checking CheckBox3 is answered by the folder dialog, which is why dest
                   ' already holds the chosen folder.
                   Assert.Equal(outputs, f.dest.Text)
                   StartAndWait(f)
                   Assert.Equal("Récupération du CD terminé !", f.boxencode.Text)
               End Sub)
        ' Directory.GetFiles gives no set order, so the names are sorted before the comparison.
        Assert.Equal({"Titre_01.wav", "Titre_02.wav"}, Directory.GetFiles(outputs).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        ' s16, 44100 and 2 are the CD audio format: signed 16-bit samples at 44.1 kHz on two
        ' channels.
        Assert.Equal("s16,44100,2", Run("ffprobe", "-v error -show_entries stream=sample_fmt,sample_rate,channels -of csv=p=0 """ & Path.Combine(outputs, "Titre_02.wav") & """").Trim())
    End Sub

    ''' <summary>
    ''' A 40-second disc is in the tray before the start, which leaves time to cancel mid-encode; no
    ''' film.mp4 may remain afterwards.
    ''' </summary>
    <Fact>
    Public Sub A_cancelled_DVD_rip_leaves_no_file()
        Dim dir As String = NewFolder("ripcancel")
        Directory.Move(AuthorDisc(dir, 40), Tray)
        ChooseInDialog(Path.Combine(dir, "film"))
        OnForm(Sub(f)
                   f.ComboBox1.Text = "DVD RIP"
                   f.demarrer.PerformClick()
                   ' "Encoding:" in the ffmpeg control's text shows that the rip is under way, so
                   ' the cancel click hits a running encode.
                   WaitFor(f, Function() f.ffmpeg.Text IsNot Nothing AndAlso f.ffmpeg.Text.Contains("Encoding:"))
                   f.cancel.PerformClick()
                   WaitFor(f, Function() f.demarrer.Enabled)
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
               End Sub)
        Assert.False(File.Exists(Path.Combine(dir, "film.mp4")))
    End Sub
End Class
