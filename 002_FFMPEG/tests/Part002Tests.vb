''' <summary>Part 002's jobs, each started from the window as a user starts it.</summary>
Public Class Part002Tests

    ''' <summary>
    ''' At start, ComboBox1 must hold 22 modes including Web vidéo and the window must be an MDI
    ''' container. ComboBox2 must read aucun, and settings must read "Paramètres &gt;&gt;", the
    ''' counterpart of "&lt;&lt; Paramètres".
    ''' </summary>
    <Fact>
    Public Sub Window_opens_with_its_22_modes()
        OnForm(Sub(f)
                   Assert.Equal(22, f.ComboBox1.Items.Count)
                   Assert.Contains("Web vidéo", f.ComboBox1.Items.Cast(Of String)())
                   Assert.True(f.IsMdiContainer)
                   Assert.Equal("aucun", f.ComboBox2.Text)
                   Assert.Equal("Paramètres >>", f.settings.Text)
               End Sub)
    End Sub

    ''' <summary>
    ''' WAV must write clip.wav next to clip.mp4 and leave no temp folder.
    ''' </summary>
    <Fact>
    Public Sub Wav_conversion_writes_the_wav_beside_the_source()
        Dim dir As String = NewFolder("wav")
        Dim clip As String = MakeClip(dir, "clip.mp4")
        OnForm(Sub(f)
                   f.ListBox1.Items.Add(clip)
                   f.ComboBox1.Text = "WAV"
                   StartAndWait(f)
                   Assert.Equal("Conversion en WAV terminée !", f.boxencode.Text)
               End Sub)
        Assert.True(File.Exists(Path.Combine(dir, "clip.wav")))
        Assert.False(Directory.Exists(Path.Combine(dir, "temp")))
    End Sub
End Class
