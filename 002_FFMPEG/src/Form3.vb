''' <summary>
''' The in and out points, opened from Form2. Start and length are kept as text in the form that
''' the ffmpeg commands take: hours, minutes and seconds on two digits, milliseconds on three.
''' </summary>
Public Class Form3

    Public Shared start1 As String
    Public Shared start2 As String
    Public Shared start3 As String
    Public Shared start4 As String
    Public Shared length1 As String
    Public Shared length2 As String
    Public Shared length3 As String
    Public Shared length4 As String
    ''' <summary>Set when no length is given: the duration then comes from the file.</summary>
    Public Shared manuelinout As String

    Private Sub ok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ok.Click
        ' Mono's NumericUpDown may leave the text typed into a box out of its Value, so each box
        ' first takes the text it shows, within its bounds.
        For Each box As NumericUpDown In {h1, m1, s1, ms1, h2, m2, s2, ms2}
            box.Value = Math.Max(box.Minimum, Math.Min(box.Maximum, CDec(Val(box.Text))))
        Next
        start1 = h1.Value.ToString("00")
        start2 = m1.Value.ToString("00")
        start3 = s1.Value.ToString("00")
        start4 = ms1.Value.ToString("000")
        If h2.Value + m2.Value + s2.Value + ms2.Value = 0 Then
            length1 = Nothing
            length2 = Nothing
            length3 = Nothing
            length4 = Nothing
            manuelinout = "1"
        Else
            length1 = h2.Value.ToString("00")
            length2 = m2.Value.ToString("00")
            length3 = s2.Value.ToString("00")
            length4 = ms2.Value.ToString("000")
            manuelinout = Nothing
        End If
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Moves the timecode hh, mm, ss, ff (25 images a second) back by the in point, so that the
    ''' first image kept shows it: the fields borrow from each other, the milliseconds count as
    ''' the images from the first one kept, and a time before midnight goes round the day.
    ''' </summary>
    Public Shared Sub decale(ByRef heures As String, ByRef minutes As String, ByRef secondes As String, ByRef images As String)
        Dim total As Long = ((CLng(heures) * 60 + CLng(minutes)) * 60 + CLng(secondes)) * 25 + CLng(images)
        total -= nbimages(start1, start2, start3, start4)
        total = (total Mod 2160000 + 2160000) Mod 2160000
        heures = total \ 90000
        minutes = total \ 1500 Mod 60
        secondes = total \ 25 Mod 60
        images = total Mod 25
    End Sub

    ''' <summary>
    ''' The number of images (25 a second) in hours, minutes, seconds and milliseconds, a part of
    ''' an image counting whole: 0 h 1 min 30 s 200 ms gives 1500 + 750 + 5 = 2255.
    ''' </summary>
    Public Shared Function nbimages(ByVal heures As String, ByVal minutes As String, ByVal secondes As String, ByVal millisecondes As String) As Long
        Return ((CLng(heures) * 60 + CLng(minutes)) * 60 + CLng(secondes)) * 25 + CLng(Math.Ceiling(CLng(millisecondes) / 40))
    End Function

    Public Shared Sub clear()
        start1 = Nothing
        start2 = Nothing
        start3 = Nothing
        start4 = Nothing
        length1 = Nothing
        length2 = Nothing
        length3 = Nothing
        length4 = Nothing
        manuelinout = Nothing
    End Sub
End Class
