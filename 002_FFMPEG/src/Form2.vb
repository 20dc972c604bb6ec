''' <summary>
''' The settings panel, shown as an MDI child in the right part of Form1. Each control writes a
''' Shared value that the workers of Form1 read on their own threads.
''' </summary>
Public Class Form2

    Public Shared pixels As String
    ''' <summary>
    ''' Set alongside pixels by Button4: 1 when the chosen size is "Source", 0 otherwise, because
    ''' Nothing assigned to an Integer gives 0.
    ''' </summary>
    Public Shared source As Integer
    Public Shared debit As String
    Public Shared audio As String
    Public Shared framerate As String
    ''' <summary>
    ''' auto and compression are Integers, so an unchecked box leaves 0 here, while the String
    ''' settings are left as Nothing.
    ''' </summary>
    Public Shared auto As Integer
    Public Shared compression As Integer
    Public Shared pass As String
    Public Shared color As String
    Public Shared croped As String
    Public Shared widescreen As String
    Public Shared timecode1 As String
    Public Shared timecode2 As String
    Public Shared timecode3 As String
    Public Shared timecode4 As String
    Public Shared rate As String
    ''' <summary>
    ''' "1" only after Form3 has closed with OK; in every other case it is Nothing and Form3's
    ''' points are cleared.
    ''' </summary>
    Public Shared inout As String
    Public Shared calc As String
    Public Shared jpgpixels As String
    Public Shared jpgsource As Integer
    Public Shared taille As String

    'Un réglage coché vaut "1", décoché Nothing
    Private Shared Function flag(ByVal box As CheckBox) As String
        ' Each checkbox setting goes through this, so a reader tests the String for Nothing rather
        ' than comparing it with "0".
        If box.Checked Then Return "1"
        Return Nothing
    End Function

    Private Sub Button4_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button4.Click
        ' Values are copied only on the button's click, so typing into vpixels alone changes
        ' nothing a worker reads.
        pixels = vpixels.Text
        If vpixels.Text = "Source" Then source = 1 Else source = Nothing
    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        debit = vdebit.Text
    End Sub

    Private Sub Button5_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button5.Click
        audio = vaudio.Text
    End Sub

    Private Sub Button6_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button6.Click
        framerate = frame.Text
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        taille = vsize.Text
    End Sub

    Private Sub bjpeg_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bjpeg.Click
        jpgpixels = jpixels.Text
        If jpixels.Text = "Source" Then jpgsource = 1 Else jpgsource = Nothing
    End Sub

    'TIMECODE : heures, minutes, secondes, images
    Private Sub Button8_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button8.Click
        timecode1 = tc1.Text
        timecode2 = tc2.Text
        timecode3 = tc3.Text
        timecode4 = tc4.Text
    End Sub

    Private Sub tc_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tc.CheckedChanged
        tc1.Enabled = tc.Checked
        tc2.Enabled = tc.Checked
        tc3.Enabled = tc.Checked
        tc4.Enabled = tc.Checked
        Button8.Enabled = tc.Checked
        ' Unchecking empties the four timecode fields; checking again does not restore them until
        ' Button8 copies the boxes once more.
        If tc.Checked = False Then
            timecode1 = Nothing
            timecode2 = Nothing
            timecode3 = Nothing
            timecode4 = Nothing
        End If
    End Sub

    Private Sub fps_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles fps.CheckedChanged
        rate = flag(fps)
    End Sub

    Private Sub passages_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles passages.CheckedChanged
        pass = flag(passages)
    End Sub

    Private Sub crop_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles crop.CheckedChanged
        croped = flag(crop)
    End Sub

    Private Sub widescreen_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles widescreenbox.CheckedChanged
        widescreen = flag(widescreenbox)
    End Sub

    Private Sub calcul_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles calcul.CheckedChanged
        calc = flag(calcul)
    End Sub

    Private Sub couleurs_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles couleurs.CheckedChanged
        ' Unlike the other flags, color holds a ready ffmpeg option instead of "1", so it can be
        ' placed on the command line as it is.
        If couleurs.Checked Then color = "-pix_fmt yuv422p" Else color = Nothing
    End Sub

    Private Sub autotime_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles autotime.CheckedChanged
        If autotime.Checked Then auto = 1 Else auto = Nothing
    End Sub

    Private Sub compress_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles compress.CheckedChanged
        If compress.Checked Then compression = 1 Else compression = Nothing
    End Sub

    'POINT D'ENTREE ET DE SORTIE : saisis dans Form3
    Private Sub inandout_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles inandout.CheckedChanged
        ' Setting inandout.Checked to False below raises this handler again; inout is Nothing by
        ' then, so the state matches and it exits here without a second dialog. The same happens
        ' when the box already agrees with inout.
        If inandout.Checked = (inout <> Nothing) Then Exit Sub
        ' AndAlso keeps the dialog shut when the box is being unchecked, which goes straight to
        ' the Else branch; a Cancel also lands there.
        If inandout.Checked AndAlso Form3.ShowDialog() = DialogResult.OK Then
            inout = "1"
        Else
            inout = Nothing
            ' Resets the start, length and manuelinout fields, so that no point entered in an
            ' earlier dialog stays for the workers to read.
            Form3.clear()
            inandout.Checked = False
        End If
    End Sub
End Class
