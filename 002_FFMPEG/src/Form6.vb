''' <summary>
''' The web video dialog that the Web vidéo worker shows: the address, the quality and account
''' options placed around it on the downloader's command line, and what to keep.
''' </summary>
Public Class Form6

    Public buttonweb As Integer
    Public webvideo As String
    Public bandwith As String
    Public account As String
    Public mp3 As Integer
    Public wav As Integer

    'Chaque affichage repart de zéro
    Private Sub Form6_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        If Visible Then
            buttonweb = 0
            mp3 = 0
            wav = 0
        End If
    End Sub

    Private Sub ok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ok.Click
        webvideo = adresse.Text
        If qualite.SelectedIndex = 1 Then bandwith = "-f worst " Else bandwith = Nothing
        If utilisateur.Text <> Nothing Then
            account = " -u " & utilisateur.Text & " -p " & motdepasse.Text
        Else
            account = Nothing
        End If
        If enmp3.Checked Then mp3 = 1
        If enwav.Checked Then wav = 1
        buttonweb = 1
        Close()
    End Sub

    Private Sub annuler_Click(ByVal sender As Object, ByVal e As EventArgs) Handles annuler.Click
        Close()
    End Sub
End Class
