' Converts every path listed in ListBox1 with ffmpeg, using one BackgroundWorker per target
' format: MP3, AAC in MP4, and DNxHD at 36, 120 or 185 X. Each worker builds an argument string
' for the shared objProcess, encodes into a hidden temporary subfolder of the destination, then
' moves the result to its final name and deletes the subfolder. The DNxHD workers first run
' framedata with objframe's frame-listing arguments, and use entrelace and tff to choose
' interlacing options. Cut points come from Form3 and the frame-rate switch from Form2. The
' cancelled flag links the loops, the overwrite prompt and the RunWorkerCompleted handlers, which
' each call termine() and set the status text.
Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form
    ''' <summary>
    ''' Read after every encode and in every RunWorkerCompleted handler. It is set True when a
    ''' worker ends with an exception, and reset to False when the user agrees to overwrite an
    ''' existing output.
    ''' </summary>
    Dim cancelled As Boolean
    ''' <summary>
    ''' The same instance serves every file and every format; only StartInfo.Arguments is assigned
    ''' in these workers, always just before start().
    ''' </summary>
    Private objProcess As New System.Diagnostics.Process
    Private objframe As New System.Diagnostics.Process
    ''' <summary>
    ''' Reset to Nothing for each file. VB converts it for the comparison with 1, so "1" selects the
    ''' interlaced options, and Nothing or any other number selects none.
    ''' </summary>
    Private entrelace As String
    ''' <summary>
    ''' Inserted as written into the yadif parity field for DNxHD 36, and after -top for DNxHD 120
    ''' and 185 X.
    ''' </summary>
    Private tff As String
    Private dureetotale As Double

    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents dest As System.Windows.Forms.TextBox
    Friend WithEvents cancel As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents boxencode As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Started once per file by the DNxHD workers, then polled through IsBusy rather than waited on
    ''' through an event.
    ''' </summary>
    Friend WithEvents framedata As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Converts each listed file to an MP3 at 320 kbit/s beside it (or in dest), cut at the in and
    ''' out points of Form3 when they are set.
    ''' </summary>
    Private Sub mp3_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mp3.DoWork
        ' Each path gets its own temporary folder. Exit Sub, on a declined overwrite or on
        ' cancellation, abandons the rest of the list. An exception inside the Try only skips the
        ' current file. An exception before the Try, such as one from CreateSubdirectory, leaves
        ' DoWork and reaches mp3_RunWorkerCompleted as e.Error.
        For Each fichier As String In ListBox1.Items
            Dim dst As String
            Dim dossiertemp As String
            Dim decoupe As String
            Dim result As DialogResult
            ' This shared switch turns off the WinForms cross-thread check, so this worker thread
            ' can read ListBox1 and the check boxes and write dest.Text and boxencode.Text without
            ' an InvalidOperationException.
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            ' With CheckBox3 set, every file goes to the folder typed in dest. Otherwise the
            ' source folder is used and written back into dest, so the box shows where the current
            ' file goes.
            If CheckBox3.Checked = True Then
                dst = dest.Text
            Else
                dst = System.IO.Path.GetDirectoryName(fichier)
                dest.Text = dst
            End If
            Dim nomfichier As String = System.IO.Path.GetFileName(fichier)
            Dim infodest As New System.IO.DirectoryInfo(dst)
            ' The work folder is created inside dst, so the temporary output sits on the same
            ' volume as its final location before the MoveFile below.
            Dim nomtravail As String = Explorateur.nomtemp(dst)
            infodest.CreateSubdirectory(nomtravail)
            ' The trailing backslash lets file names be appended directly: dst "D:\v" with
            ' nomtravail "temp" gives "D:\v\temp\".
            dossiertemp = dst + "\" + nomtravail + "\"
            Dim infotemp As New System.IO.DirectoryInfo(dossiertemp)
            ' Assigning Attributes replaces any existing attributes, leaving Hidden as the only
            ' one set.
            infotemp.Attributes = IO.FileAttributes.Hidden
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            ' "D:\v\clip.avi" with dst "D:\v" gives "D:\v\clip.mp3".
            Dim finaldst As String = dst + "\" + nomsansext + ".mp3"

            ' All eight Form3 fields must be set to cut both ends. Start "00","01","30","5" and
            ' length "00","00","10","0" give " -ss 00:01:30.5 -t 00:00:10.0".
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4
            Else
                ' Nothing concatenates as an empty string, so the arguments carry no cut. The next
                ' fragment begins with " -vn", so no space is needed here.
                decoupe = Nothing
            End If

            ' Only the final name is checked. The temporary name is always new, because the work
            ' folder is made fresh for each file.
            If System.IO.File.Exists(finaldst) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & ".mp3 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                ' Declining deletes this file's work folder, clicks cancel and leaves DoWork, so
                ' no later file in the list is processed.
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    ' Clears a True left over from an earlier run, so the check after start() does
                    ' not discard this encode.
                    cancelled = False
                End If
            End If

            Try
                ' Here point() runs inside the Try, so an exception from it is handled like an
                ' encoding failure for this file.
                point()
                boxencode.Text = "En cours d'encodage : " + nomfichier
                ' With fichier "D:\v\clip.avi" and dossiertemp "D:\v\temp\", the output is
                ' "D:\v\temp\clip.avi.mp3", which matches the MoveFile source below. -vn drops
                ' video, -b:a 320k sets the audio bitrate, and -y overwrites without asking
                ' ffmpeg's own prompt.
                objProcess.StartInfo.Arguments = " -threads 8 -i """ & fichier & """" & decoupe & " -vn -acodec mp3 -b:a 320k -y """ & dossiertemp & nomfichier & """.mp3"
                start()

                ' The move below expects the encoded file to exist once start() returns. If
                ' cancelled was set meanwhile, the partial output is discarded with its folder and
                ' the batch stops.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                If CheckBox2.Checked = True Then
                    ' Opens the source file's folder, which is the output folder only when
                    ' CheckBox3 is unchecked. It runs before the MoveFile, so the new file may not
                    ' be there yet.
                    Explorateur.ouvrir(System.IO.Path.GetDirectoryName(fichier))
                End If

                ' Overwrite True replaces an existing final file, which the user has already
                ' confirmed in the prompt above.
                My.Computer.FileSystem.MoveFile(dossiertemp + nomfichier + ".mp3", finaldst, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends, whether it finished, exited early or threw.
    ''' </summary>
    Private Sub mp3_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mp3.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The success text is written only when no cancel or error flag is set and the status does
        ' not already read "Encodage annulé".
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Conversion en MP3 terminée !"
        End If
    End Sub

    ''' <summary>
    ''' Same per-file flow as mp3_DoWork, but without cut points or point(). It keeps the video
    ''' stream as is, re-encodes the audio to AAC, and writes an .mp4.
    ''' </summary>
    Sub AC3_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles AC3.DoWork
        For Each fichier As String In ListBox1.Items
            Dim dst As String
            Dim nomfichier As String
            Dim commande As String
            Dim basetemp As String
            Dim finaldst As String
            Dim infodest As System.IO.DirectoryInfo
            Dim dossiertemp As String
            Dim sortietemp As String
            Dim infotemp As System.IO.DirectoryInfo
            Dim pasExt As String
            Dim result As DialogResult
            Dim f As System.IO.FileInfo
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            If CheckBox3.Checked = True Then
                dst = dest.Text
            Else
                dst = System.IO.Path.GetDirectoryName(fichier)
                dest.Text = dst
            End If
            nomfichier = System.IO.Path.GetFileName(fichier)
            infodest = New System.IO.DirectoryInfo(dst)
            Dim nomtravail As String = Explorateur.nomtemp(dst)
            infodest.CreateSubdirectory(nomtravail)
            dossiertemp = dst + "\" + nomtravail + "\"
            infotemp = New System.IO.DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden
            ' "D:\v\temp\" with "clip.avi" gives "D:\v\temp\clip.avi.mp4". The source extension
            ' stays inside the temporary name.
            sortietemp = dossiertemp + nomfichier + ".mp4"
            pasExt = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            ' Without its extension, "clip.avi" gives "clip.mp4" in dst.
            finaldst = dst + "\" + pasExt + ".mp4"
            ' Builds the same folder path as dossiertemp, minus its trailing backslash, so
            ' basetemp & ".mp4" in commande names exactly the file sortietemp moves.
            basetemp = dst & "\" & nomtravail & "\" & nomfichier

            If System.IO.File.Exists(finaldst) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & pasExt & ".mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If
            ' -vcodec copy passes the video through without re-encoding. -strict -2 lets ffmpeg
            ' use its aac encoder where that encoder is flagged experimental.
            commande = " -threads 8 -i """ & fichier & """ -acodec aac -strict -2 -vcodec copy -y """ & basetemp & """.mp4"

            Try

                boxencode.Text = "En cours d'encodage : " + nomfichier
                objProcess.StartInfo.Arguments = commande
                start()

                ' Cancelled during start(): the partial .mp4 goes with its folder, and the
                ' remaining files are skipped.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                If CheckBox2.Checked = True Then
                    f = My.Computer.FileSystem.GetFileInfo(fichier)
                    ' Reassigning the For Each variable only changes this local copy. The list
                    ' being iterated is untouched, and fichier is not used again in this pass.
                    fichier = f.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' sortietemp, not basetemp, is the source here. The two agree only while both keep
                ' the ".mp4" suffix.
                My.Computer.FileSystem.MoveFile(sortietemp, finaldst, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                ' Same recovery as the MP3 loop: clean up, report, then go on to the next path.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try


        Next
    End Sub
    ''' <summary>
    ''' Same completion logic as the MP3 handler; only the final status text differs.
    ''' </summary>
    Private Sub AC3_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AC3.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Conversion en PCM terminée !"
        End If
    End Sub

    ''' <summary>
    ''' Adds a probe step before each encode. It writes DNxHD video at 36 Mbit/s with 16-bit
    ''' little-endian PCM audio to a .mov, and deinterlaces with yadif when the probe reports
    ''' interlacing.
    ''' </summary>
    Private Sub DNxHD36_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD36.DoWork
        For Each fichier As String In ListBox1.Items
            Dim dst As String
            Dim nomfichier As String
            Dim commandframe As String
            Dim commande As String
            Dim basetemp As String
            Dim finaldst As String
            Dim infodest As System.IO.DirectoryInfo
            Dim dossiertemp As String
            Dim sortietemp As String
            Dim infotemp As System.IO.DirectoryInfo
            Dim pasExt As String
            Dim result As DialogResult
            Dim f As System.IO.FileInfo
            Dim decoupe As String
            Dim Arate As String
            Dim entrelacement As String

            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            ' The path is quoted so that paths containing spaces stay a single argument for
            ' objframe.
            commandframe = "-i """ & fichier & """ -show_frames"
            objframe.StartInfo.Arguments = commandframe
            ' Cleared before the probe starts, so a value from the previous file cannot be reused
            ' for this one.
            entrelace = Nothing
            tff = Nothing
            ' A BackgroundWorker rejects RunWorkerAsync with InvalidOperationException while busy.
            ' When the wait below runs, it also leaves framedata idle for the next file's call.
            framedata.RunWorkerAsync()
            ' Blocks this worker in 100 ms steps until framedata has read this file's entrelace
            ' and tff and ended; Nothing means the interlacing state is not known yet.
            If entrelace = Nothing Then
                Do
                    Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If
            If CheckBox3.Checked = True Then
                dst = dest.Text
            Else
                dst = System.IO.Path.GetDirectoryName(fichier)
                dest.Text = dst
            End If
            nomfichier = System.IO.Path.GetFileName(fichier)
            infodest = New System.IO.DirectoryInfo(dst)
            Dim nomtravail As String = Explorateur.nomtemp(dst)
            infodest.CreateSubdirectory(nomtravail)
            dossiertemp = dst + "\" + nomtravail + "\"
            infotemp = New System.IO.DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden
            sortietemp = dossiertemp + nomfichier + ".mov"
            ' Drops the extension: "clip.avi" gives "clip" and the final name "clip_DNxHD_36.mov".
            pasExt = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            finaldst = dst + "\" + pasExt + "_DNxHD_36.mov"
            basetemp = dst & "\" & nomtravail & "\" & nomfichier
            ' si écart défini
            If Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing _
            And Form3.length1 <> Nothing _
            And Form3.length2 <> Nothing _
            And Form3.length3 <> Nothing _
            And Form3.length4 <> Nothing Then
                ' Unlike the MP3 version, each decoupe here ends with a space, so it stays
                ' separated from whichever fragment follows: the filter, the rate or "-acodec".
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & " "

            ElseIf Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " "
            Else
                ' A single space rather than Nothing, because "-acodec" below has no leading
                ' space. With no cut, filter or rate, this gives "...clip.avi" -acodec".
                decoupe = " "
            End If
            ' The value of Form2.rate is not used; any value other than Nothing fixes the output
            ' at 25 frames per second.
            If Form2.rate <> Nothing Then
                Arate = "-r 25 "
            Else
                Arate = Nothing
            End If
            If entrelace = 1 Then
                ' yadif mode 0 gives one frame per input frame, and the final 0 deinterlaces every
                ' frame. tff fills the parity field. The surrounding spaces separate it from
                ' decoupe and Arate.
                entrelacement = " -filter:v yadif=0:" & tff & ":0 "
            Else
                entrelacement = Nothing
            End If

            If System.IO.File.Exists(finaldst) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & pasExt & "_DNxHD_36.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If
            ' The temp output is basetemp & ".mov", which is the same path as sortietemp
            ' ("D:\v\temp\clip.avi.mov"), so changing either name alone makes the MoveFile below
            ' fail.
            commande = " -threads 8 -i """ & fichier & """" & decoupe & entrelacement & Arate & "-acodec pcm_s16le -vcodec dnxhd -b:v 36M -y """ & basetemp & """.mov"

            Try
                ' As in the MP3 loop, point() is inside the Try, so an exception from it only
                ' fails this file.
                point()
                boxencode.Text = "Fichier en cours : " & nomfichier
                objProcess.StartInfo.Arguments = commande
                start()

                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                If CheckBox2.Checked = True Then
                    f = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = f.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If
                ' Overwrites an existing final file, which was confirmed in the prompt above.
                My.Computer.FileSystem.MoveFile(sortietemp, finaldst, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                ' Deletes the temporary .mov and work folder, reports the failure, then carries on
                ' with the next path.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same completion logic as the MP3 handler; the text names DNxHD 36.
    ''' </summary>
    Private Sub DNxHD36_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD36.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 36 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Same as DNxHD36_DoWork at 120 Mbit/s. For interlaced input it keeps the fields and marks the
    ''' encode interlaced, instead of deinterlacing through a filter.
    ''' </summary>
    Private Sub DNxHD120_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD120.DoWork
        For Each fichier As String In ListBox1.Items
            Dim dst As String
            Dim nomfichier As String
            Dim commandframe As String
            Dim commande As String
            Dim basetemp As String
            Dim finaldst As String
            Dim infodest As System.IO.DirectoryInfo
            Dim dossiertemp As String
            Dim sortietemp As String
            Dim infotemp As System.IO.DirectoryInfo
            Dim pasExt As String
            Dim result As DialogResult
            Dim f As System.IO.FileInfo
            Dim decoupe As String
            Dim Arate As String
            Dim entrelacement As String
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            commandframe = "-i """ & fichier & """ -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            ' Same probe and wait as the DNxHD 36 loop: entrelace and tff must be final before
            ' entrelacement is chosen below.
            framedata.RunWorkerAsync()
            If entrelace = Nothing Then
                Do
                    Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If
            If CheckBox3.Checked = True Then
                dst = dest.Text
            Else
                dst = System.IO.Path.GetDirectoryName(fichier)
                dest.Text = dst
            End If
            nomfichier = System.IO.Path.GetFileName(fichier)
            infodest = New System.IO.DirectoryInfo(dst)
            Dim nomtravail As String = Explorateur.nomtemp(dst)
            infodest.CreateSubdirectory(nomtravail)
            dossiertemp = dst + "\" + nomtravail + "\"
            infotemp = New System.IO.DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden
            ' Must stay equal to basetemp & ".mov" in commande, since that is the file ffmpeg
            ' writes and this is the file that gets moved.
            sortietemp = dossiertemp + nomfichier + ".mov"
            pasExt = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            ' "clip.avi" gives "clip_DNxHD_120.mov" in dst.
            finaldst = dst + "\" + pasExt + "_DNxHD_120.mov"
            basetemp = dst & "\" & nomtravail & "\" & nomfichier

            ' si écart défini
            If Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing _
            And Form3.length1 <> Nothing _
            And Form3.length2 <> Nothing _
            And Form3.length3 <> Nothing _
            And Form3.length4 <> Nothing Then
                ' Both ends of the cut use Form3's fields; a partial length is ignored in favour
                ' of the start-only branch.
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & " "

            ElseIf Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " "
            Else
                ' The space keeps the closing quote of the input path apart from Arate or
                ' "-acodec".
                decoupe = " "
            End If
            If Form2.rate <> Nothing Then
                Arate = "-r 25 "
            Else
                Arate = Nothing
            End If
            If entrelace = 1 Then
                ' -flags +ildct turns on interlaced DCT, and -top takes tff as the field order. No
                ' leading space is needed, because the fragment before it ends with "120M ".
                entrelacement = "-flags +ildct -top " & tff & ""
            Else
                ' With Nothing, commande gets two spaces before -y, which the argument parsing
                ' treats as one separator.
                entrelacement = Nothing
            End If
            If System.IO.File.Exists(finaldst) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & pasExt & "_DNxHD_120.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    ' Stops the whole batch, not just this file.
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If
            ' entrelacement here carries the interlace flags, placed after the bitrate and before
            ' -y.
            commande = " -threads 8 -i """ & fichier & """" & decoupe & Arate & "-acodec pcm_s16le -vcodec dnxhd -b:v 120M " & entrelacement & " -y """ & basetemp & """.mov"

            Try
                point()
                boxencode.Text = "Fichier en cours : " & nomfichier
                objProcess.StartInfo.Arguments = commande
                start()

                ' Cancelled during start(): the partial .mov goes with its folder, and the
                ' remaining files are skipped.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                If CheckBox2.Checked = True Then
                    f = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = f.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If
                ' The move happens after the folder is opened, so the new file may appear in it a
                ' moment later.
                My.Computer.FileSystem.MoveFile(sortietemp, finaldst, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                ' Cleans up and reports, then lets the For Each move on to the next path.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same completion logic as the MP3 handler, with DNxHD 120 text.
    ''' </summary>
    Private Sub DNxHD120_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD120.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 120 terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Same as DNxHD120_DoWork at 185 Mbit/s, with 10-bit 4:2:2 pixels, and a final name ending
    ''' "_DNxHD_185_X.mov".
    ''' </summary>
    Private Sub DNxHD185X_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD185X.DoWork
        For Each fichier As String In ListBox1.Items
            Dim dst As String
            Dim nomfichier As String
            Dim commandframe As String
            Dim commande As String
            Dim basetemp As String
            Dim finaldst As String
            Dim infodest As System.IO.DirectoryInfo
            Dim dossiertemp As String
            Dim sortietemp As String
            Dim infotemp As System.IO.DirectoryInfo
            Dim pasExt As String
            Dim result As DialogResult
            Dim f As System.IO.FileInfo
            Dim decoupe As String
            Dim Arate As String
            Dim entrelacement As String
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False
            commandframe = "-i """ & fichier & """ -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            ' Starts the probe for this path; entrelace and tff were just cleared, so only this
            ' file's results are read below.
            framedata.RunWorkerAsync()
            If entrelace = Nothing Then
                Do
                    Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If
            If CheckBox3.Checked = True Then
                dst = dest.Text
            Else
                dst = System.IO.Path.GetDirectoryName(fichier)
                dest.Text = dst
            End If
            nomfichier = System.IO.Path.GetFileName(fichier)
            infodest = New System.IO.DirectoryInfo(dst)
            Dim nomtravail As String = Explorateur.nomtemp(dst)
            infodest.CreateSubdirectory(nomtravail)
            dossiertemp = dst + "\" + nomtravail + "\"
            infotemp = New System.IO.DirectoryInfo(dossiertemp)
            infotemp.Attributes = IO.FileAttributes.Hidden
            sortietemp = dossiertemp + nomfichier + ".mov"
            pasExt = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            ' "clip.avi" gives "clip_DNxHD_185_X.mov" in dst.
            finaldst = dst + "\" + pasExt + "_DNxHD_185_X.mov"
            basetemp = dst & "\" & nomtravail & "\" & nomfichier

            ' si écart défini
            If Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing _
            And Form3.length1 <> Nothing _
            And Form3.length2 <> Nothing _
            And Form3.length3 <> Nothing _
            And Form3.length4 <> Nothing Then
                ' Example: start "00","00","05","0" with length "00","02","00","0" gives " -ss
                ' 00:00:05.0 -t 00:02:00.0 ".
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & " "

            ElseIf Form3.start1 <> Nothing _
            And Form3.start2 <> Nothing _
            And Form3.start3 <> Nothing _
            And Form3.start4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " "
            Else
                decoupe = " "
            End If
            If Form2.rate <> Nothing Then
                ' As in the other DNxHD loops, any rate value gives 25 frames per second.
                Arate = "-r 25 "
            Else
                Arate = Nothing
            End If
            If entrelace = 1 Then
                ' Same interlace flags as the 120 encoder, placed before -pix_fmt in commande.
                entrelacement = "-flags +ildct -top " & tff & ""
            Else
                entrelacement = Nothing
            End If
            ' Here point() runs before the overwrite prompt and outside the Try. If it throws, the
            ' exception leaves DoWork and reaches DNxHD185X_RunWorkerCompleted as e.Error, instead
            ' of skipping one file.
            point()
            If System.IO.File.Exists(finaldst) Then
                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & pasExt & "_DNxHD_185_X.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()
                    Exit Sub
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If
            ' -pix_fmt yuv422p10 asks the dnxhd encoder for 10-bit 4:2:2 input. The temporary
            ' output is basetemp & ".mov", the same path as sortietemp.
            commande = " -threads 8 -i """ & fichier & """" & decoupe & Arate & "-acodec pcm_s16le -vcodec dnxhd -b:v 185M " & entrelacement & " -pix_fmt yuv422p10 -y """ & basetemp & """.mov"

            Try
                boxencode.Text = "Fichier en cours : " & nomfichier
                objProcess.StartInfo.Arguments = commande
                start()

                ' Cancelled during start(): discard this output and end the batch.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                If CheckBox2.Checked = True Then
                    f = My.Computer.FileSystem.GetFileInfo(fichier)
                    ' Only the local loop copy becomes the folder name; the ListBox items are not
                    ' changed.
                    fichier = f.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If
                ' Overwrites an existing final file, which the user has already agreed to replace.
                My.Computer.FileSystem.MoveFile(sortietemp, finaldst, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                ' Same recovery as the other encoders: clean up, report with a sound, continue
                ' with the next path.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Same completion logic as the MP3 handler, with DNxHD 185 X text.
    ''' </summary>
    Private Sub DNxHD185X_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD185X.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 185 X terminé !"
        End If
    End Sub
End Class
