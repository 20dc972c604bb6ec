' Runs the per-file ffmpeg jobs for two modes: one frame grabbed as a JPEG, and a two-pass PAL DVD
' MPEG. It also handles the settings panel, the file list and destination drops, and starting and
' stopping a run. demarrer_Click checks the Form2 settings the chosen mode needs and starts that
' mode's BackgroundWorker through travaux(). Each DoWork loop builds an ffmpeg argument string per
' file, sets it on objProcess and calls start(). It then moves the result out of a hidden working
' folder into the destination. The cancelled flag is shared by cancel_Click, the overwrite
' prompts, the DoWork loops and the RunWorkerCompleted handlers, which call termine() and pick the
' final status text.
Imports System.IO
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Rendering
Imports Microsoft.VisualBasic.CallType

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Its Text is the key looked up in travaux() by demarrer_Click, so each mode text it can hold
    ''' must match a key there exactly.
    ''' </summary>
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents demarrer As System.Windows.Forms.Button
    Friend WithEvents vider As System.Windows.Forms.Button
    Friend WithEvents parcourir As System.Windows.Forms.Button
    Friend WithEvents slash As System.Windows.Forms.Label
    ''' <summary>
    ''' Listed under "DVD" in travaux(), so demarrer_Click can start it and cancel_Click reaches it
    ''' with the other workers.
    ''' </summary>
    Friend WithEvents dvd As System.ComponentModel.BackgroundWorker

    '==================== VIGNETTE ==========================

    Private Sub jpeg_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles jpeg.RunWorkerCompleted
        ' An exception that escaped DoWork arrives here as e.Error, and it is treated like a
        ' cancel so that the success text is not shown.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The success text appears only when neither the flag nor the status box shows a cancel.
        ' Both operands of And are evaluated.
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en QT JPEG terminé !"
        End If
    End Sub

    ''' <summary>
    ''' For each listed file, grabs one frame at the optional Form3 start time, scales it to
    ''' Form2.taille and writes it as a JPEG into a hidden working folder. The JPEG then moves into
    ''' the destination folder as name.jpg.
    ''' </summary>
    Private Sub Vignettes_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Vignettes.DoWork
        Dim fichier As String

        'Instruction de l'encodage
        Dim arguments As String
        Dim result As DialogResult
        Dim timing As String
        ' Each item is a full path, as added by ListBox1_DragDrop or parcourir_Click.
        For Each fichier In ListBox1.Items
            'Test de définition du dossier de destination
            Control.CheckForIllegalCrossThreadCalls = False
            ' Passed to ffmpeg's -s option; demarrer_Click refuses the "Image vidéo" mode while it
            ' is empty.
            Dim taille As String = Form2.taille
            Dim dossierdest As String
            ' With CheckBox3 ticked, every output goes to the folder in dest. Otherwise it goes
            ' beside its source, and dest is updated to show that folder: C:\video\clip.avi gives
            ' C:\video.
            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If
            Dim nomfichier As String = Path.GetFileName(fichier)

            'création de dossier temporaire
            Dim infodest As New DirectoryInfo(dossierdest)
            ' The working folder takes a name that no folder holds yet. It is deleted after every
            ' file, so each file starts with an empty one.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            ' temppath ends with a backslash, so file names can be appended to it directly.
            infodest.CreateSubdirectory(nomtravail)
            Dim temppath As String = dossierdest & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(temppath)
            ' Assigning Attributes replaces all of the folder's attributes with Hidden alone.
            infotemp.Attributes = FileAttributes.Hidden
            ' With source clip.avi, destination C:\video and working folder T, this is
            ' C:\video\T\clip.avi.jpg.
            Dim sortietemp As String = temppath & nomfichier & ".jpg"
            ' Drops the extension, so "clip.avi" gives "clip".
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            ' For the same source, the final file is C:\video\clip.jpg.
            Dim destfinale As String = dossierdest & "\" & nomsansext & ".jpg"
            Dim basetemp As String = dossierdest & "\" & nomtravail & "\" & nomfichier

            'Paramètres de temps
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                timing = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
            Else
                ' Concatenating Nothing adds nothing, so ffmpeg gets no seek and -vframes 1 takes
                ' the first frame.
                timing = Nothing
            End If
            'test demandant si le fichier existe
            If System.IO.File.Exists(destfinale) Then
                ' The prompt is asked per file, just before that file is encoded.
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & ".jpg existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = System.Windows.Forms.DialogResult.No Then
                    ' A No ends the whole run, not just this file. The working folder made for
                    ' this file is removed first.
                    My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    ' This runs cancel_Click, whose own "Êtes-vous sûr ?" prompt decides whether
                    ' cancelled gets set. The Exit Sub below ends the loop whatever that answer
                    ' is.
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = System.Windows.Forms.DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' The closing quote falls before ".jpg", so the encoder receives
            ' dossierdest\temp\clip.avi.jpg, which is the same path as sortietemp. Both must change
            ' together.
            arguments = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & timing & " -vcodec mjpeg -vframes 1 -an -f rawvideo -s " & taille & " -y " & Chr(34) & basetemp & Chr(34) & ".jpg"
            ' Any exception in the encode or the move deletes the working folder, shows an error
            ' and plays a sound. The loop then goes on with the next file.
            Try
                point()
                boxencode.Text = "Fichier en cours : " & nomfichier
                objProcess.StartInfo.Arguments = arguments
                ' The steps after this read cancelled and move sortietemp, so they expect ffmpeg
                ' to have finished when start() returns.
                start()
                ' After a cancel, the partial output is dropped with the working folder and no
                ' later file is processed.
                If cancelled Then
                    My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                ' With CheckBox2 ticked, the source's folder is opened once per file, before the
                ' move.
                If CheckBox2.Checked = True Then
                    Dim infofichier As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    Dim directory As String = infofichier.DirectoryName
                    Explorateur.ouvrir(directory)
                End If
                ' Overwrite is True, so an existing destfinale is replaced; the prompt above has
                ' already asked about it.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same rules as jpeg_RunWorkerCompleted, with the frame-grab success text.
    ''' </summary>
    Private Sub Vignettes_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Vignettes.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Création d'image vidéo terminé !"
        End If
    End Sub

    '====================================== DVD =====================================


    Private Sub dvd_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles dvd.DoWork
        ' Follows the steps of Vignettes_DoWork, but runs ffmpeg twice on each file, pass 1 then
        ' pass 2, with the PAL DVD target. The result is named name_DVD.mpg, and an optional
        ' duration can be added to the start time.
        Dim fichier As String

        'Instruction de l'encodage
        Dim arguments As String
        Dim arguments2 As String
        Dim result As DialogResult
        Dim timing As String
        For Each fichier In ListBox1.Items
            'Test de définition du dossier de destination
            Control.CheckForIllegalCrossThreadCalls = False
            Dim dossierdest As String
            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                dest.Text = dossierdest
            End If
            Dim nomfichier As String = Path.GetFileName(fichier)
            Dim infodest As New DirectoryInfo(dossierdest)
            ' A fresh working folder is made for each file and deleted on every exit path below.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodest.CreateSubdirectory(nomtravail)
            Dim temppath As String = dossierdest & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(temppath)
            infotemp.Attributes = FileAttributes.Hidden
            ' For clip.avi in C:\video with working folder T, this is C:\video\T\clip.avi.mpg, and
            ' destfinale is C:\video\clip_DVD.mpg.
            Dim sortietemp As String = temppath & nomfichier & ".mpg"
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            Dim destfinale As String = dossierdest & "\" & nomsansext & "_DVD.mpg"
            Dim basetemp As String = dossierdest & "\" & nomtravail & "\" & nomfichier

            'Paramètres de temps
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                timing = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""

            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                timing = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
            Else
                timing = Nothing
            End If
            'test demandant si le fichier existe
            If System.IO.File.Exists(destfinale) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_DVD.mpg existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = System.Windows.Forms.DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = System.Windows.Forms.DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' The two strings differ only in -pass, so any other option change must be made in
            ' both. -target pal-dvd sets the DVD stream settings. +ildct with -top 1 encodes
            ' interlaced, top field first. As in the JPEG mode, the closing quote falls before
            ' ".mpg", so the output path equals sortietemp.
            arguments = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & timing & " -pass 1 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y " & Chr(34) & basetemp & Chr(34) & ".mpg"
            arguments2 = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & timing & " -pass 2 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y " & Chr(34) & basetemp & Chr(34) & ".mpg"

            Try
                point()
                boxencode.Text = "Fichier en cours : " & nomfichier
                ' Mettre à jour les arguments
                objProcess.StartInfo.Arguments = arguments
                start()
                ' The subtraction converts fencode's text to a number and back; IsNumeric keeps
                ' that conversion from throwing. verrouille sets it to 0 when a run starts.
                If IsNumeric(fencode.Text) Then fencode.Text -= 1
                ' Checked between the passes, so a cancel during pass 1 keeps pass 2 from
                ' starting.
                If cancelled Then
                    My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                ' Mettre à jour les arguments 2
                objProcess.StartInfo.Arguments = arguments2
                ' Pass 2 writes the same output path, and -y lets it replace the pass 1 file.
                start()
                If cancelled Then
                    My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If

                If CheckBox2.Checked = True Then
                    Dim infofichier As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    Dim directory As String = infofichier.DirectoryName
                    Explorateur.ouvrir(directory)
                End If
                ' Only the pass 2 result is moved, replacing any existing destination file.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                My.Computer.FileSystem.DeleteDirectory(temppath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try

        Next
    End Sub

    ''' <summary>
    ''' Same rules as the other completion handlers, with the DVD success text.
    ''' </summary>
    Private Sub dvd_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles dvd.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage du DVD terminé !"
        End If
    End Sub

    '===================================== BOUTON SETTINGS ==================================

    Private Sub settings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles settings.Click
        ' The button text records whether the Form2 panel is open: "<< Paramètres" means open, as
        ' an MDI child with this form at MaximumSize. These Form2 checks run before the toggle,
        ' and the later ones run after it on both open and close.
        If Form2.rate <> Nothing Then
            Form2.fps.Checked = True
        End If
        If Form2.inout <> Nothing Then
            Form2.inandout.Checked = True
        End If
        ' demarrer_Click tests for "Paramètres >>" to decide whether to open the panel, so these
        ' two texts must stay in step with it.
        If settings.Text = "<< Paramètres" Then
            Me.Size = Me.MinimumSize
            Form2.Close()
            settings.Text = "Paramètres >>"

        Else
            Me.Size = Me.MaximumSize
            Form2.MdiParent = Me
            Form2.Show()
            settings.Text = "<< Paramètres"

        End If




        ' Presets apply only when the panel has just opened. Each value is typed into its field
        ' and the button beside it is clicked, as a user would, so Form2's own handler takes it.
        ' For example, "H.264 (bas débit)" gives resolution "Source", video 8000 and audio 256.
        If ComboBox1.Text = "H.264 (très bas débit)" And settings.Text = "<< Paramètres" Then
            Form2.h264.Enabled = True
            Form2.Button4.Enabled = True
            Form2.Button3.Enabled = True
            Form2.Button5.Enabled = True
            Form2.vpixels.Text = "Source"
            Form2.Button4.PerformClick()
            Form2.vdebit.Text = "1400"
            Form2.Button3.PerformClick()
            Form2.vaudio.Text = "192"
            Form2.Button5.PerformClick()
        ElseIf ComboBox1.Text = "H.264 (bas débit)" And settings.Text = "<< Paramètres" Then
            Form2.h264.Enabled = True
            Form2.Button4.Enabled = True
            Form2.Button3.Enabled = True
            Form2.Button5.Enabled = True
            Form2.vpixels.Text = "Source"
            Form2.Button4.PerformClick()
            Form2.vdebit.Text = "8000"
            Form2.Button3.PerformClick()
            Form2.vaudio.Text = "256"
            Form2.Button5.PerformClick()
        ElseIf ComboBox1.Text = "H.264 (débit standard)" And settings.Text = "<< Paramètres" Then
            Form2.h264.Enabled = True
            Form2.Button4.Enabled = True
            Form2.Button3.Enabled = True
            Form2.Button5.Enabled = True
            Form2.vpixels.Text = "Source"
            Form2.Button4.PerformClick()
            Form2.vdebit.Text = "20000"
            Form2.Button3.PerformClick()
            Form2.vaudio.Text = "320"
            Form2.Button5.PerformClick()
        ElseIf ComboBox1.Text = "H.264 (très haut débit)" And settings.Text = "<< Paramètres" Then
            Form2.h264.Enabled = True
            Form2.Button4.Enabled = True
            Form2.Button3.Enabled = True
            Form2.Button5.Enabled = True
            Form2.vpixels.Text = "Source"
            Form2.Button4.PerformClick()
            Form2.vdebit.Text = "50000"
            Form2.Button3.PerformClick()
            Form2.vaudio.Text = "320"
            Form2.Button5.PerformClick()
        End If


        ' After a preset loads, the mode switches to "H.264 (paramétrable)". A start then runs
        ' h264_parametrable with the values now in Form2, and demarrer_Click checks them.
        If settings.Text = "<< Paramètres" AndAlso (ComboBox1.Text = "H.264 (très bas débit)" Or ComboBox1.Text = "H.264 (bas débit)" Or ComboBox1.Text = "H.264 (débit standard)" Or ComboBox1.Text = "H.264 (très haut débit)") Then
            ComboBox1.Text = "H.264 (paramétrable)"
        End If

        ' The rules here are inverted: an unset auto or compression clears its box, while the
        ' other stored values tick theirs.
        If Form2.auto = Nothing Then
            Form2.autotime.Checked = False
        End If
        If Form2.color <> Nothing Then
            Form2.couleurs.Checked = True
        End If
        If Form2.croped <> Nothing Then
            Form2.crop.Checked = True
        End If
        ' The timecode is restored only when all four parts are stored. The fields and Button8 are
        ' then disabled, so it cannot be edited here.
        If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
            Form2.tc.Checked = True
            Form2.Button8.Enabled = False
            Form2.tc1.Text = Form2.timecode1
            Form2.tc2.Text = Form2.timecode2
            Form2.tc3.Text = Form2.timecode3
            Form2.tc4.Text = Form2.timecode4
            Form2.tc1.Enabled = False
            Form2.tc2.Enabled = False
            Form2.tc3.Enabled = False
            Form2.tc4.Enabled = False
        End If
        If Form2.pass <> Nothing Then
            Form2.passages.Checked = True
        End If
        If Form2.compression = Nothing Then
            Form2.compress.Checked = False
        End If
        If Form2.framerate <> Nothing Then
            Form2.frame.Text = Form2.framerate
            Form2.Button6.Enabled = False
        End If
        ' Each stored value is copied into its field, and that field and its button are then
        ' disabled.
        If Form2.taille <> Nothing Then
            Form2.vsize.Text = Form2.taille
            Form2.Button2.Enabled = False
            Form2.vsize.Enabled = False
        End If
        If Form2.pixels <> Nothing Then
            Form2.vpixels.Text = Form2.pixels
            Form2.Button4.Enabled = False
            Form2.vpixels.Enabled = False
        End If
        If Form2.debit <> Nothing Then
            Form2.vdebit.Text = Form2.debit
            Form2.Button3.Enabled = False
            Form2.vdebit.Enabled = False
        End If
        If Form2.audio <> Nothing Then
            Form2.vaudio.Text = Form2.audio
            Form2.Button5.Enabled = False
            Form2.vaudio.Enabled = False
        End If
        If Form2.jpgpixels <> Nothing Then
            Form2.jpixels.Text = Form2.jpgpixels
            Form2.bjpeg.Enabled = False
            Form2.jpixels.Enabled = False
        End If
    End Sub
    Private Sub ListBox1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListBox1.DragEnter
        ' Only file drops are accepted; anything else shows the no-drop cursor.
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub ListBox1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListBox1.DragDrop
        ' False asks for the data without format conversion. Each entry is a full path to a file
        ' or a folder.
        Dim chemins As String() = e.Data.GetData("FileDrop", False)
        Dim i As Integer
        For i = 0 To chemins.Length - 1
            ' A folder gives only its top-level files, with no type filter and no duplicate check.
            If Not Directory.Exists(chemins(i)) Then
                ListBox1.Items.Add(chemins(i))
            Else
                Dim objDir As DirectoryInfo = New DirectoryInfo(chemins(i))
                Dim arrFIleInfo() As FileInfo = objDir.GetFiles()
                Dim objFile As FileInfo
                For Each objFile In arrFIleInfo
                    ListBox1.Items.Add(objFile.FullName)
                Next
            End If
        Next
    End Sub

    Private Sub dest_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dest.DragEnter
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    Private Sub dest_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dest.DragDrop

        ' Every dropped path overwrites dest.Text, so the last one wins. The drop also switches to
        ' a fixed destination (CheckBox3) and turns off opening the source folder (CheckBox2).
        Dim chemins As String() = e.Data.GetData("FileDrop", True)
        Dim item As String
        For Each item In chemins
            dest.Text = item
            CheckBox3.Checked = True
            CheckBox2.Checked = False
        Next
    End Sub
    '==================== BOUTONS ==========================

    Private Sub parcourir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles parcourir.Click
        ' Chosen files are appended to the list, with no duplicate check. RestoreDirectory puts
        ' the process's current directory back after the dialog closes.
        Dim dlg As New OpenFileDialog
        dlg.RestoreDirectory = True
        dlg.Multiselect = True
        dlg.Title = "Importer les éléments"
        If dlg.ShowDialog() = DialogResult.OK Then
            ListBox1.Items.AddRange(dlg.FileNames)
        End If
    End Sub

    ''' <summary>
    ''' Resets the status display and empties the list. Nothing here stops a running worker.
    ''' </summary>
    Private Sub vider_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles vider.Click
        Me.Text = nom
        boxencode.ForeColor = Color.DarkGray
        boxencode.Text = "Aucun fichier en cours d'encodage"
        slash.Visible = False
        fencode.Visible = False
        ListBox1.Items.Clear()
        Label2.Text = 0
        ffmpeg.Text = Nothing
        ProgressBar1.Value = 0
    End Sub

    ''' <summary>Each mode of ComboBox1 and the worker that runs it.</summary>
    Private Function travaux() As Dictionary(Of String, System.ComponentModel.BackgroundWorker)
        ' A new dictionary is built on every call. demarrer_Click looks up one worker in it, and
        ' cancel_Click walks all of them.
        Return New Dictionary(Of String, System.ComponentModel.BackgroundWorker) From {
            {"MP3", mp3}, {"AC3 vers PCM", AC3}, {"DNxHD 36", DNxHD36}, {"DNxHD 120", DNxHD120}, {"DNxHD 185 X", DNxHD185X},
            {"Apple ProRes 422", prores}, {"Apple ProRes 422 HQ", proreshq}, {"DV PAL", DV},
            {"H.264 (très bas débit)", h264_TBD}, {"H.264 (bas débit)", h264_BD}, {"H.264 (débit standard)", h264_DS},
            {"H.264 (très haut débit)", h264_THD}, {"H.264 (paramétrable)", h264_parametrable}, {"Timelapse", Timelapse},
            {"Loudness", Loudness}, {"QT JPEG", jpeg}, {"Image vidéo", Vignettes}, {"DVD", dvd}}
    End Function

    ''' <summary>
    ''' Checks the settings the chosen mode needs (the panel opens when one is missing), then starts
    ''' that mode's worker and locks the controls.
    ''' </summary>
    Private Sub demarrer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles demarrer.Click
        ' The flags are reset before any check, so an earlier cancel cannot end the new run at
        ' once.
        cancelled = False
        entrelace = Nothing
        tff = Nothing
        ' For a String, comparing with Nothing also matches "", so an empty selection is refused.
        If ComboBox1.Text = Nothing Then
            MessageBox.Show("Choisir un encodeur", "Problème d'encodage", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        ElseIf ListBox1.Items.Count = 0 Then
            MessageBox.Show("Aucun Fichier", "Liste vide", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ProgressBar1.Value = 0
        Me.Text = nom
        boxencode.ForeColor = Color.DarkGray
        boxencode.Text = "Aucun fichier en cours d'encodage"

        ' Holds only the first missing setting, in the order checked: resolution, then video
        ' bitrate, then audio bitrate.
        Dim manque As String = Nothing
        If ComboBox1.Text = "H.264 (paramétrable)" Then
            If Form2.pixels = Nothing Then
                manque = "une résolution"
            ElseIf Form2.debit = Nothing Then
                manque = "un débit vidéo"
            ElseIf Form2.audio = Nothing Then
                manque = "un débit audio"
            End If
        ElseIf ComboBox1.Text = "Timelapse" Then
            ' Timelapse needs a frame rate unless auto is set. With compression = 1 and no auto,
            ' it also needs the H.264 resolution and bitrate.
            If Form2.framerate = Nothing And Form2.auto = Nothing Then
                manque = "le nombre d'images par seconde"
            ElseIf Form2.pixels = Nothing And Form2.compression = 1 And Form2.auto = Nothing Then
                manque = "une résolution dans les paramètres H.264"
            ElseIf Form2.debit = Nothing And Form2.compression = 1 And Form2.auto = Nothing Then
                manque = "un débit vidéo dans les paramètres H.264"
            End If
        ElseIf ComboBox1.Text = "QT JPEG" And Form2.jpgpixels = Nothing Or ComboBox1.Text = "Image vidéo" And Form2.taille = Nothing Then
            manque = "une résolution"
        End If
        If manque <> Nothing Then
            If settings.Text = "Paramètres >>" Then
                ' settings toggles, so it is clicked only when the panel is closed; clicking while
                ' open would close it.
                settings.PerformClick() 'ouvrir les paramètres
            End If
            MessageBox.Show("Vous devez choisir " & manque, "Paramètres", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The worker starts before verrouille disables demarrer. RunWorkerAsync throws if that
        ' worker is already busy.
        travaux()(ComboBox1.Text).RunWorkerAsync()
        verrouille()
    End Sub

    ''' <summary>
    ''' After a confirmation, stops the running ffmpeg and marks the run cancelled; the worker then
    ''' removes its temp folder and termine() shows "Encodage annulé".
    ''' </summary>
    Private Sub cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel.Click
        If MessageBox.Show("Êtes-vous sûr ?", "Arrêt de l'encodage", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
            Exit Sub
        End If
        cancelled = True
        cancel.Enabled = False
        ' occupe becomes True if any worker is running. The shown DoWork loops stop on cancelled
        ' after start() returns, not on CancellationPending.
        Dim occupe As Boolean = False
        For Each travail As System.ComponentModel.BackgroundWorker In travaux().Values
            occupe = occupe Or travail.IsBusy
            travail.CancelAsync()
        Next
        If occupe Then
            Try
                ' Killing the running ffmpeg ends the current encode. Any exception, as when no
                ' process is running, is ignored.
                objProcess.Kill()
            Catch
            End Try
        Else
            ' With no worker busy, no RunWorkerCompleted will follow, so termine() is called here.
            termine()
        End If
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        ' Closing the form goes through cancel_Click, so its confirmation prompt appears even when
        ' nothing is running.
        cancel.PerformClick()
    End Sub

    ''' <summary>
    ''' Locks the inputs for a run, shows the fencode counter at 0 and enables cancel. The Function
    ''' has no type, so its Return 0 is an Object.
    ''' </summary>
    Function verrouille()
        slash.Visible = True
        fencode.Visible = True
        fencode.Text = 0
        parcourir.Enabled = False
        demarrer.Enabled = False
        vider.Enabled = False
        CheckBox2.Enabled = False
        CheckBox3.Enabled = False
        cancel.Enabled = True
        ComboBox1.Enabled = False
        dest.Enabled = False
        Return 0
    End Function


End Class
