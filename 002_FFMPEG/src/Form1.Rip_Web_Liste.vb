' Runs the form's disc and web jobs on background workers and handles the file list, destination
' and settings controls. Each DoWork handler either waits for a disc or takes the web dialog's
' choices, builds a command line for a shared process object and runs it through a helper; on
' cancellation or error it deletes its partial output. The matching RunWorkerCompleted handler
' turns an unhandled error into a cancellation, calls termine() and shows a success message only
' when nothing was cancelled. The shared cancelled flag carries the outcome between the helpers,
' these handlers and the completion handlers. Dropped files and folders fill ListBox1 through the
' extension filter in ComboBox2, which remplitfiltre rebuilds after each drop, and videoinfo shows
' MediaInfo reports for the selected entries in Form5.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports DevComponents.DotNetBar
Imports System.Security.AccessControl
Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Background work for a DVD rip: waits for a readable disc, asks for the output file, builds
    ''' the encoder command with an optional frame range, then runs it through ripdvd().
    ''' </summary>
    Private Sub rip_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles rip.DoWork
        ' Turned off so this worker thread can set control properties directly; only the save
        ' dialog is marshalled to the UI thread with Invoke below.
        Control.CheckForIllegalCrossThreadCalls = False
        boxencode.Text = "Vérification du disque"
        device()
        ' The loop ends only when check is True, and cancelled is read only after it ends.
        Do
            closes()
            checkdisk()
        Loop Until check = True
        If cancelled = True Then Exit Sub
        ComboBox1.Enabled = False
        demarrer.Enabled = False
        Dim source As String = drive
        Dim sourcereadvideo As String = drive & "VIDEO_TS"
        Dim savefilevideo As New SaveFileDialog
        savefilevideo.RestoreDirectory = True
        savefilevideo.ShowHelp = True
        savefilevideo.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        savefilevideo.Title = "Sauvegarde fichier"
        savefilevideo.Filter = "Tous les fichiers|*.*"
        Dim destfinale As String
        ' The dialog is shown on the UI thread through Invoke; any result other than OK counts as
        ' a cancellation.
        If Me.Invoke(Function() savefilevideo.ShowDialog()) = DialogResult.OK Then
            ' .mp4 is always appended, so choosing "film" writes "film.mp4" and choosing
            ' "film.mp4" writes "film.mp4.mp4".
            destfinale = savefilevideo.FileName & ".mp4"
        Else
            cancelled = True
            Exit Sub
        End If
        ' Answering No cancels the job before anything is encoded; Yes only clears cancelled, and
        ' the existing file is not deleted here.
        If File.Exists(destfinale) Then
            Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & destfinale & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If reponse = DialogResult.No Then
                cancelled = True
                Exit Sub
            ElseIf reponse = DialogResult.Yes Then
                cancelled = False
            End If
        End If
        ' Converts the start and length fields to frame counts at 25 frames per second.
        Dim debut As String = Form3.nbimages(Form3.start1, Form3.start2, Form3.start3, Form3.start4)
        Dim longueur As String = Form3.nbimages(Form3.length1, Form3.length2, Form3.length3, Form3.length4)
        Dim trim As String
        ' A range needs all four start fields. With all four length fields as well, the length
        ' frame count goes after --stop-at. With the start fields alone, only --start-at is
        ' passed, and if any start field is missing no range options are added.
        If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
            trim = " --start-at frame:" & debut & " --stop-at frame:" & longueur & ""
        ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
            trim = " --start-at frame:" & debut & ""
        Else
            trim = Nothing
        End If
        ' Reads the disc's VIDEO_TS folder with -t 1, x264 video at -b 20000, an mp4 container and
        ' copy:aac audio; both paths are quoted so spaces survive.
        Dim arguments As String = "-i """ & sourcereadvideo & """ --deinterlace=0:-1:0 -t 1 -e x264 -b 20000 -f mp4 -E copy:aac -o """ & destfinale & """" & trim & ""
        point()
        objrip.StartInfo.Arguments = arguments
        boxencode.Text = "DVD en cours : " & source
        Try
            ripdvd()
            If cancelled = True Then
                ' A cancelled rip deletes the partial output file, when there is one.
                If File.Exists(destfinale) Then My.Computer.FileSystem.DeleteFile(destfinale)
                Exit Sub
            End If
        Catch
            If File.Exists(destfinale) Then My.Computer.FileSystem.DeleteFile(destfinale)
            cancelled = True
            MessageBox.Show("Problème de récupération", "Erreur DVD", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' An unhandled exception in DoWork arrives here as e.Error and is treated like a cancel; the
    ''' success text is also skipped if the status already reads "Encodage annulé".
    ''' </summary>
    Private Sub rip_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles rip.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If (cancelled = False) And boxencode.Text <> "Encodage annulé" Then boxencode.Text = "Récupération du DVD terminé !"
    End Sub
    ''' <summary>
    ''' Background work for an audio CD: after the same disc wait, rips every track into a hidden
    ''' working folder inside the destination, and only then moves the files into the destination
    ''' itself.
    ''' </summary>
    Private Sub ripcd_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ripcd.DoWork
        Control.CheckForIllegalCrossThreadCalls = False
        boxencode.Text = "Vérification du disque"
        device()
        Do
            closes()
            checkdisk()
        Loop Until check = True
        If cancelled = True Then Exit Sub
        Dim destdir As String = dest.Text
        Dim infodest As New DirectoryInfo(destdir)
        ' nomtemp picks the name of the working folder inside destdir; the folder is created and
        ' hidden so partial tracks stay apart from finished files.
        Dim nomtravail As String = Explorateur.nomtemp(destdir)
        infodest.CreateSubdirectory(nomtravail)
        Dim infotemp As New DirectoryInfo(destdir & "\" & nomtravail & "\")
        infotemp.Attributes = FileAttributes.Hidden
        boxencode.Text = "CD en cours : " & drive
        Try
            ' The first run passes -J with the drive. The second rips all tracks to Titre.wav in
            ' the working folder using the disk device, and cancelled is checked only after the
            ' second run.
            objripcd.StartInfo.Arguments = "-J -no-infofile " & drive
            ripaudio()
            objripcd.StartInfo.Arguments = "-H -alltracks """ & destdir & "\" & nomtravail & "\" & "Titre.wav"" -no-infofile -device " & disk
            ripaudio()
            ' On cancel, the working folder is deleted with all its content, so no partial track
            ' reaches the destination.
            If cancelled = True Then
                My.Computer.FileSystem.DeleteDirectory(destdir & "\" & nomtravail & "\", FileIO.DeleteDirectoryOption.DeleteAllContents)
                Exit Sub
            End If
            ' Each file keeps its name when moved; MoveFile without overwrite throws if a
            ' same-named file already exists in destdir, which sends control to the Catch.
            For Each piste As String In Directory.GetFiles(destdir & "\" & nomtravail & "\")
                Dim nompiste As String = System.IO.Path.GetFileName(piste)
                My.Computer.FileSystem.MoveFile(piste, destdir & "\" & nompiste)
            Next
        Catch : My.Computer.FileSystem.DeleteDirectory(destdir & "\" & nomtravail & "\", FileIO.DeleteDirectoryOption.DeleteAllContents)
            cancelled = True
            MessageBox.Show("Problème de récupération", "Erreur CD", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Same completion rule as the DVD worker, with the CD success text.
    ''' </summary>
    Private Sub ripcd_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ripcd.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If (cancelled = False) And boxencode.Text <> "Encodage annulé" Then boxencode.Text = "Récupération du CD terminé !"
    End Sub
    ''' <summary>
    ''' Background work for a web download. Form6 collects the address and options, and two helper
    ''' runs come before the file name is read. The download goes into a hidden working folder, and
    ''' an optional mp3 or wav conversion follows before the result is moved into the destination.
    ''' </summary>
    Private Sub youtube_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles youtube.DoWork
        Control.CheckForIllegalCrossThreadCalls = False
        ' Shown modally from the worker thread; only buttonweb = 1 continues, and any other value
        ' cancels the job.
        Form6.ShowDialog()
        If Form6.buttonweb = 1 Then
            ' Cleared before dloadtitle and dloadtitlecomplete run, since webname is read right
            ' after them.
            webnameext = Nothing
            webname = Nothing
            ' Double quotes inside the address become %22 so the quoted argument stays intact;
            ' bandwith is put in front and account after, both without added spaces.
            objweb.StartInfo.Arguments = "" & Form6.bandwith & """" & Replace(Form6.webvideo, """", "%22") & """ --get-filename" & Form6.account & ""
            dloadtitle()
            If cancelled = True Then Exit Sub
            objweb.StartInfo.Arguments = """" & Replace(Form6.webvideo, """", "%22") & """ -e"
            dloadtitlecomplete()
            If cancelled = True Then Exit Sub
            Dim destdir As String = dest.Text
            ' Quotes are stripped from the name before it is used in a path; webnamefinal is where
            ' the unconverted download would end up.
            Dim webnamefinal As String = destdir & "\" & webname.Replace("""", "")
            Dim webnameshort As String = webname.Replace("""", "")
            ''* Création dossier temporaire
            Dim infodest As New DirectoryInfo(destdir)
            Dim nomtravail As String = Explorateur.nomtemp(destdir)
            infodest.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = destdir & "\" & nomtravail & "\"
            Dim infotemp As New DirectoryInfo(dossiertemp)
            infotemp.Attributes = FileAttributes.Hidden
            Dim destinationtemp As String = destdir & "\" & nomtravail & "\" & webnameshort
            ' No removes the new working folder and cancels; Yes deletes the existing file before
            ' the download starts.
            If File.Exists(webnamefinal) Then
                Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & System.IO.Path.GetFileName(webnamefinal) & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If reponse = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                ElseIf reponse = DialogResult.Yes Then
                    My.Computer.FileSystem.DeleteFile(System.IO.Path.GetFullPath(webnamefinal))
                    cancelled = False
                End If
            End If
            ' The download is written under its own name inside the working folder.
            objweb.StartInfo.Arguments = "" & Form6.bandwith & """" & Replace(Form6.webvideo, """", "%22") & """ -o """ & destinationtemp & """" & Form6.account & ""
            Try
                dload()
                Thread.Sleep(200)
                tempsrestant.Visible = False
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
            Catch
                MessageBox.Show("Problème de téléchargement", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                cancelled = True
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Exit Sub
            End Try
            ' Example: webname "clip.webm" gives webnamefilename "clip". Because webnametempfinal
            ' equals destinationtemp, the mp3 step writes "clip.webm.mp3" in the working folder
            ' and moves it to "clip.mp3" in destdir.
            Dim webnamefilename As String = System.IO.Path.GetFileNameWithoutExtension(webnameshort)
            Dim webnametempfinal As String = destdir & "\" & nomtravail & "\" & webnameshort
            ''*** Mp3
            If Form6.mp3 = 1 Then
                Dim destinationfinal As String = destdir & "\" & webnamefilename & ".mp3"
                ' objProcess takes the download as input, drops video with -vn and writes mp3
                ' audio at 256k; start() runs it.
                objProcess.StartInfo.Arguments = " -threads 8 -i """ & destinationtemp & """ -vn -acodec mp3 -b:a 256k """ & webnametempfinal & """" & ".mp3"
                boxencode.Text = "Conversion en mp3 en cours"
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                ' The converted file is moved out before the working folder is deleted; the
                ' original download is removed together with the folder.
                My.Computer.FileSystem.MoveFile(destinationtemp & ".mp3", destinationfinal)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                ''*** Wav
            ElseIf Form6.wav = 1 Then
                Dim destinationfinal As String = destdir & "\" & webnamefilename & ".wav"
                ' Same as the mp3 branch, but with -vn only, so no audio codec is named and the
                ' output takes the .wav extension.
                objProcess.StartInfo.Arguments = " -threads 8 -i """ & destinationtemp & """ -vn """ & webnametempfinal & """" & ".wav"
                boxencode.Text = "Conversion en wav en cours"
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                My.Computer.FileSystem.MoveFile(destinationtemp & ".wav", destinationfinal)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Else
                ' Without conversion, the downloaded file keeps its full name, including its
                ' extension.
                Dim destinationfinal As String = destdir & "\" & webnameshort
                My.Computer.FileSystem.MoveFile(destinationtemp, destinationfinal)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            End If
        Else : cancelled = True
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Same completion rule as the other workers, with the download success text.
    ''' </summary>
    Private Sub youtube_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles youtube.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If (cancelled = False) And boxencode.Text <> "Encodage annulé" Then boxencode.Text = "Téléchargement terminé !"
    End Sub
    ''' <summary>
    ''' Toggles the settings panel. When it opens with one of the four fixed H.264 presets, it loads
    ''' that preset into Form2 and switches the preset list to the adjustable entry.
    ''' </summary>
    Private Sub settings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles settings.Click
        ' Form2's checkboxes are ticked again whenever their saved values are set, before the
        ' panel is shown or hidden.
        If Form2.rate <> Nothing Then Form2.fps.Checked = True
        If Form2.inout <> Nothing Then Form2.inandout.Checked = True
        ' The button text holds the open or closed state: "<< Paramètres" means open, so this
        ' branch closes the panel by shrinking the form to its minimum size.
        If settings.Text = "<< Paramètres" Then
            Me.Size = Me.MinimumSize
            Form2.Visible = False
            settings.Text = "Paramètres >>"
        Else
            ' Opening grows the form to its maximum size and hosts Form2 as an MDI child of this
            ' form.
            Me.Size = Me.MaximumSize
            Form2.MdiParent = Me
            Form2.Visible = True
            settings.Text = "<< Paramètres"
        End If
        ' Each preset sets pixels to "Source", fills video and audio bitrate and clicks the
        ' matching apply button: très bas 1400/192, bas 8000/256, standard 20000/320, très haut
        ' 50000/320.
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
        ' Runs after the preset is loaded, so the values come from the preset but the combo box
        ' then shows the adjustable entry.
        If settings.Text = "<< Paramètres" Then
            If ComboBox1.Text = "H.264 (très bas débit)" Or ComboBox1.Text = "H.264 (bas débit)" Or ComboBox1.Text = "H.264 (débit standard)" Or ComboBox1.Text = "H.264 (très haut débit)" Then
                ComboBox1.Text = "H.264 (paramétrable)"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only file drops are accepted; anything else shows the no-drop cursor.
    ''' </summary>
    Private Sub ListBox1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListBox1.DragEnter
        If (e.Data.GetDataPresent(DataFormats.FileDrop) = True) Then
            e.Effect = DragDropEffects.All
        Else : e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Adds dropped files, and every file in dropped folders and their subfolders, when the
    ''' lower-cased extension equals ComboBox2's text or the filter is "aucun".
    ''' </summary>
    Private Sub ListBox1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles ListBox1.DragDrop
        Dim MyFiles() As String
        Dim i As Int32
        MyFiles = e.Data.GetData("FileDrop", False)
        For i = 0 To MyFiles.Length - 1
            ' A folder's own files are filtered here, and FindFiles adds those of its subfolders.
            If Not System.IO.Directory.Exists(MyFiles(i)) Then
                ' GetExtension keeps the dot, so "Film.MP4" gives ".mp4" and matches the ".mp4"
                ' filter entry.
                If System.IO.Path.GetExtension(MyFiles(i)).ToLower = ComboBox2.Text Or ComboBox2.Text = "aucun" Then ListBox1.Items.Add(MyFiles(i))
            Else
                Dim info2 As DirectoryInfo = New DirectoryInfo(MyFiles(i))
                Dim files2() As FileInfo = info2.GetFiles
                For Each file2 As FileInfo In files2
                    If System.IO.Path.GetExtension(file2.Name).ToLower = ComboBox2.Text Or ComboBox2.Text = "aucun" Then ListBox1.Items.Add(file2.FullName)
                Next
                FindFiles(MyFiles(i))
            End If
        Next i
        ' The filter list is rebuilt after every drop, because its contents depend on whether
        ' ListBox1 now has entries.
        remplitfiltre()
    End Sub
    ''' <summary>
    ''' Unlike the list handler, a non-file drag leaves the effect unchanged.
    ''' </summary>
    Private Sub dest_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dest.DragEnter
        If (e.Data.GetDataPresent(DataFormats.FileDrop) = True) Then
            e.Effect = DragDropEffects.All
        End If
    End Sub
    Private Sub dest_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dest.DragDrop
        ' With several paths dropped, each one overwrites dest.Text, so the last path wins;
        ' CheckBox3 is ticked and CheckBox2 cleared each time.
        Dim chemins As String() = e.Data.GetData("FileDrop", True)
        For Each chemin As String In chemins
            dest.Text = chemin
            CheckBox3.Checked = True
            CheckBox2.Checked = False
        Next
    End Sub
    ''' <summary>
    ''' Closing the form clicks cancel so its handler runs.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FormClosed
        cancel.PerformClick()
    End Sub
    ''' <summary>
    ''' Walks every subfolder of dossier depth-first, adding matching files with the same filter as
    ''' the drop handler. Files directly in dossier are not added here, and the result is always
    ''' False.
    ''' </summary>
    Function FindFiles(ByVal dossier As String) As Boolean
        Dim info As DirectoryInfo = New DirectoryInfo(dossier)
        Dim dir As DirectoryInfo
        For Each dir In info.GetDirectories
            Dim file As FileInfo
            For Each file In dir.GetFiles
                If System.IO.Path.GetExtension(file.Name).ToLower = ComboBox2.Text Or ComboBox2.Text = "aucun" Then ListBox1.Items.Add(file.FullName)
            Next
            ' Recurses only when the subfolder has subfolders of its own; a call on a leaf folder
            ' would add nothing.
            If dir.GetDirectories.Length > 0 Then
                FindFiles(dir.FullName)
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Disables the listed inputs and shows the progress counter starting at 0; the return value is
    ''' always 0.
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
        ComboBox1.Enabled = False
        ComboBox2.Enabled = False
        dest.Enabled = False
        Return 0
    End Function
    ''' <summary>
    ''' And binds tighter than Or, so the first branch is taken when any H.264 entry is chosen and
    ''' ListBox1 has at least one item.
    ''' </summary>
    Function remplitfiltre()
        If ComboBox1.Text = "H.264 (très bas débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (bas débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (débit standard)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (très haut débit)" And ListBox1.Items.Count > 0 Or ComboBox1.Text = "H.264 (paramétrable)" And ListBox1.Items.Count > 0 Then
            ' H.264 jobs only offer .mp4 and .mov and select .mp4; every other case, including an
            ' empty list, gets the full list starting with "aucun".
            ComboBox2.Items.Clear()
            ComboBox2.Items.Add(".mp4")
            ComboBox2.Items.Add(".mov")
            ComboBox2.Text = ".mp4"
        Else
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
        End If
        Return 0
    End Function
    ''' <summary>
    ''' For each selected list entry, runs MediaInfo twice, once as plain text and once as HTML.
    ''' Each run adds to a new Form5 tab, which holds the text in a TextBox and the HTML in a
    ''' WebBrowser of the same size and position.
    ''' </summary>
    Function videoinfo()
        Form5.ProgressBar1.Value = 0
        For Each video As String In ListBox1.SelectedItems
            ' Maximum is set to the selection count on each pass, and Value grows by one per file,
            ' so the bar is full after the last one.
            Form5.ProgressBar1.Maximum = ListBox1.SelectedItems.Count
            Dim videoname As String = System.IO.Path.GetFileName(video)
            Dim commandeinfo As String = "mediainfo """ & video & """"
            Dim commandehtml As String = "mediainfo """ & video & """ --Output=HTML"
            objinfo.StartInfo.Arguments = commandeinfo
            ' The relative path is resolved against the current working directory; output is
            ' redirected so it can be read back here.
            objinfo.StartInfo.FileName = "mediainfo\MediaInfo.exe"
            objinfo.StartInfo.UseShellExecute = False
            objinfo.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objinfo.StartInfo.RedirectStandardOutput = True
            objinfo.StartInfo.CreateNoWindow = True
            objinfo.Start()
            Dim objstream As System.IO.StreamReader = objinfo.StandardOutput
            ' ReadToEnd blocks until MediaInfo closes its output.
            Dim inforeturn As String = objstream.ReadToEnd()
            ' The text is cut to start at the first occurrence of the file name, dropping whatever
            ' precedes it.
            inforeturn = inforeturn.Substring(inforeturn.IndexOf(videoname))
            Dim mytabpage As New TabPage(videoname)
            Form5.TabControl1.TabPages.Add(mytabpage)
            Dim Textbox1 As New TextBox
            Textbox1.Multiline = True
            Textbox1.ForeColor = Color.White
            Textbox1.ScrollBars = ScrollBars.Vertical
            Textbox1.BackColor = Color.DimGray
            Textbox1.Size = New Size(404, 303)
            Textbox1.Location = New Point(0, 0)
            Textbox1.Text = inforeturn
            mytabpage.Controls.Add(Textbox1)
            objinfo2.StartInfo.Arguments = commandehtml
            objinfo2.StartInfo.FileName = "mediainfo\MediaInfo.exe"
            objinfo2.StartInfo.UseShellExecute = False
            objinfo2.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objinfo2.StartInfo.RedirectStandardOutput = True
            objinfo2.StartInfo.CreateNoWindow = True
            objinfo2.Start()
            Dim objstream2 As System.IO.StreamReader = objinfo2.StandardOutput
            Dim sortiehtml As String = objstream2.ReadToEnd()
            ' The page starts at the first <head> position plus the third <head> position minus
            ' 10; with <head> at 6, 400 and 900, it starts at 6 + 890 = 896.
            Dim premierhead As Integer = sortiehtml.IndexOf("<head>")
            Dim suivanthead As Integer = sortiehtml.IndexOf("<head>", premierhead + 1)
            suivanthead = sortiehtml.IndexOf("<head>", suivanthead + 1)
            Dim pagehtml As String = sortiehtml.Substring(sortiehtml.IndexOf("<head>") + (suivanthead - 10))
            Dim mywebbrowser As New WebBrowser
            mywebbrowser.Size = New Size(404, 303)
            mywebbrowser.Location = New Point(0, 0)
            mywebbrowser.DocumentText = pagehtml
            mytabpage.Controls.Add(mywebbrowser)
            ' Form5 is shown on every pass, so it appears after the first file.
            Form5.ProgressBar1.Value += 1
            Form5.Show()
        Next
        Return 0
    End Function
End Class
