' Four BackgroundWorker DoWork handlers on Form1 each loop over the paths in ListBox1 and run an
' ffmpeg command through the shared objProcess: MP3 audio extraction, AAC audio with copied video
' into MP4, and DNxHD at 36 or 120 Mbit/s with PCM audio in a .mov. Every file follows the same
' route: pick the destination folder, create a hidden temp subfolder there, build the arguments,
' call start(), then move the temp output to its final name and delete the temp folder. The DNxHD
' handlers first run objframe through the framedata worker and wait for it to fill entrelace and
' tff, which choose their interlacing options. The form-level flag cancelled is shared state: it
' is set by the overwrite dialog and by failures, and is read after each encode and by the
' RunWorkerCompleted handlers, which call termine() and show a success text only when nothing was
' cancelled or failed.
Imports System.Threading

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    Private numerophoto As Integer


    ''' <summary>
    ''' Extracts the audio of each listed file to a 320 kbit/s MP3 (-vn drops video), with an
    ''' optional trim from Form3. It runs on the worker thread but reads and writes form controls
    ''' directly. An early Exit Sub on refusal or cancel also leaves every later file in the list
    ''' unprocessed.
    ''' </summary>
    Private Sub mp3_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles mp3.DoWork

        ' echec stays False until some file's Catch runs, and it only reaches cancelled after the
        ' loop, so one failed file does not stop the following ones.
        Dim echec As Boolean
        For Each fichier As String In ListBox1.items

            ' Disables the cross-thread check so this worker thread can read ListBox1, CheckBox3
            ' and dest and can set dest.Text and boxencode.Text without an
            ' InvalidOperationException. It is a shared property, so it stays off for the whole
            ' application once set.
            Control.CheckForIllegalCrossThreadCalls = False

            Dim dest_path As String

            ' With CheckBox3 checked, every output goes to dest.Text. Otherwise each output goes
            ' beside its source, and dest.Text is overwritten so it shows the folder of the file
            ' now being processed.
            If CheckBox3.Checked Then
                dest_path = dest.Text
            Else
                dest_path = IO.Path.GetDirectoryName(fichier)
                dest.Text = dest_path
            End If

            Dim fileName As String = IO.Path.GetFileName(fichier)
            Dim destdir As IO.DirectoryInfo = New IO.DirectoryInfo(dest_path)
            ' Explorateur.nomtemp supplies the temp subfolder name under dest_path. The subfolder
            ' is created and marked Hidden so that partial encoder output stays apart from the
            ' destination. Each way out of the loop body below deletes this folder.
            Dim nomtravail As String = Explorateur.nomtemp(dest_path)
            destdir.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dest_path & "\" & nomtravail & "\"
            Dim dInfo As New IO.DirectoryInfo(dossiertemp)
            dInfo.Attributes = IO.FileAttributes.Hidden
            ' For "C:\v\clip.avi", sortietemp is "<temp>\clip.avi.mp3" while destfinale is
            ' "C:\v\clip.mp3", so the source extension is dropped only at the final move.
            Dim sortietemp As String = dossiertemp & fileName & ".mp3"
            Dim nomsansext As String = IO.Path.GetFileNameWithoutExtension(fileName)
            Dim destfinale As String = dest_path & "\" & nomsansext & ".mp3"
            Dim fileout As String = dest_path & "\" & nomtravail & "\" & fileName

            'récupération de la translation

            Dim position As String

            ' Trim from Form3: with all eight parts set, e.g. start 00,01,30,5 and length
            ' 00,00,10,0, this gives " -ss 00:01:30.5 -t 00:00:10.0". With only the start set, it
            ' gives just -ss. Otherwise it is Nothing, which adds no text when concatenated.
            ' Because it follows -i, ffmpeg applies these as output options.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And _
                Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & _
                    Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""

            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""

            Else
                position = Nothing
            End If

            ' Yes continues, and the later MoveFile overwrites the existing file. No deletes the
            ' temp folder just created, sets cancelled and leaves the Sub, so the remaining files
            ' are skipped and the echec fold at the end never runs.
            If IO.File.Exists(destfinale) Then
                Dim Result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & ".mp3 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If Result = DialogResult.Yes Then
                    cancelled = False
                ElseIf Result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                End If
            End If

            ' -threads 8 comes before -i, so it applies to decoding the input. There is no -y,
            ' because the temp path is freshly created and empty.
            Dim commande As String

            ' fileout already holds the source extension and ".mp3" is added after the closing
            ' quote, so the encoder writes e.g. "C:\v\temp\clip.avi.mp3". This is the same path as
            ' sortietemp, which MoveFile relies on.
            commande = " -threads 8 -i " & """" & fichier & """" & position & " -vn -acodec mp3 -b:a 320k " & """" & fileout & """" & ".mp3"

            ' Any exception from point, start, the Explorer call or MoveFile lands in Catch. Catch
            ' removes the temp folder, reports the error, marks echec and lets the loop go on to
            ' the next file.
            Try

                point()
                boxencode.Text = "En cours d'encodage : " & fileName

                ' The arguments are placed on the shared objProcess before start(). The steps
                ' after start() read cancelled and move sortietemp, so they rely on the encoder
                ' having finished writing by the time start() returns.
                objProcess.StartInfo.Arguments = commande
                start()


                ' cancelled is checked after each encode. When it is set, the temp folder and any
                ' partial output are removed and the whole loop ends.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If


                ' With CheckBox2 checked, the source file's folder is passed to
                ' Explorateur.ouvrir. This happens before MoveFile, so the final file is not yet
                ' in place when that call runs.
                If CheckBox2.Checked Then
                    Dim info As IO.FileInfo = _
                    My.Computer.FileSystem.GetFileInfo(fichier)


                    fichier = info.DirectoryName


                    Explorateur.ouvrir(fichier)

                End If

                ' The overwrite flag True lets the move replace a destfinale the user agreed to
                ' overwrite. The temp folder is then deleted along with anything else the encoder
                ' left in it.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try
        Next
        ' Or keeps any cancellation already recorded and adds failure, so the completion handler
        ' withholds its success text if at least one file failed.
        cancelled = cancelled Or echec

    End Sub

    ''' <summary>
    ''' Runs after DoWork ends. An exception that escaped DoWork shows up in e.Error and counts as a
    ''' cancellation. termine() runs in every case; the success text appears only when nothing was
    ''' cancelled or failed and boxencode is not showing the cancel text.
    ''' </summary>
    Private Sub mp3_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles mp3.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()

        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Conversion en MP3 terminée !"
        End If

    End Sub

    'encodage threadé AC3

    Sub AC3_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles AC3.DoWork

        ' Same per-file flow as mp3_DoWork, but the audio is re-encoded to AAC and the video
        ' stream is copied unchanged into an .mp4. No Form3 trim is applied and point() is not
        ' called here.
        Dim echec As Boolean
        For Each fichier As String In ListBox1.items

            Control.CheckForIllegalCrossThreadCalls = False

            Dim dest_path As String

            If CheckBox3.Checked Then
                dest_path = dest.Text
            Else
                dest_path = IO.Path.GetDirectoryName(fichier)
                dest.Text = dest_path
            End If

            Dim fileName As String = IO.Path.GetFileName(fichier)
            Dim destdir As IO.DirectoryInfo = New IO.DirectoryInfo(dest_path)
            Dim nomtravail As String = Explorateur.nomtemp(dest_path)
            destdir.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dest_path & "\" & nomtravail & "\"
            Dim dInfo As New IO.DirectoryInfo(dossiertemp)
            dInfo.Attributes = IO.FileAttributes.Hidden
            ' For "C:\v\clip.mov", the temp output is "<temp>\clip.mov.mp4" and the final file is
            ' "C:\v\clip.mp4". fileout with ".mp4" added in the command gives the same path as
            ' sortietemp.
            Dim sortietemp As String = dossiertemp & fileName & ".mp4"
            Dim nomsansext As String = IO.Path.GetFileNameWithoutExtension(fileName)
            Dim destfinale As String = dest_path & "\" & nomsansext & ".mp4"
            Dim fileout As String = dest_path & "\" & nomtravail & "\" & fileName

            If IO.File.Exists(destfinale) Then
                Dim Result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & ".mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If Result = DialogResult.Yes Then
                    cancelled = False
                ElseIf Result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                End If
            End If

            Dim commande As String

            ' -strict -2 lets ffmpeg builds that still mark the built-in AAC encoder as
            ' experimental use it. -vcodec copy passes the video through without re-encoding, and
            ' -y overwrites without prompting.
            commande = " -threads 8 -i " & """" & fichier & """" & " -acodec aac -strict -2 -vcodec copy -y " & """" & fileout & """" & ".mp4"


            Try

                'encodage

                boxencode.Text = "En cours d'encodage : " & fileName

                objProcess.StartInfo.Arguments = commande
                start()


                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If


                If CheckBox2.Checked Then
                    Dim info As IO.FileInfo = _
                    My.Computer.FileSystem.GetFileInfo(fichier)

                    fichier = info.DirectoryName

                    Explorateur.ouvrir(fichier)

                End If

                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try
        Next
        cancelled = cancelled Or echec

    End Sub

    ''' <summary>
    ''' Same completion logic as mp3_RunWorkerCompleted, differing only in the text shown on
    ''' success.
    ''' </summary>
    Private Sub AC3_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles AC3.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()

        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Conversion en PCM terminée !"
        End If

    End Sub

    'encodage DNxHD36

    Private Sub DNxHD36_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD36.DoWork

        ' For each file, probes the frames first to learn whether the source is interlaced. It
        ' then encodes to DNxHD at 36 Mbit/s with 16-bit PCM audio in a .mov, deinterlacing with
        ' yadif when needed, and adds "_DNxHD_36" to the final name.
        Dim echec As Boolean
        For Each fichier As String In ListBox1.items

            Control.CheckForIllegalCrossThreadCalls = False

            'on récupère les frames

            Dim commandframe As String
            ' -show_frames makes the probe print per-frame information. objframe runs it through
            ' the framedata worker, and this method reads entrelace and tff once that worker is
            ' done.
            commandframe = "-i " & """" & fichier & """" & " -show_frames"
            objframe.StartInfo.Arguments = commandframe
            ' Both are reset before each probe so that values from the previous file cannot carry
            ' over into this file's options.
            entrelace = Nothing
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Polls every 100 ms until the framedata worker has set this file's entrelace and tff
            ' and ended.
            If entrelace = Nothing Then
                Do
                    Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If
            'recherche des infos et des parametres
            Dim dest_path As String

            If CheckBox3.Checked Then
                dest_path = dest.Text
            Else
                dest_path = IO.Path.GetDirectoryName(fichier)
                dest.Text = dest_path
            End If


            Dim fileName As String = IO.Path.GetFileName(fichier)
            Dim destdir As IO.DirectoryInfo = New IO.DirectoryInfo(dest_path)
            Dim nomtravail As String = Explorateur.nomtemp(dest_path)
            destdir.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dest_path & "\" & nomtravail & "\"
            Dim dInfo As New IO.DirectoryInfo(dossiertemp)
            dInfo.Attributes = IO.FileAttributes.Hidden
            Dim sortietemp As String = dossiertemp & fileName & ".mov"
            Dim nomsansext As String = IO.Path.GetFileNameWithoutExtension(fileName)
            ' For "C:\v\clip.mov", the temp output is "<temp>\clip.mov.mov" and the final file is
            ' "C:\v\clip_DNxHD_36.mov".
            Dim destfinale As String = dest_path & "\" & nomsansext & "_DNxHD_36" & ".mov"
            Dim fileout As String = dest_path & "\" & nomtravail & "\" & fileName

            'récupération de la translation

            Dim position As String

            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And _
                Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & _
                    Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & " "

            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " "
            Else
                ' The Else branch yields a single space rather than Nothing, because Field or
                ' framerate is concatenated straight after it. Both branches above also end with a
                ' space for the same reason.
                position = " "
            End If

            'récupération de l'info

            Dim framerate As String = Nothing

            ' Any Form2.rate other than Nothing forces 25 fps output; the value itself is not
            ' used.
            If Form2.rate <> Nothing Then
                framerate = "-r 25 "
            End If


            Dim Field As String = Nothing

            ' When the probe reported entrelace = 1, yadif runs in mode 0 (one output frame per
            ' input frame), takes its parity from tff, and has 0 as its third parameter (process
            ' every frame). Otherwise Field stays Nothing and the source fields pass through
            ' untouched.
            If entrelace = 1 Then
                Field = " -filter:v yadif=0:" & tff & ":0 "

            End If

            If IO.File.Exists(destfinale) Then
                Dim Result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_DNxHD_36" & ".mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If Result = DialogResult.Yes Then
                    cancelled = False
                ElseIf Result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                End If
            End If

            Dim commande As String

            commande = " -threads 8 -i " & """" & fichier & """" & position & Field & framerate & "-acodec pcm_s16le -vcodec dnxhd -b:v 36M -y " & """" & fileout & """" & ".mov"

            Try

                point()
                'encodage
                boxencode.Text = "Fichier en cours : " & fileName

                objProcess.StartInfo.Arguments = commande
                start()


                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If


                If CheckBox2.Checked Then
                    Dim info As IO.FileInfo = _
                    My.Computer.FileSystem.GetFileInfo(fichier)

                    fichier = info.DirectoryName

                    Explorateur.ouvrir(fichier)

                End If
                ' Encodage copie du nom 
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try


        Next
        cancelled = cancelled Or echec

    End Sub

    Private Sub DNxHD36_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD36.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()

        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 36 terminé !"
        End If

    End Sub

    ''' <summary>
    ''' Same probe, temp-folder and move flow as DNxHD36_DoWork, but at 120 Mbit/s. Interlaced
    ''' sources are not deinterlaced: they are encoded with interlaced DCT and the field order taken
    ''' from tff, and the final name gets "_DNxHD_120".
    ''' </summary>
    Private Sub DNxHD120_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD120.DoWork

        Dim echec As Boolean
        For Each fichier As String In ListBox1.items

            Control.CheckForIllegalCrossThreadCalls = False

            'on récupère les frames

            Dim commandframe As String
            commandframe = "-i " & """" & fichier & """" & " -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Besides waiting for the probe results, this polling leaves framedata idle before the
            ' next file calls RunWorkerAsync, which throws if the worker is still busy.
            If entrelace = Nothing Then
                Do
                    Threading.Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If
            'recherche des infos et des parametres
            Dim dest_path As String

            If CheckBox3.Checked Then
                dest_path = dest.Text
            Else
                dest_path = IO.Path.GetDirectoryName(fichier)
                dest.Text = dest_path
            End If


            Dim fileName As String = IO.Path.GetFileName(fichier)
            Dim destdir As IO.DirectoryInfo = New IO.DirectoryInfo(dest_path)
            Dim nomtravail As String = Explorateur.nomtemp(dest_path)
            destdir.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dest_path & "\" & nomtravail & "\"
            Dim dInfo As New IO.DirectoryInfo(dossiertemp)
            dInfo.Attributes = IO.FileAttributes.Hidden
            Dim sortietemp As String = dossiertemp & fileName & ".mov"
            Dim nomsansext As String = IO.Path.GetFileNameWithoutExtension(fileName)
            ' For "C:\v\clip.mov", the temp output is "<temp>\clip.mov.mov" and the final file is
            ' "C:\v\clip_DNxHD_120.mov".
            Dim destfinale As String = dest_path & "\" & nomsansext & "_DNxHD_120" & ".mov"
            Dim fileout As String = dest_path & "\" & nomtravail & "\" & fileName

            'récupération de la translation

            Dim position As String

            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And _
                Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & _
                    Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & " "

            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                position = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " "
            Else
                position = " "
            End If

            'récupération de l'info

            Dim framerate As String = Nothing

            If Form2.rate <> Nothing Then
                framerate = "-r 25 "
            End If


            Dim Field As String = Nothing

            If entrelace = 1 Then
                ' -flags +ildct turns on interlaced DCT, and -top sets the field order from tff,
                ' so both fields are kept in the output.
                Field = "-flags +ildct -top " & tff & ""

            End If

            If IO.File.Exists(destfinale) Then
                Dim Result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_DNxHD_120" & ".mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If Result = DialogResult.Yes Then
                    cancelled = False
                ElseIf Result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                End If
            End If

            Dim commande As String

            ' Unlike the 36 Mbit/s command, the field options come after the video bitrate here
            ' and framerate comes right after the trim. When Field is Nothing, only an extra space
            ' remains before -y.
            commande = " -threads 8 -i " & """" & fichier & """" & position & framerate & "-acodec pcm_s16le -vcodec dnxhd -b:v 120M " & Field & " -y " & """" & fileout & """" & ".mov"

            Try

                point()
                'encodage
                boxencode.Text = "Fichier en cours : " & fileName

                objProcess.StartInfo.Arguments = commande
                start()


                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If


                If CheckBox2.Checked Then
                    Dim info As IO.FileInfo = _
                    My.Computer.FileSystem.GetFileInfo(fichier)

                    fichier = info.DirectoryName

                    Explorateur.ouvrir(fichier)

                End If
                ' Encodage copie du nom 
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try


        Next
        cancelled = cancelled Or echec

    End Sub

    ''' <summary>
    ''' Same completion logic as the other workers, with the DNxHD 120 success text.
    ''' </summary>
    Private Sub DNxHD120_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD120.RunWorkerCompleted

        If e.Error IsNot Nothing Then cancelled = True
        termine()

        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 120 terminé !"
        End If

    End Sub

End Class
