''' <summary>Part 002's own window jobs: the list, the destination, cancel, the settings panel,
''' the in and out points, the media info and the per-mode rules.</summary>
Public Class Part002WindowTests

    ''' <summary>
    ''' The dialog answer is set before the click that opens it, then drops are checked against the
    ''' extension chosen in ComboBox2.
    ''' </summary>
    <Fact>
    Public Sub Files_come_from_the_dialog_and_from_drops_through_the_extension_filter()
        Dim dir As String = NewFolder("add")
        Directory.CreateDirectory(Path.Combine(dir, "sub", "deeper"))
        ' The names mix extension case and folder depth, so the filter is tested for case, for
        ' recursion into subfolders and for one non-matching file (e.mov).
        For Each name As String In {"a.mp4", "b.wav", "sub/c.mp4", "sub/deeper/d.MP4", "sub/e.mov"}
            File.WriteAllText(Path.Combine(dir, name), "")
        Next
        ChooseInDialog(Path.Combine(dir, "b.wav"))
        OnForm(Sub(f)
                   f.parcourir.PerformClick()
                   Assert.Equal({Path.Combine(dir, "b.wav")}, f.ListBox1.Items.Cast(Of String)())
                   f.ComboBox2.Text = ".mp4"
                   ' With ".mp4" as the filter, this drop adds a.mp4, sub/c.mp4 and
                   ' sub/deeper/d.MP4 to the b.wav picked earlier, giving 4, while the dropped
                   ' b.wav does not add a second entry.
                   Raise(f.ListBox1, "OnDragDrop", Dropping(Path.Combine(dir, "a.mp4"), Path.Combine(dir, "b.wav"), Path.Combine(dir, "sub")))
                   Assert.Equal(4, f.ListBox1.Items.Count)
                   Assert.DoesNotContain(Path.Combine(dir, "sub", "e.mov"), f.ListBox1.Items.Cast(Of String)())
                   Assert.Contains(Path.Combine(dir, "sub", "deeper", "d.MP4"), f.ListBox1.Items.Cast(Of String)())
                   ' "aucun" is the first filter entry, and picking it lets any extension through,
                   ' so e.mov now goes in and the count in Label2 becomes 5.
                   Assert.Equal("aucun", f.ComboBox2.Items(0))
                   f.ComboBox2.Text = "aucun"
                   Raise(f.ListBox1, "OnDragDrop", Dropping(Path.Combine(dir, "sub", "e.mov")))
                   WaitFor(f, Function() f.Label2.Text = "5")
                   ' Emptying the list also resets the filter to "aucun", the filter list to its
                   ' 11 entries and the status text, and the count goes back to 0.
                   f.vider.PerformClick()
                   Assert.Equal(0, f.ListBox1.Items.Count)
                   Assert.Equal("aucun", f.ComboBox2.Text)
                   Assert.Equal(11, f.ComboBox2.Items.Count)
                   Assert.Equal("Aucun fichier en cours d'encodage", f.boxencode.Text)
                   WaitFor(f, Function() f.Label2.Text = "0")
               End Sub)
    End Sub

    ''' <summary>
    ''' The output folder can be given by a drop on the destination box or by the folder dialog.
    ''' </summary>
    <Fact>
    Public Sub Outputs_go_to_the_folder_dropped_on_or_chosen_for_the_destination()
        Dim dir As String = NewFolder("destination")
        Dim outputs As String = Directory.CreateDirectory(Path.Combine(dir, "sorties")).FullName
        Dim chosen As String = Directory.CreateDirectory(Path.Combine(dir, "choisi")).FullName
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   ' The drop on dest is expected to check CheckBox3 and clear CheckBox2, so
                   ' CheckBox2 is set first to see it turned off.
                   f.CheckBox2.Checked = True
                   Raise(f.dest, "OnDragDrop", Dropping(outputs))
                   Assert.Equal(outputs, f.dest.Text)
                   Assert.True(f.CheckBox3.Checked)
                   Assert.False(f.CheckBox2.Checked)
                   Encode(f, "WAV", clip)
                   ' The destination stays as it was after the encode, so one folder serves a
                   ' whole run.
                   Assert.Equal(outputs, f.dest.Text)
                   ' Clearing CheckBox3 puts back the "same as source" text, and checking it again
                   ' opens the folder dialog, whose answer is set just before.
                   f.CheckBox3.Checked = False
                   Assert.Equal("Identique à la source", f.dest.Text)
                   ChooseInDialog(chosen)
                   f.CheckBox3.Checked = True
                   Assert.Equal(chosen, f.dest.Text)
               End Sub)
        ' The WAV lands in the dropped folder and not beside its source.
        Assert.True(File.Exists(Path.Combine(outputs, "clip.wav")))
        Assert.False(File.Exists(Path.Combine(dir, "clip.wav")))
    End Sub

    ''' <summary>
    ''' A 60-second 1080p clip in DNxHD runs long enough that the cancel can come mid-encode.
    ''' </summary>
    <Fact>
    Public Sub Cancel_stops_the_encode_and_gives_the_window_back()
        Dim dir As String = NewFolder("cancel")
        Dim clip As String = MakeClip(dir, "clip.mp4", 60, "-s 1920x1080")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "DNxHD 185 X"
                   f.demarrer.PerformClick()
                   ' The cancel is clicked only once the progress bar, the time-left label and the
                   ' percentage in the title all show that encoding is under way.
                   WaitFor(f, Function() f.cancel.Enabled AndAlso f.ProgressBar1.Value > 0 AndAlso f.tempsrestant.Text.StartsWith("Temps restant : ") AndAlso f.Text.Contains("% - "))
                   f.cancel.PerformClick()
                   WaitFor(f, Function() f.demarrer.Enabled)
                   ' Shown() holds the title and text of each message box, joined by "|", so the
                   ' confirmation prompt can be checked after it was answered.
                   Assert.Contains("Arrêt de l'encodage|Êtes-vous sûr ?", Shown())
                   Assert.Equal("Encodage annulé", f.boxencode.Text)
                   Assert.True(f.ComboBox1.Enabled AndAlso f.parcourir.Enabled AndAlso f.vider.Enabled)
               End Sub)
        ' After the cancel there is neither a temp folder nor a partial output, named from the
        ' mode with spaces turned to underscores ("DNxHD 185 X" gives clip_DNxHD_185_X.mov).
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
        Assert.False(File.Exists(Path.Combine(dir, "clip_DNxHD_185_X.mov")))
    End Sub

    ''' <summary>
    ''' The settings button toggles the panel inside the main window, which grows to its maximum
    ''' size and shrinks back to its minimum.
    ''' </summary>
    <Fact>
    Public Sub Settings_panel_opens_in_the_window_and_takes_a_fixed_H264_preset()
        Dim dir As String = NewFolder("preset")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(Path.Combine(dir, "clip.mov"))
                   f.ComboBox1.Text = "H.264 (bas débit)"
                   f.settings.PerformClick()
                   Assert.True(Form2.Visible)
                   Assert.Same(f, Form2.MdiParent)
                   Assert.Equal(f.MaximumSize, f.Size)
                   ' Opening the panel in the low-bitrate H.264 mode switches to the adjustable
                   ' mode and loads that preset: source size, 8000 for the video rate and 256 for
                   ' the audio rate.
                   Assert.Equal("H.264 (paramétrable)", f.ComboBox1.Text)
                   Assert.Equal({"Source", "8000", "256"}, {Form2.pixels, Form2.debit, Form2.audio})
                   Assert.Equal(1, Form2.source)
                   f.settings.PerformClick()
                   Assert.False(Form2.Visible)
                   Assert.Equal("Paramètres >>", f.settings.Text)
                   Assert.Equal(f.MinimumSize, f.Size)
               End Sub)
    End Sub

    ''' <summary>
    ''' Checkboxes store "1" or a switch string as text, or 1 as a number, and clearing one brings
    ''' the field back to Nothing.
    ''' </summary>
    <Fact>
    Public Sub Each_panel_control_sets_the_value_the_workers_read()
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   Form2.couleurs.Checked = True
                   Form2.crop.Checked = True
                   Form2.widescreenbox.Checked = True
                   Form2.passages.Checked = True
                   Form2.fps.Checked = True
                   Form2.calcul.Checked = True
                   Form2.autotime.Checked = True
                   Form2.compress.Checked = True
                   Assert.Equal({"-pix_fmt yuv422p", "1", "1", "1", "1", "1"}, {Form2.color, Form2.croped, Form2.widescreen, Form2.pass, Form2.rate, Form2.calc})
                   Assert.Equal({1, 1}, {Form2.auto, Form2.compression})
                   ' A value typed in a box only takes effect through its apply button, and an
                   ' explicit size such as 1280x720 clears the source flag while "Source" for JPEG
                   ' sets jpgsource to 1.
                   SetValue(f, Form2.vpixels, "1280x720", Form2.Button4)
                   Assert.Equal(0, Form2.source)
                   SetValue(f, Form2.jpixels, "Source", Form2.bjpeg)
                   Assert.Equal(1, Form2.jpgsource)
                   SetValue(f, Form2.frame, "12", Form2.Button6)
                   Assert.Equal("12", Form2.framerate)
                   ' With timecode on, the one typed field (tc2 = "01") is kept and the three
                   ' empty ones read "00".
                   Form2.tc.Checked = True
                   Form2.tc2.Text = "01"
                   Form2.Button8.PerformClick()
                   Assert.Equal({"00", "01", "00", "00"}, {Form2.timecode1, Form2.timecode2, Form2.timecode3, Form2.timecode4})
                   Form2.tc.Checked = False
                   Form2.couleurs.Checked = False
                   Assert.Null(Form2.timecode1)
                   Assert.Null(Form2.color)
               End Sub)
    End Sub

    ''' <summary>
    ''' Start 00:00:01.500 and length 00:00:01.000 are applied to a 4-second clip, so the WAV should
    ''' last about 1 second.
    ''' </summary>
    <Fact>
    Public Sub In_and_out_points_cut_the_output()
        Dim dir As String = NewFolder("inout")
        Dim clip As String = MakeClip(dir, "clip.mp4", 4)
        ' The points are set before the checkbox is checked, since checking it loads them as
        ' two-digit text, with three digits for the last field (1 gives "01", 0 gives "000").
        InAndOut(0, 0, 1, 500, 0, 0, 1, 0)
        OnForm(Sub(f)
                   f.settings.PerformClick()
                   Form2.inandout.Checked = True
                   Assert.Equal({"00", "00", "01", "500", "00", "00", "01", "000"}, {Form3.start1, Form3.start2, Form3.start3, Form3.start4, Form3.length1, Form3.length2, Form3.length3, Form3.length4})
                   Encode(f, "WAV", clip)
                   Assert.Equal("Conversion en WAV terminée !", f.boxencode.Text)
               End Sub)
        Assert.Contains("Changement du point d'entrée et de sortie|Le changement du point d'entrée et de sortie peut prendre plusieurs minutes", Shown())
        ' The 0.9 to 1.1 range leaves room for the rounding of the measured length.
        Assert.InRange(Duration(Path.Combine(dir, "clip.wav")), 0.9, 1.1)
    End Sub

    ''' <summary>
    ''' A right click on a selected item opens the info window, and the menu item gives one tab for
    ''' each selected file.
    ''' </summary>
    <Fact>
    Public Sub Media_info_opens_a_tab_for_each_selected_file()
        Dim dir As String = NewFolder("mediainfo")
        Dim one As String = MakeClip(dir, "one.mp4")
        Dim two As String = MakeClip(dir, "two.mov")
        OnForm(Sub(f)
                   f.ListBox1.Items.AddRange({one, two})
                   f.ListBox1.SelectedIndex = 0
                   Raise(f.ListBox1, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                   Assert.True(f.info.Visible)
                   f.info.Close()
                   ' SetSelected adds the second item to the selection, so two files are selected
                   ' and two tabs come out, with the progress bar counting both.
                   f.ListBox1.SetSelected(1, True)
                   f.mediainfo.PerformClick()
                   Assert.Equal(2, Form5.TabControl1.TabPages.Count)
                   Assert.Equal(2, Form5.ProgressBar1.Value)
                   ' Each tab's first control begins with the file name and names the container,
                   ' so the .mov file shows "QuickTime".
                   Assert.StartsWith("two.mov", Form5.TabControl1.TabPages(1).Controls(0).Text)
                   Assert.Contains("QuickTime", Form5.TabControl1.TabPages(1).Controls(0).Text)
               End Sub)
    End Sub

    ''' <summary>
    ''' Each mode sets its own state: the extension filter, the start button text, disabled or
    ''' hidden controls, a sorted list and the audio box of the panel.
    ''' </summary>
    <Fact>
    Public Sub Mode_rules_set_the_controls_and_the_raw_output_switch()
        OnForm(Sub(f)
                   f.ListBox1.Items.Add("/x/clip.mov")
                   f.ComboBox1.Text = "H.264 (très bas débit)"
                   WaitFor(f, Function() f.filter.Text = "Ext. :")
                   Assert.Equal({".mp4", ".mov"}, f.ComboBox2.Items.Cast(Of String)())
                   f.ComboBox1.Text = "DVD RIP"
                   WaitFor(f, Function() f.demarrer.Text = "Récupérer le DVD")
                   Assert.False(f.choix.Enabled OrElse f.CheckBox2.Enabled OrElse f.dest.Visible)
                   f.ComboBox1.Text = "Timelapse"
                   WaitFor(f, Function() f.ListBox1.Sorted)
                   Assert.False(Form2.vaudio.Enabled)
                   f.ComboBox1.Text = "Loudness"
                   WaitFor(f, Function() f.demarrer.Text = "Démarrer l'analyse")
                   ' The ffmpegshow switch swaps the progress bar for the raw ffmpeg output and
                   ' back.
                   f.ffmpegshow.PerformClick()
                   Assert.True(f.ffmpeg.Visible AndAlso Not f.ProgressBar1.Visible AndAlso f.ffmpegshow.Checked)
                   f.ffmpegshow.PerformClick()
                   Assert.True(f.ProgressBar1.Visible AndAlso Not f.ffmpeg.Visible)
               End Sub)
    End Sub

    ''' <summary>
    ''' The file counter goes from "999" to "1k" for the 1000th file, and the run must go on through
    ''' that text.
    ''' </summary>
    <Fact>
    Public Sub The_count_shown_in_thousands_does_not_stop_the_run()
        Dim dir As String = NewFolder("millier")
        Dim clips() As String = {MakeClip(dir, "un.mp4"), MakeClip(dir, "deux.mp4")}
        OnForm(Sub(f)
                   f.ListBox1.Items.AddRange(clips)
                   f.ComboBox1.Text = "WAV"
                   f.demarrer.PerformClick()
                   ' As after the 999th file of a long list.
                   f.fencode.Text = "999"
                   WaitFor(f, Function() f.demarrer.Enabled)
                   WaitFor(f, Function() f.fencode.Text = "1k")
                   Assert.Equal("Conversion en WAV terminée !", f.boxencode.Text)
               End Sub)
        ' The second file is still encoded after the counter showed "1k".
        Assert.True(File.Exists(Path.Combine(dir, "deux.wav")))
    End Sub
End Class
