' Batch-encodes every file in ListBox1 to H.264 MP4 with ffmpeg on a background worker, using the
' settings held in Form2 and Form3. For each item it starts the framedata worker to learn whether
' the source is interlaced and its field order, and it runs data() when a timecode or crop is
' requested. It then builds one or two ffmpeg argument strings from trim, scale, deinterlace, crop
' and burned-in timecode choices, and runs them through objProcess into a hidden temp folder. The
' result is moved next to the source or into dest.Text. The completion handler resets the UI and
' reports success unless the run was cancelled or failed.
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' cropheight, cropwidth and croppixels supply, in that order, the first three values of the
    ''' crop filter; the fourth is always 0.
    ''' </summary>
    Private cropheight As String
    Private cropwidth As String
    Private croppixels As String

    ''' <summary>
    ''' Shows a count that is lowered by one after each first pass of a two-pass encode, when its
    ''' text is numeric.
    ''' </summary>
    Friend WithEvents fencode As System.Windows.Forms.Label


#Region " découpage"
    Private Sub h264_parametrable_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_parametrable.DoWork

        For Each item As String In ListBox1.Items
            ' Turning the check off lets this worker thread write dest.Text and boxencode.Text
            ' without the cross-thread exception.
            Control.CheckForIllegalCrossThreadCalls = False
            Dim commandframe As String = "-i " & """" & item & """" & " -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            ' framedata runs ffprobe-style -show_frames on the item through objframe; the loop
            ' below waits for it before entrelace and tff are used.
            framedata.RunWorkerAsync()

            ' This polls every 100 ms until framedata has read this item's entrelace and tff and
            ' ended; they are cleared for each item.
            If entrelace = Nothing Then
                Do While framedata.IsBusy
                    System.Threading.Thread.Sleep(100)
                Loop
            End If

            ' And binds tighter than Or, so data() runs when all four timecode parts are set, or
            ' when a crop is set on its own.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then


            Dim commanddata As String = "-i " & """" & item & """"
            objdata.StartInfo.Arguments = commanddata
            data()

            End If

            ' pixels is the -s frame size, debit the video bitrate and audio the audio bitrate,
            ' both in kbit/s as "k" is appended below.
            Dim pixels As String = Form2.pixels
            Dim debit As String = Form2.debit
            Dim audio As String = Form2.audio

            Dim dossier As String
            ' With CheckBox3 ticked every output goes to the fixed dest.Text folder; otherwise
            ' each item's own folder is used and shown in dest.Text.
            If CheckBox3.Checked = True Then
                dossier = dest.Text
            Else
                dossier = System.IO.Path.GetDirectoryName(item)
                dest.Text = dossier
            End If

            Dim fileName As String = System.IO.Path.GetFileName(item)

            Dim di As New DirectoryInfo(dossier)
            ' An existing temp folder is left alone: the working folder takes a free name.
            Dim nomtravail As String = Explorateur.nomtemp(dossier)
            di.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String

            dossiertemp = dossier & "\" & nomtravail & "\"

            Dim MyFolderInfo As New DirectoryInfo(dossiertemp)

            ' The hidden attribute keeps the working folder out of normal listings while ffmpeg
            ' writes into it.
            MyFolderInfo.Attributes = FileAttributes.Hidden

            Dim sortietemp As String
            ' The encoder writes to basetemp & ".mp4", which is this same path, for example
            ' temp\clip.avi.mp4. That file is moved to destfinale once encoding finishes.
            sortietemp = dossiertemp & fileName & ".mp4"

            Dim nomsansext As String
            ' The name without its extension: "clip.avi" gives "clip".
            nomsansext = System.IO.Path.GetFileNameWithoutExtension(fileName)

            Dim basetemp As String = dossier & "\" & nomtravail & "\" & fileName
            Dim color As String

            ' Without a colour choice the encode falls back to yuv420p; a Form2.color value must
            ' already be a full ffmpeg option string.
            If Form2.color = Nothing Then
                color = "-pix_fmt yuv420p"
            Else
                color = Form2.color
            End If
            Dim decoupe As String
            ' Trim start and length are four parts each, joined as H:M:S.f; for example 00,01,30,5
            ' gives " -ss 00:01:30.5". A length without a start is ignored.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + ""
                '[concat start/length]
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
                '[start]
            Else
                decoupe = Nothing
            End If

            Dim yadif As String
            ' Without timecode, yadif opens its own -vf; with timecode it starts with a comma so
            ' it can be chained after drawtext. tff fills yadif's parity field.
            If entrelace = 1 And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then
                yadif = " -vf yadif=0:" + tff + ":0"
            ElseIf entrelace = 1 And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                yadif = ",yadif=0:" + tff + ":0"
            Else
                yadif = Nothing

            End If

            Dim optiontaille As String
            ' Source size (source = 1) drops both " -s " and the frame size, so ffmpeg keeps the
            ' input dimensions.
            If Form2.source = 1 Then
                optiontaille = Nothing
                pixels = Nothing
            Else
                optiontaille = " -s "
            End If
            ' The timecode parts are copied so that decale receives local values and Form2's
            ' fields are not what the drawtext filter reads.
            Dim timecode1 As String = Form2.timecode1
            Dim timecode2 As String = Form2.timecode2
            Dim timecode3 As String = Form2.timecode3
            Dim timecode4 As String = Form2.timecode4


            ' The burned-in timecode is shifted back by the trim start, with or without a length.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(timecode1, timecode2, timecode3, timecode4)
            End If

            Dim crop As String
            ' The crop prefix depends on what precedes it: after yadif it starts with a comma,
            ' alone it opens -vf, and after drawtext it is comma-chained. With a crop, no timecode
            ' and entrelace neither 0 nor 1, no crop is emitted.
            If Form2.croped <> Nothing And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing And entrelace = 1 Then
                crop = ",crop=" + cropheight + ":" + cropwidth + ":" + croppixels + ":0"
            ElseIf Form2.croped <> Nothing And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing And entrelace = 0 Then
                crop = " -vf crop=" + cropheight + ":" + cropwidth + ":" + croppixels + ":0"
            ElseIf Form2.croped <> Nothing And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                crop = ", crop=" + cropheight + ":" + cropwidth + ":" + croppixels + ":0"
            Else
                crop = Nothing
            End If

            'si croped non vide et time non vide entrelace ok

            ' si croped vide et time vide entrelace 0 ok

            'si croped non vide et time déplacer

            Dim positiony As String
            ' These are drawtext y expressions: with h = 576 and lh = 20, the crop case gives
            ' 370.7 and the other case gives 536, two text lines above the bottom.
            If Form2.croped <> Nothing Then
                positiony = "(h-lh)/1.5"
                Else
                positiony = "h-(2*lh)"
            End If

            Dim commande As String
            Dim commande2 As String
            Dim destfinale As String
            ' Each of the four branches chooses an output suffix from timecode and pass settings:
            ' _H.264_TC, _H.264_TC_2pass, _H.264_2pass or _H.264.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing And Form2.pass = Nothing Then
                destfinale = dossier & "\" & nomsansext & "_H.264_TC.mp4"
                If File.Exists(destfinale) Then

                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " &
                                                             nomsansext & "_H.264_TC.mp4" & " existe déjà",
                                                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If reponse = Windows.Forms.DialogResult.No Then
            ' Refusing the overwrite removes the temp folder, triggers cancel and returns from
            ' DoWork, so the remaining items are not processed.
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Return
                    ElseIf reponse = Windows.Forms.DialogResult.Yes Then
                        ' This clears any earlier cancel so this item proceeds.
                        cancelled = False
                    End If
                End If

                ' The drawtext chain is quoted as one -vf value. Colons inside the timecode are
                ' escaped as \: so the filter parser does not split them. Frames are counted at
                ' r=25, and the text is centred in white on a translucent box with font size tc.
                ' Crop and yadif are appended inside the same quotes.
                commande = " -threads 8 -i " & """" & item & """" & decoupe & optiontaille + pixels & " -acodec mp3 -b:a " & audio & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode=" & "'" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "'" & ": r=25: x=(w-tw)/2: y=" & positiony & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" + crop + yadif & """" & " -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"
                commande2 = Nothing

            ElseIf Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing And Form2.pass <> Nothing Then
                destfinale = dossier & "\" & nomsansext & "_H.264_TC_2pass.mp4"
                If File.Exists(destfinale) Then

                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " &
                                                             nomsansext & "_H.264_TC_2pass.mp4" & " existe déjà",
                                                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If reponse = Windows.Forms.DialogResult.No Then
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Return
                    ElseIf reponse = Windows.Forms.DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' Both passes run the same filters and write to the same basetemp.mp4 with -y, so
                ' the second pass replaces the first pass's output.
                commande = " -threads 8 -i " & """" & item & """" & decoupe & optiontaille + pixels & " -pass 1" & " -acodec mp3 -b:a " & audio & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode=" & "'" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "'" & ": r=25: x=(w-tw)/2: y=" & positiony & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" + crop + yadif & """" & " -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"
                commande2 = " -threads 8 -i " & """" & item & """" & decoupe & optiontaille + pixels & " -pass 2" & " -acodec mp3 -b:a " & audio & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode=" & "'" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "'" & ": r=25: x=(w-tw)/2: y=" & positiony & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" + crop + yadif & """" & " -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"

            ElseIf Form2.pass <> Nothing Then
                destfinale = dossier & "\" & nomsansext & "_H.264_2pass.mp4"
                If File.Exists(destfinale) Then

                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " &
                                                             nomsansext & "_H.264_2pass.mp4" & " existe déjà",
                                                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If reponse = Windows.Forms.DialogResult.No Then
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Return
                    ElseIf reponse = Windows.Forms.DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' Without timecode, the scale, yadif and crop strings are concatenated directly;
                ' yadif and crop already carry their own -vf or comma.
                commande = " -threads 8 -i " & """" & item & """" & decoupe & " -pass 1" & optiontaille + pixels + yadif + crop & " -acodec mp3 -b:a " & audio & "k -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"
                commande2 = " -threads 8 -i " & """" & item & """" & decoupe & " -pass 2" & optiontaille + pixels + yadif + crop & " -acodec mp3 -b:a " & audio & "k -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"
            Else
                destfinale = dossier & "\" & nomsansext & "_H.264.mp4"
                If File.Exists(destfinale) Then

                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " &
                                                             nomsansext & "_H.264.mp4" & " existe déjà",
                                                             MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If reponse = Windows.Forms.DialogResult.No Then
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Return
                    ElseIf reponse = Windows.Forms.DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
            commande = " -threads 8 -i " & """" & item & """" & decoupe & optiontaille + pixels + yadif + crop & " -acodec mp3 -b:a " & audio & "k -vcodec libx264 -b:v " & debit & "k " & color & " " & "-y " & """" & basetemp & """" & ".mp4"
                commande2 = Nothing
            End If


            Try
                point()
                boxencode.Text = "Fichier en cours : " + fileName
                If Form2.pass <> Nothing Then
                    ' The first pass runs, then cancelled is checked so that a cancel between
                    ' passes skips pass 2 and clears the temp folder.
                    objProcess.StartInfo.Arguments = commande
                    start()
                    If IsNumeric(fencode.Text) Then fencode.Text -= 1
                    If cancelled = True Then

            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Return

                    End If
                    objProcess.StartInfo.Arguments = commande2
                    start()
                Else
                    objProcess.StartInfo.Arguments = commande
                    start()
                End If
                ' A cancel during the single or second pass discards the partial file by deleting
                ' the whole temp folder before the move.
                If cancelled = True Then

                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return

                End If
                ' CheckBox2 opens the source file's folder through Explorateur.ouvrir; item is
                ' reused to hold that folder path.
                If CheckBox2.Checked = True Then
            Dim pathf As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(item)
                    item = pathf.DirectoryName
                    Explorateur.ouvrir(item)
                End If

                ' The move overwrites any existing destination. Earlier, the user has either
                ' agreed to the overwrite or no such file existed.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
        ' On any exception the temp folder is removed, an error box and sound are shown, and the
        ' loop continues with the next item.
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub

    Private Sub h264_parametrable_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_parametrable.RunWorkerCompleted
        ' A worker exception counts as a cancel, so the success text is not shown.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' boxencode.Text = "Encodage annulé" = False is read as (Text equals that string) = False,
        ' so the success text replaces any status except the cancel message.
        If cancelled = False And boxencode.Text = "Encodage annulé" = False Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub
#End Region


End Class
