' Manages the main window: the user builds a list of input files, picks an encoding mode and a
' destination, and starts one BackgroundWorker per mode from the Start button. demarrer_Click
' checks the mode and the settings it needs on Form2, then starts the matching worker and calls
' verrouille. cancel_Click sets the shared cancelled flag, kills the external processes tied to
' the running mode and asks every worker to cancel. The WAV worker shows the per-file path: choose
' a destination folder, encode into a hidden working subfolder through objProcess, move the result
' out, then delete the subfolder. Its completion handler calls termine and reports success only
' when cancelled stayed False.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading.Thread


Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form


    ''' <summary>
    ''' The context menu opens at the cursor only when an item is already selected and the right
    ''' button is pressed; a left click, or a click on a list with no selection, shows nothing.
    ''' </summary>
    Private Sub ListBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListBox1.MouseDown

        If ListBox1.SelectedItem <> Nothing Then
            If e.Button = MouseButtons.Right Then 'clic bouton droit sur le menu déroulant
                Me.info.Show(MousePosition)
            End If
        End If
    End Sub

    Private Sub mediainfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mediainfo.Click
        videoinfo()
    End Sub

    'Ouverture : nom du logiciel et liste des filtres, "aucun" choisi
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = nom
        remplitfiltre()
        ComboBox2.Text = "aucun"
    End Sub


    'Définition bouton "Parcourir" et ajout à la liste
    Private Sub parcourir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles parcourir.Click

        Dim dlg As New System.Windows.Forms.OpenFileDialog

        dlg.RestoreDirectory = True
        dlg.Multiselect = True
        dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        dlg.Title = "Importer les éléments"
        ' Entries come in description|pattern pairs, so "Tous les fichiers" showing *.* is the
        ' default filter and each extension after it is its own single-pattern entry.
        dlg.Filter = "Tous les fichiers|*.*|*.mp3|*.mp3|*.wav|*.wav|*.avi|*.avi|*.mp4|*.mp4|*.mov|*.mov|*.mts|*.mts|*.mpg|*.mpg|*.jpg|*.jpg|*.png|*.png|*.tif|*.tif"

        If dlg.ShowDialog() = DialogResult.OK Then
            ' AddRange appends, so files from earlier browses stay in the list and the same path
            ' can be added twice; the filter list is rebuilt through remplitfiltre after every
            ' successful selection.
            Me.ListBox1.Items.AddRange(dlg.FileNames)
            remplitfiltre()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the destination controls consistent with the chosen mode: Web vidéo and CD RIP fall
    ''' back to the Desktop, and the other modes fall back to "Identique à la source" when no custom
    ''' folder is ticked.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged


        'Web vidéo ou CD RIP ne peuvent pas avoir l'option 'Identique à la source' en destination
        ' de même que 'Identique à la source' ne peut pas a voir l'option 'Dossier sur le bureau'
        If CheckBox3.Checked = True And ComboBox1.Text = "Web vidéo" Then
            ' Unchecking here raises CheckBox3_CheckedChanged, which already resets dest to the
            ' Desktop for these two modes before the checks below run.
            CheckBox3.Checked = False
        ElseIf CheckBox3.Checked = True And ComboBox1.Text = "CD RIP" Then
            CheckBox3.Checked = False

        End If
        ' For example, switching from "CD RIP" to "MP3" with CheckBox3 unchecked replaces the
        ' Desktop path in dest with "Identique à la source".
        If ComboBox1.Text <> "Web vidéo" And ComboBox1.Text <> "CD RIP" And CheckBox3.Checked = False Then
            dest.Text = "Identique à la source"
        End If
        If dest.Text = "Identique à la source" Then
            CheckBox3.Checked = False
        End If

        ' VB's And binds tighter than Or, so this reads (unchecked And Web vidéo) Or (unchecked
        ' And CD RIP).
        If CheckBox3.Checked = False And ComboBox1.Text = "Web vidéo" Or CheckBox3.Checked = False And ComboBox1.Text = "CD RIP" Then
            dest.Text = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If

        ' Timelapse turns off the audio controls on Form2's default instance; choosing any other
        ' mode turns them back on.
        If ComboBox1.Text = "Timelapse" Then
            Form2.vaudio.Enabled = False
            Form2.Button5.Enabled = False
        Else
            Form2.vaudio.Enabled = True
            Form2.Button5.Enabled = True
        End If

        'Ces options ne fonctionnent pas sur le même principe
        If ComboBox1.Text = "Loudness" Or ComboBox1.Text = "DVD" Or ComboBox1.Text = "DVD RIP" Then
            ' These three modes hide the destination and disable both checkboxes and the
            ' destination button; Web vidéo and CD RIP keep a destination but cannot open the
            ' source folder afterwards.
            CheckBox2.Enabled = False
            CheckBox3.Enabled = False
            destination.Enabled = False
            dest.Visible = False
        ElseIf ComboBox1.Text = "Web vidéo" Or ComboBox1.Text = "CD RIP" Then
            CheckBox2.Enabled = False
            CheckBox3.Enabled = True
            destination.Enabled = True
            dest.Visible = True
        Else
            CheckBox2.Enabled = True
            CheckBox3.Enabled = True
            destination.Enabled = True
            dest.Visible = True
        End If
        ' remplitfiltre is only called again when the list already holds files.
        If ListBox1.Items.Count > 0 Then
            remplitfiltre()
        End If

    End Sub


    Sub demarrer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles demarrer.Click

        ' The shared flags are cleared on every click, before validation, so a run never starts
        ' with the cancelled state or the interlace values of the previous run.
        Me.cancelled = False
        entrelace = Nothing
        tff = Nothing

        ' In VB a string equals Nothing when it is empty, so this catches a mode that was never
        ' chosen.
        If ComboBox1.Text = Nothing Then
            MessageBox.Show("Choisir un encodeur", "Problème d'encodage", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        ElseIf ListBox1.Items.Count = 0 And ComboBox1.Text <> "DVD RIP" And ComboBox1.Text <> "Web vidéo" And ComboBox1.Text <> "CD RIP" Then
            MessageBox.Show("Aucun Fichier", "Liste vide", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If


        Me.ProgressBar1.Value = 0 'remettre la barre de progression à zéro
        Me.Text = nom 'remettre le nom du logiciel
        boxencode.ForeColor = Color.DarkGray
        boxencode.Text = "Aucun fichier en cours d'encodage"



        ' Each mode text maps to exactly one worker, and any text that matches none of them only
        ' leaves the reset UI behind. RunWorkerAsync throws InvalidOperationException if that
        ' worker is still busy.
        If ComboBox1.Text = "WAV" Then
            wave.RunWorkerAsync()
            verrouille()


        ElseIf ComboBox1.Text = "MP3" Then
            mp3.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "AC3 vers PCM" Then
            AC3.RunWorkerAsync()
            verrouille()


            'DNxHD mov  : environ 1,42 MO par IMAGE
            'DNxHD 1080p25 36Mb = 4 Mo/s
            'DNxHD 1080p25 120Mb/s = 15 Mo/s a une bonne qualité d'image
            'DNxHD 1080p25 185Mb/s = 23 Mo/s  A UTILISER POUR DES ETALONNAGES OFFLINE

        ElseIf ComboBox1.Text = "DNxHD 36" Then
            DNxHD36.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "DNxHD 120" Then
            DNxHD120.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "DNxHD 185 X" Then
            DNxHD185X.RunWorkerAsync()
            verrouille()


        ElseIf ComboBox1.Text = "Apple ProRes 422" Then
            prores.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "Apple ProRes 422 HQ" Then
            proreshq.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "DV PAL" Then
            DV.RunWorkerAsync()
            verrouille()

            'H264 (très basse densité)
            'H264 1080p 25fps 1,6Mb/s
            'H264 720p 25fps 1Mb/s MSM 3gp





        ElseIf ComboBox1.Text = "H.264 (très bas débit)" Then
            h264_TBD.RunWorkerAsync()
            verrouille()


            'H264 basse densité
            'H264 1080p25 2,6Mb/s
            'H264 720p40 1,4Mb/s
            'H264 segment VIMEO HD 14,6Mb/s
            'H264 votte 4:2:2
            'H264 YouTube HD 1080p 3,8Mb/s

        ElseIf ComboBox1.Text = "H.264 (bas débit)" Then
            h264_BD.RunWorkerAsync()
            verrouille()

            'H264 time lapse
            'H264 UDH vimeo
            'H264 peak 1080p 30fps 6Mb/s
            'H264 synchro vidéo rapide pour montage online
            'H264 DVD PAL 5-6Mb/s
            'H264 5Mb/s YouTube HD 720p

        ElseIf ComboBox1.Text = "H.264 (débit standard)" Then
            h264_DS.RunWorkerAsync()
            verrouille()


            'H264 7900 votte 4:2:2
            'H264 elephant dreams
            'H264 Synchro vidéo : Synchro par défaut

        ElseIf ComboBox1.Text = "H.264 (très haut débit)" Then
            h264_THD.RunWorkerAsync()
            verrouille()

            'H264 personnalisable
        ElseIf ComboBox1.Text = "H.264 (paramétrable)" Then
            ' The three settings are checked in order: resolution, then video bitrate, then audio
            ' bitrate, and only the first missing one is reported. The settings button is clicked
            ' only while its caption reads "Paramètres >>", and the worker does not start.
            If Form2.pixels = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir une résolution", "Problème de résolution", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf Form2.debit = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir un débit vidéo", "Problème de débit vidéo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf Form2.audio = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir un débit audio", "Problème de débit audio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            h264_parametrable.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "Timelapse" Then
            ' A frame rate is required unless auto is set. When compression is 1 and auto is not
            ' set, a resolution and a video bitrate are also required; for example, compression 1
            ' with no auto, framerate 25 and no pixels stops at the resolution message.
            If Form2.framerate = Nothing And Form2.auto = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir le nombre d'images par seconde", "Problème de réglage d'image", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf Form2.pixels = Nothing And Form2.compression = 1 And Form2.auto = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir une résolution dans les paramètres H.264", "Problème de résolution", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            ElseIf Form2.debit = Nothing And Form2.compression = 1 And Form2.auto = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir un débit vidéo dans les paramètres H.264", "Problème de débit vidéo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Timelapse.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "Loudness" Then
            Loudness.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "QT JPEG" Then
            ' QT JPEG needs jpgpixels and Image vidéo needs taille; each opens the settings the
            ' same way as the H.264 checks when the value is missing.
            If Form2.jpgpixels = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir une résolution", "Problème de résolution", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            Else
                jpeg.RunWorkerAsync()
                verrouille()
            End If

        ElseIf ComboBox1.Text = "Image vidéo" Then
            If Form2.taille = Nothing Then
                If Me.settings.Text = "Paramètres >>" Then
                    settings.PerformClick() 'ouvrir les paramètres
                End If
                MessageBox.Show("Vous devez choisir une résolution", "Problème de résolution", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Vignettes.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "DVD" Then
            dvd.RunWorkerAsync()
            verrouille()

        ElseIf ComboBox1.Text = "DVD RIP" Then
            ' For both rip modes verrouille() runs before the worker starts; every other mode
            ' starts the worker first.
            verrouille()
            rip.RunWorkerAsync()

        ElseIf ComboBox1.Text = "CD RIP" Then
            verrouille()
            ripcd.RunWorkerAsync()

        ElseIf ComboBox1.Text = "Web vidéo" Then
            youtube.RunWorkerAsync()
            verrouille()

        End If
    End Sub


    ''' <summary>
    ''' Returns the window to its empty state: ComboBox2 gets back the fixed extension list (the
    ''' same extensions as the browse dialog) set to "aucun", the file list and counters are
    ''' emptied, and the progress bar goes back to zero.
    ''' </summary>
    Private Sub vider_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles vider.Click
        ComboBox2.Items.Clear()
        ComboBox2.Items.Add("aucun")
        ComboBox2.Items.Add(".mp3")
        ComboBox2.Items.Add(".wav")
        ComboBox2.Items.Add(".avi")
        ComboBox2.Items.Add(".mp4")
        ComboBox2.Items.Add(".mov")
        ComboBox2.Items.Add(".mts")
        ComboBox2.Items.Add(".mpg")
        ComboBox2.Items.Add(".jpg")
        ComboBox2.Items.Add(".png")
        ComboBox2.Items.Add(".tif")
        ComboBox2.Text = "aucun"
        Me.Text = nom 'remettre le nom du logiciel
        boxencode.ForeColor = Color.DarkGray
        boxencode.Text = "Aucun fichier en cours d'encodage"
        tc = Nothing
        slash.Visible = False
        fencode.Visible = False


        Me.ListBox1.Items.Clear()
        ' The integer 0 is converted to the text "0".
        Label2.Text = 0
        ffmpeg.Text = Nothing
        Me.ProgressBar1.Value = 0

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then stops whatever is running: the processes of the busy mode are
    ''' killed so any wait on them ends, and every worker is told to cancel.
    ''' </summary>
    Sub cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancel.Click
        Dim result As DialogResult

        result = MessageBox.Show(("Êtes-vous sûr ?"), "Arrêt de l'encodage", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If result = DialogResult.No Then
            Exit Sub


        Else

            If result = DialogResult.Yes Then
                ' The flag is set before any process is killed, so a worker that resumes after its
                ' process dies already sees cancelled = True. Disabling the button prevents a
                ' second confirmation during shutdown.
                Me.cancelled = True
                Me.cancel.Enabled = False

                ' Only the first matching branch runs: Web vidéo kills objweb and objProcess, CD
                ' RIP kills objburn and objripcd, DVD RIP kills objburn and objrip, DVD kills
                ' objburn, objdvd and objProcess, and the remaining encoders kill objProcess.
                If youtube.IsBusy Then
                    ' Each Kill has its own empty Try because Process.Kill throws when no process
                    ' was started or it has already exited, and one failure must not stop the next
                    ' kill.
                    Try
                        Me.objweb.Kill()

                    Catch
                    End Try

                    Try
                        Me.objProcess.Kill()

                    Catch
                    End Try
                    'SI RIP CD EST EN COURS ALORS
                ElseIf ripcd.IsBusy Then
                    Try
                        Me.objburn.Kill()

                    Catch
                    End Try

                    Try
                        Me.objripcd.Kill()

                    Catch
                    End Try

                    'SI rip est en cours alors 
                ElseIf rip.IsBusy Then

                    Try
                        Me.objburn.Kill()

                    Catch
                    End Try

                    Try
                        Me.objrip.Kill()

                    Catch
                    End Try

                ElseIf dvd.IsBusy Then
                    Try
                        Me.objburn.Kill()

                    Catch
                    End Try

                    Try
                        Me.objdvd.Kill()

                    Catch
                    End Try

                    Try
                        Me.objProcess.Kill()

                    Catch
                    End Try

                ElseIf wave.IsBusy = True Or mp3.IsBusy = True Or AC3.IsBusy = True Or DNxHD36.IsBusy Or DNxHD120.IsBusy = True _
                    Or DNxHD185X.IsBusy = True Or prores.IsBusy = True Or proreshq.IsBusy = True Or DV.IsBusy = True Or dvd.IsBusy Or _
                    h264_TBD.IsBusy = True Or h264_BD.IsBusy = True Or h264_DS.IsBusy = True Or h264_DS.IsBusy = True Or h264_THD.IsBusy = True Or h264_parametrable.IsBusy = True Or Timelapse.IsBusy = True _
                    Or Vignettes.IsBusy = True Or Loudness.IsBusy = True Or jpeg.IsBusy Or youtube.IsBusy Then

                    Try
                        Me.objProcess.Kill()

                    Catch
                    End Try
                Else
                    ' When no worker is busy, termine is called here directly, since no completion
                    ' handler will run to do it.
                    termine()
                End If

                ' CancelAsync only sets CancellationPending on each worker. Calling it on all of
                ' them avoids working out which one is running.
                Me.wave.CancelAsync()
                Me.mp3.CancelAsync()
                Me.AC3.CancelAsync()
                Me.DNxHD36.CancelAsync()
                Me.DNxHD120.CancelAsync()
                Me.DNxHD185X.CancelAsync()
                prores.CancelAsync()
                proreshq.CancelAsync()
                h264_TBD.CancelAsync()
                h264_BD.CancelAsync()
                h264_DS.CancelAsync()
                h264_THD.CancelAsync()
                h264_parametrable.CancelAsync()
                DV.CancelAsync()
                Timelapse.CancelAsync()
                Loudness.CancelAsync()
                jpeg.CancelAsync()
                Vignettes.CancelAsync()
                dvd.CancelAsync()
                rip.CancelAsync()
                ripcd.CancelAsync()
                youtube.CancelAsync()

            End If
        End If

    End Sub

    'Désélectionner les autres cases à cocher
    Private Sub CheckBox2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        ' Ticking "open folder afterwards" clears the custom-destination box;
        ' CheckBox3_CheckedChanged clears CheckBox2 in the opposite direction.
        If CheckBox2.Checked = True Then
            CheckBox3.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' This handler sets CheckBox3 itself, so it can run again inside itself. Assigning a value the
    ''' box already has raises no new event, which keeps the re-entry to one level.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged

        'DOSSIER BUREAU
        If CheckBox3.Checked = False And ComboBox1.Text = "Web vidéo" Or CheckBox3.Checked = False And ComboBox1.Text = "CD RIP" Then
            dest.Text = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        ElseIf CheckBox3.Checked = False Then
            dest.Text = "Identique à la source"


        End If
        'AFFICHER DESTINATION POUR AUTRES FORMULES
        If dest.Text <> "Identique à la source" And ComboBox1.Text <> "Web vidéo" And ComboBox1.Text <> "CD RIP" Then
            CheckBox3.Checked = True
        ElseIf ComboBox1.Text = "Web vidéo" And dest.Text <> Environment.GetFolderPath(Environment.SpecialFolder.Desktop) Or _
        ComboBox1.Text = "CD RIP" And dest.Text <> Environment.GetFolderPath(Environment.SpecialFolder.Desktop) Then
            CheckBox3.Checked = True

        ElseIf CheckBox3.Checked = True Then
            ' Only a freshly ticked box with no folder yet reaches the dialog.
            CheckBox2.Checked = False
            'Ouvrir l'explorateur pour demander quel dossier sélectionner
            Dim dlg As New System.Windows.Forms.FolderBrowserDialog
            'Modification sur les règles de dossier racine pour bien le paramétrer sur le dossier de l'utilisateur -> windows
            dlg.RootFolder = Environment.SpecialFolder.Desktop

            dlg.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            dlg.Description = "Choisir dossier de destination"
            ' On OK the chosen path goes into dest. On Cancel, unchecking re-enters this handler,
            ' which resets dest for the mode, and CheckBox2 is ticked again.
            If dlg.ShowDialog() = DialogResult.OK Then


                dest.Text = dlg.SelectedPath
            Else
                CheckBox3.Checked = False
                CheckBox2.Checked = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Converts each listed file to a WAV in its destination folder, one file at a time, while
    ''' reading the form's controls from the worker thread.
    ''' </summary>
    Private Sub wave_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles wave.DoWork


        Dim args As String
        Dim temp As String
        Dim desti As String
        Dim dossierdest As String
        Dim echec As Boolean
        For Each fichier As String In Me.ListBox1.Items

            CheckForIllegalCrossThreadCalls = False 'permet à la barre de progression de s'afficher

            ' With a custom folder every file goes to dest. Otherwise each file goes to its own
            ' folder, and that folder is written back into dest.Text.
            If CheckBox3.Checked = True Then
                dossierdest = (dest.Text)
            Else
                dossierdest = System.IO.Path.GetDirectoryName(fichier)
                Me.dest.Text = dossierdest
            End If

            Dim name As String = System.IO.Path.GetFileName(fichier) 'Nom fichier avec extension
            Dim infodest As New DirectoryInfo(dossierdest)
            ' The working folder takes a name that no folder holds yet, so a user's own temp
            ' folder is neither used nor deleted.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodest.CreateSubdirectory(nomtravail)


            Dim repertoireTempo As String = dossierdest & "\" & nomtravail & "\"
            Dim filetemp As New DirectoryInfo(repertoireTempo)
            ' The working folder is hidden so the partial output is not shown next to the user's
            ' files during encoding.
            filetemp.Attributes = FileAttributes.Hidden
            ' The working name keeps the source extension: "clip.mp4" encodes to
            ' "<dossierdest>\<nomtravail>\clip.mp4.wav" and ends up as "<dossierdest>\clip.wav".
            ' The basetemp & ".wav" path in args is exactly this temp path, so MoveFile picks up
            ' the file ffmpeg writes.
            temp = repertoireTempo & name & ".wav"

            Dim namesansext As String = System.IO.Path.GetFileNameWithoutExtension(name)

            desti = (dossierdest & "\" & namesansext & ".wav")
            Dim basetemp As String = (dossierdest & "\" & nomtravail & "\" & name)
            Dim dureepoint As String

            ' A start time needs all four parts and a duration needs all eight, with the last part
            ' after a dot; for example, start 00,01,30,5 and length 00,00,10,0 give " -ss
            ' 00:01:30.5 -t 00:00:10.0". If any start part is missing, the whole file is
            ' converted.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                dureepoint = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                dureepoint = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
            Else
                dureepoint = Nothing
            End If

            ' Answering No removes the working folder, marks the run cancelled and leaves the
            ' whole worker, so the files after this one are not converted either.
            If System.IO.File.Exists((dossierdest & "\" & namesansext & ".wav")) Then
                Dim result As DialogResult
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & namesansext & ".wav existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(repertoireTempo, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Me.cancelled = True

                    Exit Sub

                ElseIf result = DialogResult.Yes Then
                    Me.cancelled = False
                End If
            End If

            ' The trim options come after -i, so ffmpeg applies them to the output. -vn drops any
            ' video stream, and the .wav extension of the output path selects the WAV container.
            args = " -threads 8 -i """ & fichier & """" & dureepoint & " -vn """ & basetemp & """" & ".wav"

            Try
                Me.point()
                boxencode.Text = "En cours d'encodage : " & name
                Me.objProcess.StartInfo.Arguments = args
                start()



                ' A cancel during encoding discards the partial output with its working folder and
                ' ends the loop without moving anything.
                If cancelled = True Then

                    My.Computer.FileSystem.DeleteDirectory(repertoireTempo, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Exit Sub
                End If
                ' The folder opened is the source file's folder, and it is opened before the WAV
                ' is moved out of the working folder.
                If Me.CheckBox2.Checked = True Then
                    Dim fi As FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    Dim dire As String = fi.DirectoryName
                    Explorateur.ouvrir(dire)
                End If

                ' Overwrite is True because a WAV already at desti was accepted by the Yes answer
                ' above.
                My.Computer.FileSystem.MoveFile(temp, desti, True) 'deplacer le fichier
                My.Computer.FileSystem.DeleteDirectory(repertoireTempo, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' Any failure in the block, including a missing output at MoveFile, removes the
                ' working folder, reports the error and marks echec. The loop then goes on with
                ' the next file.
                My.Computer.FileSystem.DeleteDirectory(repertoireTempo, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True

            End Try

        Next
        ' One failed file is enough for the run to count as not successful, even if later files
        ' convert.
        cancelled = cancelled Or echec
    End Sub

    ''' <summary>
    ''' An exception that escaped DoWork arrives in e.Error and is treated as a cancel. The success
    ''' text is written only when nothing cancelled the run and boxencode does not already show
    ''' "Encodage annulé".
    ''' </summary>
    Private Sub wave_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles wave.RunWorkerCompleted
        If e.Error IsNot Nothing Then Me.cancelled = True
        Me.termine()
        If Me.cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Conversion en WAV terminée !"
        End If
    End Sub

End Class
