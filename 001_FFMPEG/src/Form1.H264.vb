' Encodes every path in ListBox1 to H.264 MP4 with FFmpeg, in three background-worker variants
' that differ only in their audio and video bitrates. For each file the worker first sets
' objframe's -show_frames arguments and runs framedata, then waits for it and reads the shared
' entrelace and tff fields to decide on a yadif deinterlace filter. The encode writes into a
' hidden working folder under the destination; after success the result is moved to
' <name>_H.264.mp4 beside that folder, and the folder is deleted. The shared cancelled flag, read
' after each encode and in the completion handlers, ends the batch and decides the final status
' text.
Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

#Region "Encodage H.264"


    ''' <summary>
    ''' Processes the list in order, one file at a time, with 256k mp3 audio and 8000k video. A
    ''' failure inside the Try skips only that file. A No at the overwrite prompt, or cancelled
    ''' being set after an encode, ends the whole batch.
    ''' </summary>
    Private Sub h264_BD_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles h264_BD.DoWork
        For Each item As String In ListBox1.Items

            Dim fileframe As String
            Dim nomfichier As String
            Dim dossiertemp As String
            Dim sortietemp As String

            ' Turns off the cross-thread check so this worker thread can read ListBox1 and dest
            ' and set boxencode.Text without Invoke. The setting is shared, so it stays off for
            ' every control afterwards.
            Form1.CheckForIllegalCrossThreadCalls = False
            ' With item C:\a b.avi this gives -i "C:\a b.avi" -show_frames; the quotes keep a path
            ' with spaces as one argument.
            fileframe = "-i """ & item & """ -show_frames"
            objframe.StartInfo.Arguments = fileframe
            ' RunWorkerAsync throws InvalidOperationException if framedata is still busy; the wait
            ' below lets the run for the previous file finish.
            entrelace = Nothing
            ' Both fields are cleared before each run, so values from the previous file cannot
            ' choose this file's filter.
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Blocks this thread, polling every 100 ms, until framedata has read this file's
            ' entrelace and tff and ended. Nothing here times out.
            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            Dim basetemp As String

            Dim destdirectory As String
            Dim h264dest As String


            ' With CheckBox3 checked, every output goes to the folder typed in dest. Otherwise
            ' each file's own folder is used and written back into dest, so each later file can
            ' change dest.Text again.
            If CheckBox3.Checked Then
                destdirectory = dest.Text
            Else
                destdirectory = Path.GetDirectoryName(item)
                dest.Text = destdirectory
            End If

            nomfichier = Path.GetFileName(item)

            Dim infodest As New DirectoryInfo(destdirectory)

            ' A new working folder is needed on every pass because each way out of the loop body
            ' deletes it; its name is one that no folder holds yet.
            Dim nomtravail As String = Explorateur.nomtemp(destdirectory)
            infodest.CreateSubdirectory(nomtravail)

            ' The trailing backslash lets sortietemp be built by plain concatenation.
            dossiertemp = destdirectory & "\" & nomtravail & "\"

            Dim tempdir = New DirectoryInfo(dossiertemp)

            ' Hides the working folder so it is not shown in normal folder listings while the
            ' encode writes into it.
            tempdir.Attributes = System.IO.FileAttributes.Hidden

            ' FFmpeg writes to basetemp plus ".mp4", which is this same path: D:\v\clip.avi gives
            ' D:\v\temp\clip.avi.mp4.
            sortietemp = dossiertemp & nomfichier & ".mp4"

            ' Drops the extension, whatever its length: "clip.avi" and "clip.mpeg" give "clip".
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)

            ' Final name, for example D:\v\clip.avi with CheckBox3 unchecked gives
            ' D:\v\clip_H.264.mp4.
            h264dest = destdirectory & "\" & nomsansext & "_H.264.mp4"

            basetemp = destdirectory & "\" & nomtravail & "\" & nomfichier

            Dim pixfmt As String
            Dim yadif As String
            ' Forces 4:2:0 chroma in the output, whatever the source's pixel format.
            pixfmt = "-pix_fmt yuv420p"
            ' Deinterlaces only when entrelace is 1 after the wait. tff fills yadif's middle
            ' field, between 0 and 0, so a tff of 0 yields " -filter:v yadif=0:0:0".
            If entrelace = 1 Then
                yadif = " -filter:v yadif=0:" & tff & ":0"
            Else
                ' Nothing concatenates as an empty string, so the command then carries no filter
                ' at all.
                yadif = Nothing
            End If

            'vérification de l'existence du fichier de destination
            If File.Exists(h264dest) Then
                ' The user decides for each file. No deletes this file's working folder, clicks
                ' cancel and leaves DoWork, so the remaining files are not encoded.
                Dim result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    ' Yes clears cancelled and goes on. The existing destination is replaced later
                    ' by the overwriting MoveFile, while -y only covers the working copy.
                    cancelled = False
                End If
            End If

            ' The ".mp4" sits after the closing quote, so under standard Windows command-line
            ' parsing the quoted path and the suffix form one argument. -threads 8 comes before -i
            ' and so applies to the input side.
            Dim commande As String = " -threads 8 -i """ & item & """" & yadif & " -acodec mp3 -b:a 256k -vcodec libx264 -b:v 8000k " & pixfmt & " -y """ & basetemp & """" & ".mp4"
            Try
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande

                ' The outcome is read as soon as start() returns. If cancelled is True, the
                ' working folder is discarded and the batch ends. Otherwise the output at
                ' sortietemp is expected to be complete and is moved.
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                Else
                    If CheckBox2.Checked = True Then
                        Dim fileDirectory As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(item)
                        ' item now holds the source folder rather than the file; it is not read
                        ' again in this pass.
                        item = fileDirectory.DirectoryName
                        Explorateur.ouvrir(item)
                    End If

                    ' The folder is deleted only after the move succeeds. A failed move jumps to
                    ' the Catch, which deletes the folder instead.
                    My.Computer.FileSystem.MoveFile(sortietemp, h264dest, True)
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

            Catch
                ' Any exception in the Try, from start() or from the move, lands here. The working
                ' folder is removed, the user is told, and the loop goes on with the next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                'Ici on attrape l'erreur généré posiblement par ffmpeg
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub

    Private Sub h264_BD_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_BD.RunWorkerCompleted
        ' An exception that escapes DoWork, for example from creating the working folder outside
        ' the Try, arrives here in e.Error and is treated like a cancel.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The success text appears only if nothing cancelled and boxencode does not already read
        ' "Encodage annulé". And evaluates both sides, which does no harm here.
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Same steps as h264_BD_DoWork. Only the bitrates differ: 320k mp3 audio and 20000k video.
    ''' </summary>
    Private Sub h264_DS_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles h264_DS.DoWork
        For Each item As String In ListBox1.Items

            Dim fileframe As String
            Dim nomfichier As String
            Dim dossiertemp As String
            Dim sortietemp As String

            Form1.CheckForIllegalCrossThreadCalls = False
            fileframe = "-i """ & item & """ -show_frames"
            objframe.StartInfo.Arguments = fileframe
            ' Cleared before each run so the previous file's values cannot leak into this one.
            entrelace = Nothing
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Same open-ended 100 ms polling wait as in h264_BD_DoWork.
            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            Dim basetemp As String

            Dim destdirectory As String
            Dim h264dest As String


            If CheckBox3.Checked Then
                destdirectory = dest.Text
            Else
                destdirectory = Path.GetDirectoryName(item)
                dest.Text = destdirectory
            End If

            nomfichier = Path.GetFileName(item)

            Dim infodest As New DirectoryInfo(destdirectory)

            ' A fresh working folder for each file, removed on every exit path of the pass.
            Dim nomtravail As String = Explorateur.nomtemp(destdirectory)
            infodest.CreateSubdirectory(nomtravail)

            dossiertemp = destdirectory & "\" & nomtravail & "\"

            Dim tempdir = New DirectoryInfo(dossiertemp)

            tempdir.Attributes = System.IO.FileAttributes.Hidden

            sortietemp = dossiertemp & nomfichier & ".mp4"

            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)

            h264dest = destdirectory & "\" & nomsansext & "_H.264.mp4"

            basetemp = destdirectory & "\" & nomtravail & "\" & nomfichier

            Dim pixfmt As String
            Dim yadif As String
            pixfmt = "-pix_fmt yuv420p"
            If entrelace = 1 Then
                yadif = " -filter:v yadif=0:" & tff & ":0"
            Else
                yadif = Nothing
            End If

            'vérification de l'existence du fichier de destination
            If File.Exists(h264dest) Then
                Dim result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    ' Ends the whole batch, not just this file.
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' Same command shape as the other variants; only -b:a 320k and -b:v 20000k change.
            Dim commande As String = " -threads 8 -i """ & item & """" & yadif & " -acodec mp3 -b:a 320k -vcodec libx264 -b:v 20000k " & pixfmt & " -y """ & basetemp & """" & ".mp4"
            Try
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande

                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                Else
                    If CheckBox2.Checked = True Then
                        Dim fileDirectory As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(item)
                        item = fileDirectory.DirectoryName
                        Explorateur.ouvrir(item)
                    End If

                    ' Overwrite True replaces a destination the user agreed to overwrite.
                    My.Computer.FileSystem.MoveFile(sortietemp, h264dest, True)
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                'Ici on attrape l'erreur généré posiblement par ffmpeg
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub

    Private Sub h264_DS_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_DS.RunWorkerCompleted
        ' Same completion logic as h264_BD_RunWorkerCompleted, so status text behaves alike for
        ' every variant.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Third variant with 320k mp3 audio and 50000k video. Every other step matches h264_BD_DoWork.
    ''' </summary>
    Private Sub h264_THD_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles h264_THD.DoWork
        For Each item As String In ListBox1.Items

            Dim fileframe As String
            Dim nomfichier As String
            Dim dossiertemp As String
            Dim sortietemp As String

            Form1.CheckForIllegalCrossThreadCalls = False
            fileframe = "-i """ & item & """ -show_frames"
            objframe.StartInfo.Arguments = fileframe
            entrelace = Nothing
            tff = Nothing
            ' Must follow the reset of entrelace and tff, or the wait below could read stale
            ' values.
            framedata.RunWorkerAsync()

            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            Dim basetemp As String

            Dim destdirectory As String
            Dim h264dest As String


            If CheckBox3.Checked Then
                destdirectory = dest.Text
            Else
                destdirectory = Path.GetDirectoryName(item)
                dest.Text = destdirectory
            End If

            nomfichier = Path.GetFileName(item)

            Dim infodest As New DirectoryInfo(destdirectory)

            Dim nomtravail As String = Explorateur.nomtemp(destdirectory)
            infodest.CreateSubdirectory(nomtravail)

            dossiertemp = destdirectory & "\" & nomtravail & "\"

            Dim tempdir = New DirectoryInfo(dossiertemp)

            tempdir.Attributes = System.IO.FileAttributes.Hidden

            sortietemp = dossiertemp & nomfichier & ".mp4"

            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)

            h264dest = destdirectory & "\" & nomsansext & "_H.264.mp4"

            basetemp = destdirectory & "\" & nomtravail & "\" & nomfichier

            Dim pixfmt As String
            Dim yadif As String
            pixfmt = "-pix_fmt yuv420p"
            If entrelace = 1 Then
                yadif = " -filter:v yadif=0:" & tff & ":0"
            Else
                yadif = Nothing
            End If

            'vérification de l'existence du fichier de destination
            If File.Exists(h264dest) Then
                Dim result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    ' Leaves the loop, so files after this one in ListBox1 are skipped.
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' -b:v 50000k is the highest video bitrate of the three variants.
            Dim commande As String = " -threads 8 -i """ & item & """" & yadif & " -acodec mp3 -b:a 320k -vcodec libx264 -b:v 50000k " & pixfmt & " -y """ & basetemp & """" & ".mp4"
            Try
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande

                start()
                ' A cancel reported once start() returns discards this file's output and stops the
                ' batch.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                Else
                    If CheckBox2.Checked = True Then
                        Dim fileDirectory As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(item)
                        item = fileDirectory.DirectoryName
                        Explorateur.ouvrir(item)
                    End If

                    My.Computer.FileSystem.MoveFile(sortietemp, h264dest, True)
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If

            Catch
                ' Runs for any exception in the Try; the loop then continues with the next item.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                'Ici on attrape l'erreur généré posiblement par ffmpeg
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Runs after DoWork ends, whether normally or by exception, and calls termine() in both cases
    ''' before the status check.
    ''' </summary>
    Private Sub h264_THD_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_THD.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub

#End Region

End Class
