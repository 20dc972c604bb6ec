' Runs batch conversions of every file in ListBox1 through an external encoder, with one
' BackgroundWorker per target: DV PAL .mov, and three H.264 variants that differ only in audio and
' video bitrates. Each pass picks the destination folder and makes a hidden working subfolder
' inside it. It asks before replacing an existing output, sets objProcess's arguments and calls
' start(), then moves the result out and deletes the working folder. The H.264 workers first run
' framedata on the file, so the shared entrelace and tff fields can switch on a yadif deinterlace
' filter. All workers share the cancelled flag, and each RunWorkerCompleted handler calls
' termine() and shows its finished message only when cancelled is False.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports System.ComponentModel.ByteConverter
Imports System.Threading

Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports WMPLib
Imports AxWMPLib
Imports DevComponents.Editors.ComboItem

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    '-Détermine l'entrelacement
    '-Détermine le propagation du champ, s'il y en a


#Region "DV"

    ''' <summary>
    ''' Encodes each listed file to DV PAL: 720x576 at 25 frames per second with 48 kHz 16-bit
    ''' stereo PCM audio, optionally trimmed by Form3's start and length, and with Form2's timecode
    ''' burned in when one is set. A refused overwrite or a cancel ends the whole batch at once,
    ''' while an encoding error only skips the current file.
    ''' </summary>
    Private Sub DV_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DV.DoWork

        Dim tcode1 As String
        Dim tcode2 As String
        Dim tcode3 As String
        Dim tcode4 As String
        Dim decoupe As String
        Dim dossierdest As String
        Dim fichier_sans_extension As String
        Dim arguments As String
        Dim destfinale As String
        Dim basetemp As String
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items
            ' Turns off the WinForms cross-thread check, so this worker thread can read ListBox1,
            ' CheckBox3 and dest, and write dest.Text and boxencode.Text without an
            ' InvalidOperationException.
            Control.CheckForIllegalCrossThreadCalls = False

            ' The source is probed only when all four timecode parts are set; objdata gets "-i"
            ' plus the quoted path before data() is called.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then

                Dim commandedata As String = "-i " & """" & fichier & """"
                objdata.StartInfo.Arguments = commandedata
                data()


            End If

            ' With CheckBox3 ticked, every output goes to the folder typed in dest; otherwise each
            ' file's own folder is used and shown in dest.
            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If

            Dim nomfichier As String = Path.GetFileName(fichier)

            Dim mainDir As New DirectoryInfo(dossierdest)
            ' The working folder takes a name that no folder holds yet.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            mainDir.CreateSubdirectory(nomtravail)

            Dim tempdir As String = dossierdest & "\" & nomtravail & "\"
            Dim reptemp As New DirectoryInfo(tempdir)
            ' The working folder is removed on each of the four exits handled below: after a
            ' successful move, on a refused overwrite, after a cancel, and in the Catch.
            reptemp.Attributes = IO.FileAttributes.Hidden

            ' Must match the encoder's output path, basetemp & ".mov", or the move below
            ' fails.
            Dim sortietemp As String = tempdir & nomfichier & ".mov"

            fichier_sans_extension = Path.GetFileNameWithoutExtension(nomfichier)
            ' basetemp is the source name inside the working folder with no extension added, and
            ' the encoder is told to write basetemp & ".mov". For C:\v\clip.avi with working
            ' folder W this gives C:\v\W\clip.avi.mov, the same path as sortietemp.
            basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier

            ' Local copies of Form2's timecode parts; decale below is handed these copies, and the
            ' drawtext filter reads them rather than Form2's fields.
            tcode1 = Form2.timecode1
            tcode2 = Form2.timecode2
            tcode3 = Form2.timecode3
            tcode4 = Form2.timecode4


            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(tcode1, tcode2, tcode3, tcode4)
            End If

            ' Start plus length gives " -ss h:m:s.f -t h:m:s.f", and start alone gives only -ss.
            ' With no start there is no trim, even when a length is set. For start parts 00, 01,
            ' 30, 00 and no length, the text is " -ss 00:01:30.00".
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
            Else
                decoupe = Nothing
            End If

            ' With a timecode the output is named <name>_DV_TC.mov and gets a drawtext filter;
            ' without one it is <name>_DV.mov.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then

                destfinale = dossierdest & "\" & fichier_sans_extension & "_DV_TC.mov"

                ' An existing output brings up a Yes/No prompt. No removes the working folder,
                ' sets cancelled and leaves the sub, so later files in the list are not processed.
                ' Yes resets cancelled to False, and the final MoveFile then replaces the file.
                If File.Exists(destfinale) = True Then

                    Dim answer As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichier_sans_extension & "_DV_TC.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                    If (answer = DialogResult.No) Then
                        My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)

                        cancelled = True
                        Exit Sub

                    ElseIf (answer = DialogResult.Yes) Then

                        cancelled = False

                    End If

                End If

                ' Inside the timecode text each colon is escaped as \:. The timecode is counted at
                ' r=25 to match -r 25, centred horizontally two line heights above the bottom
                ' edge, and sized from tc. The -y flag lets the encoder replace a leftover file at
                ' the working path.
                arguments = " -threads 8 -i " & """" & fichier & """" & decoupe & " -acodec pcm_s16le -ar 48000 -ac 2 -s 720x576 -vcodec dvvideo -b:v 25000 -r 25 -vf " & """" & "drawtext=fontfile=arial.ttf: timecode='" & tcode1 & "\:" & tcode2 & "\:" & tcode3 & "\:" & tcode4 & "': r=25: x=(w-tw)/2: y=h-(2*lh): fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" & """" & " -y " & """" & basetemp & """" & ".mov"
            Else

                destfinale = dossierdest & "\" & fichier_sans_extension & "_DV.mov"

                If File.Exists(destfinale) = True Then

                    Dim answer As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichier_sans_extension & "_DV.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                    If (answer = DialogResult.No) Then
                        My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)

                        cancelled = True
                        Exit Sub

                    ElseIf (answer = DialogResult.Yes) Then

                        cancelled = False

                    End If

                End If

                ' Same DV settings as the timecode case, without the drawtext filter.
                arguments = " -threads 8 -i " & """" & fichier & """" & decoupe & " -acodec pcm_s16le -ar 48000 -ac 2 -s 720x576 -vcodec dvvideo -b:v 25000 -r 25 -y " & """" & basetemp & """" & ".mov"
            End If


            ' Only the encode, the move and the clean-up sit inside this Try. Exceptions from
            ' earlier steps, such as creating the working folder, escape DoWork and reach
            ' RunWorkerCompleted as e.Error.
            Try

                point()
                boxencode.Text = "Fichier en cours : " & nomfichier
                ' objProcess is shared by all four workers, so its arguments must be set just
                ' before start() for this file.
                objProcess.StartInfo.Arguments = arguments
                start()

                ' cancelled is read as soon as start() returns. When it is True, the partial
                ' output goes with the working folder and the rest of the batch is skipped.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Exit Sub
                End If

                ' With CheckBox2 ticked, the source file's folder is opened through
                ' Explorateur.ouvrir before the move. fichier is reused to hold that folder path
                ' and is not read again in this pass.
                If CheckBox2.Checked = True Then
                    Dim value As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = value.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' Replaces any file the user agreed to overwrite. The working folder is removed
                ' only after the move succeeds; a failed move jumps to the Catch, which removes it
                ' as well.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch

                ' After a failure the loop still moves on to the next file. cancelled is set once the
                ' loop has ended, which hides the finished message.
                My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)

                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' echec only gathers failures; one failed file is enough to mark the batch.
                echec = True

            End Try


        Next
        ' Uses Or, so echec can set cancelled but never clear it.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Runs on the UI thread after DV_DoWork ends, whether it finished, left early or threw. An
    ''' escaped exception counts as a cancel, and termine() is called in every case. The DV PAL
    ''' success text is shown only when nothing cancelled and the status does not already read
    ''' "Encodage annulé".
    ''' </summary>
    Private Sub DV_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DV.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DV PAL terminé !"
        End If

    End Sub

#End Region

#Region "H.264"

    ''' <summary>
    ''' Encodes each listed file to H.264 with 192k MP3 audio and 1400k video, in the container
    ''' given by ComboBox2's extension. Each pass first runs framedata with objframe set to
    ''' "-show_frames" on the file, then adds yadif deinterlacing when the result marks the file as
    ''' interlaced.
    ''' </summary>
    Private Sub h264_TBD_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_TBD.DoWork


        Dim Params As String
        Dim dossierdest As String
        Dim nomsansext As String
        Dim entrelacement As String
        Dim formatpixel As String
        Dim destfinale As String
        Dim basetemp As String
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items

            ' As in DV_DoWork, the cross-thread check is turned off for this worker.
            Control.CheckForIllegalCrossThreadCalls = False

            Dim fileframe As String = "-i " & """" & fichier & """" & " -show_frames"
            ' Setting objframe's arguments before framedata starts is what ties the frame probe to
            ' this file.
            objframe.StartInfo.Arguments = fileframe
            ' RunWorkerAsync throws if framedata is still busy; the wait below lets it finish.
            entrelace = Nothing
            ' Clearing tff along with entrelace keeps the previous file's field order out of this
            ' file's filter.
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Polls every 100 ms with no timeout, until framedata has set this file's entrelace
            ' and tff and ended.
            If entrelace = Nothing Then
                Do
                    ' Sleep blocks only this worker thread, not the UI, while framedata runs.
                    System.Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If


            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If
            Dim nomfichier As String = Path.GetFileName(fichier)

            Dim infodest As New DirectoryInfo(dossierdest)
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodest.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = dossierdest & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden

            ' The output extension comes from ComboBox2.Text, for example ".mp4". For
            ' C:\v\clip.avi with working folder W, the encoder writes C:\v\W\clip.avi.mp4, which
            ' matches sortietemp, and the file is then moved to C:\v\clip_H.264.mp4.
            Dim sortietemp As String = dossiertemp & nomfichier & ComboBox2.Text
            nomsansext = Path.GetFileNameWithoutExtension(nomfichier)
            destfinale = dossierdest & "\" & nomsansext & "_H.264" & ComboBox2.Text
            basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier
            ' Forces 4:2:0 pixel format on the libx264 output, whatever the source's layout.
            formatpixel = "-pix_fmt yuv420p"
            ' entrelace = 1 marks an interlaced source. yadif's options are mode:parity:deint, so
            ' mode 0 gives one output frame per input frame, tff fills the parity slot, and deint
            ' 0 deinterlaces every frame. Any other value, Nothing included, adds no filter.
            If entrelace = 1 Then
                entrelacement = " -filter:v yadif=0:" & tff & ":0"
            Else
                entrelacement = Nothing
            End If

            ' Same prompt as DV_DoWork: No removes the working folder and ends the batch, and Yes
            ' lets MoveFile replace the file.
            If File.Exists(destfinale) = True Then

                Dim answer As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                If (answer = DialogResult.No) Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    cancelled = True
                    Exit Sub

                ElseIf (answer = DialogResult.Yes) Then

                    cancelled = False

                End If

            End If

            ' The filter comes after -i, so it applies to the output rather than the input; -y
            ' lets the encoder replace a leftover file at the working path.
            Params = " -threads 8 -i " & """" & fichier & """" & entrelacement & " -acodec mp3 -b:a 192k -vcodec libx264 -b:v 1400k " & formatpixel & " -y " & """" & basetemp & """" & ComboBox2.Text

            Try

                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = Params
                ' As in the DV path, start() runs the encode with these arguments, and cancelled
                ' is checked as soon as it returns.
                start()

                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Exit Sub
                End If

                If CheckBox2.Checked = True Then
                    Dim value As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = value.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' Move with overwrite, then remove the working folder; a failure in either step
                ' lands in the Catch.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch

                ' A failure here also lets the loop continue; cancelled is set once it has ended.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True

            End Try


        Next
        ' Or keeps any earlier True; echec can only add to it.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Same completion logic as the DV handler, with the H.264 finished text.
    ''' </summary>
    Private Sub h264_TBD_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_TBD.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Same per-file steps as h264_TBD_DoWork; only the encoder settings differ, with 256k MP3
    ''' audio and 8000k video.
    ''' </summary>
    Private Sub h264_BD_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_BD.DoWork

        Dim Params As String
        Dim dossierdest As String
        Dim nomsansext As String
        Dim entrelacement As String
        Dim formatpixel As String
        Dim destfinale As String
        Dim basetemp As String
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items

            Control.CheckForIllegalCrossThreadCalls = False

            Dim fileframe As String = "-i " & """" & fichier & """" & " -show_frames"
            objframe.StartInfo.Arguments = fileframe
            entrelace = Nothing
            tff = Nothing
            ' framedata must be idle here, as in h264_TBD_DoWork, so each file's probe starts only
            ' after the previous one ended.
            framedata.RunWorkerAsync()

            ' Blocks this worker in 100 ms steps until framedata is no longer busy, with no
            ' timeout.
            If entrelace = Nothing Then
                Do
                    System.Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If


            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If
            Dim nomfichier As String = Path.GetFileName(fichier)

            Dim infodest As New DirectoryInfo(dossierdest)
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodest.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = dossierdest & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden

            Dim sortietemp As String = dossiertemp & nomfichier & ComboBox2.Text
            nomsansext = Path.GetFileNameWithoutExtension(nomfichier)
            destfinale = dossierdest & "\" & nomsansext & "_H.264" & ComboBox2.Text
            basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier
            formatpixel = "-pix_fmt yuv420p"
            ' Same yadif choice as h264_TBD_DoWork: the filter is added only when entrelace is 1.
            If entrelace = 1 Then
                entrelacement = " -filter:v yadif=0:" & tff & ":0"
            Else
                entrelacement = Nothing
            End If

            If File.Exists(destfinale) = True Then

                Dim answer As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                If (answer = DialogResult.No) Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    cancelled = True
                    Exit Sub

                ElseIf (answer = DialogResult.Yes) Then

                    cancelled = False

                End If

            End If

            ' Identical to the h264_TBD_DoWork command except for the audio bitrate (256k) and
            ' video bitrate (8000k).
            Params = " -threads 8 -i " & """" & fichier & """" & entrelacement & " -acodec mp3 -b:a 256k -vcodec libx264 -b:v 8000k " & formatpixel & " -y " & """" & basetemp & """" & ComboBox2.Text

            Try

                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = Params
                start()

                ' On a cancel, the partial file goes with the working folder and the batch stops.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Exit Sub
                End If

                If CheckBox2.Checked = True Then
                    Dim value As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = value.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' The working folder is removed only after the move has replaced the destination.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch

                ' Errors here set echec and the loop goes on to the next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True

            End Try


        Next
        ' A failure on any file reaches cancelled only after every file has had its turn.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Same completion logic as the other handlers, with the H.264 finished text.
    ''' </summary>
    Private Sub h264_BD_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_BD.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the other H.264 workers, with the highest bitrates: 320k MP3 audio and 20000k
    ''' video.
    ''' </summary>
    Private Sub h264_DS_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_DS.DoWork

        Dim Params As String
        Dim dossierdest As String
        Dim nomsansext As String
        Dim entrelacement As String
        Dim formatpixel As String
        Dim destfinale As String
        Dim basetemp As String
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items

            Control.CheckForIllegalCrossThreadCalls = False

            Dim fileframe As String = "-i " & """" & fichier & """" & " -show_frames"
            objframe.StartInfo.Arguments = fileframe
            entrelace = Nothing
            tff = Nothing
            ' Starts the frame probe for this file after entrelace and tff are cleared; the loop
            ' below waits for it to end.
            framedata.RunWorkerAsync()

            If entrelace = Nothing Then
                Do
                    System.Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If


            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If
            Dim nomfichier As String = Path.GetFileName(fichier)

            Dim infodest As New DirectoryInfo(dossierdest)
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodest.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = dossierdest & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden

            Dim sortietemp As String = dossiertemp & nomfichier & ComboBox2.Text
            nomsansext = Path.GetFileNameWithoutExtension(nomfichier)
            destfinale = dossierdest & "\" & nomsansext & "_H.264" & ComboBox2.Text
            basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier
            formatpixel = "-pix_fmt yuv420p"
            ' yadif is added only for an entrelace value of 1, with tff as the field parity.
            If entrelace = 1 Then
                entrelacement = " -filter:v yadif=0:" & tff & ":0"
            Else
                entrelacement = Nothing
            End If

            ' No removes the working folder and ends the batch; Yes lets the final move overwrite
            ' the file.
            If File.Exists(destfinale) = True Then

                Dim answer As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                If (answer = DialogResult.No) Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    cancelled = True
                    Exit Sub

                ElseIf (answer = DialogResult.Yes) Then

                    cancelled = False

                End If

            End If

            ' Only the audio bitrate (320k) and video bitrate (20000k) differ from the other two
            ' H.264 commands.
            Params = " -threads 8 -i " & """" & fichier & """" & entrelacement & " -acodec mp3 -b:a 320k -vcodec libx264 -b:v 20000k " & formatpixel & " -y " & """" & basetemp & """" & ComboBox2.Text

            Try

                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = Params
                start()

                ' A cancel seen after start() discards this file's output and skips the rest of
                ' the list.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Exit Sub
                End If

                If CheckBox2.Checked = True Then
                    Dim value As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = value.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' Moves the encoder's output to <name>_H.264 plus the chosen extension, replacing
                ' any existing file.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch

                ' Clean-up and error report for this file only; the loop continues.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True

            End Try


        Next
        ' One failed file among many still marks the batch, so the finished message is not shown.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Completion for the highest-bitrate H.264 worker, with the same checks as the other handlers.
    ''' </summary>
    Private Sub h264_DS_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_DS.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

#End Region

End Class
