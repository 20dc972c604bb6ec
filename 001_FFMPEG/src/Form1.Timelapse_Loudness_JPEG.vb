' Runs three batch jobs over the files in ListBox1, each as a BackgroundWorker handler that builds
' FFmpeg-style arguments, puts them in objProcess.StartInfo.Arguments, calls start() and then
' checks the shared cancelled flag. The timelapse job renames and moves the photos into a photos
' folder so one numbered pattern can feed a single H.264 video, in one or two passes. The loudness
' job renders an EBU R128 meter video for each file into a hidden work folder and offers to save
' it. The JPEG job encodes each file to Motion JPEG, can burn in a timecode and deinterlace, and
' moves the result out of its work folder. Settings come from Form2 and Form3, and each completion
' handler calls termine() and shows a success text only when the run was neither cancelled nor
' failed.
Imports System.ComponentModel
Imports System.IO

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    Friend WithEvents settings As System.Windows.Forms.Button
    ''' <summary>
    ''' Worker whose DoWork and RunWorkerCompleted handlers below build and report the timelapse
    ''' video.
    ''' </summary>
    Friend WithEvents Timelapse As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Running photo counter that gives each moved photo its sequential six-digit name.
    ''' </summary>
    Private numerophoto As Integer

    ''' <summary>
    ''' Moves every listed photo before encoding, so the photos stay renamed in the photos folder
    ''' even if the run is later cancelled or fails.
    ''' </summary>
    Private Sub Timelapse_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Timelapse.DoWork
        ' Turns off the cross-thread check so this worker thread can read ListBox1 and the
        ' checkboxes and write dest, boxencode and fencode without an exception.
        Control.CheckForIllegalCrossThreadCalls = False

        ' Only the first photo is given to the objdata probe, before any photo is moved, so its
        ' original path still exists.
        Dim commandedata As String = "-i " & Chr(34) & ListBox1.Items(0) & Chr(34)

        objdata.StartInfo.Arguments = commandedata
        data()

        For Each photo As String In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 
            Dim dossier As String = Path.GetDirectoryName(photo)

            Dim ext As String = Path.GetExtension(photo)
            Dim nom As String = (Path.GetFileName(photo))

            ' numerophoto carries across the whole list. It is set back to 0 at the end of the run
            ' and on every cancel, so the next run starts again at 000001.
            numerophoto = numerophoto + 1

            Dim num As String = Format(numerophoto, "000000")
            ' For example, IMG_1234.JPG becomes 000001.JPG.
            Dim renomer As String = num & ext

            Dim infodossier As New DirectoryInfo(dossier)
            ' CreateSubdirectory returns the existing folder when photos is already there, so
            ' later photos in the same folder reuse it.
            infodossier.CreateSubdirectory("photos")

            ' Photos from different folders each go to a photos folder beside them, but the encode
            ' below reads only the folder of the first photo.
            Dim dossierphotos As String = dossier & "\photos\"

            Dim source As String = dossier & "\" & nom
            Dim destphoto As String = dossierphotos & renomer
            ' Overwrite is True, so a numbered file left from an earlier run, such as 000001.JPG,
            ' is replaced.
            My.Computer.FileSystem.MoveFile(source, destphoto, True)

        Next
        Dim premier As String = ListBox1.Items(0)
        Dim dossierdest As String
        ' CheckBox3 selects the folder typed in dest; otherwise the first photo's folder is used
        ' and written back into dest for display.
        If CheckBox3.Checked = True Then
            dossierdest = dest.Text
        Else
            dossierdest = (Path.GetDirectoryName(premier))
            dest.Text = dossierdest
        End If

        Dim dossiers As String = (Path.GetDirectoryName(premier))
        ' ext1 comes from the first photo alone, so the pattern matches only the renamed photos
        ' that share its extension.
        Dim ext1 As String = (Path.GetExtension(premier))
        Dim commande As String
        Dim commande2 As String
        Dim photos As String = dossiers & "\photos\"
        ' The %06d pattern matches the names made in the loop: with a .JPG first photo it reads
        ' 000001.JPG, 000002.JPG and so on, in order.
        Dim motifphotos As String = photos & "%06d" & ext1

        Dim vrate As String
        vrate = (Form2.framerate)
        Dim formatpixel As String
        ' Comparing a String to Nothing in VB is also true for an empty string, so an empty color
        ' falls back to yuv420p.
        If Form2.color = Nothing Then
            formatpixel = "-pix_fmt yuv420p"
        Else
            formatpixel = (Form2.color)
        End If
        Dim debit As String
        debit = (Form2.debit)

        Dim tailleimage As String = " -s " & Form2.pixels
        ' Choosing Source drops the -s option, so the encoder keeps the photos' own size.
        If Form2.pixels = "Source" Then
            tailleimage = Nothing
        End If
        ' Auto mode overrides any size, bitrate and rate chosen above with 1920x1080 at 30000
        ' kbit/s and 25 images per second.
        If Form2.auto = 1 Then
            tailleimage = " -s 1920x1080"
            debit = "30000"
            vrate = "25"
        End If

        Dim crop As String
        If Form2.croped <> Nothing Then
            ' The filter is built from the crop fields in the order shown, with 0 as its fourth
            ' value.
            crop = " -vf crop=" & cropheight & ":" & cropwidth & ":" & croppixels & ":0"
        Else
            crop = Nothing
        End If
        ' Compression 1 re-encodes with libx264 at debit kbit/s; any other value copies the image
        ' stream into the MP4 and ignores rate, size, pixel format and crop.
        If Form2.compression = 1 Then

            If Form2.pass <> Nothing Then
                ' Both passes share the same arguments and output file except for the pass number,
                ' and pass 2 also sets a 16:9 aspect; -an drops audio and -y overwrites.
                commande = "-r " & vrate & " -i " & Chr(34) & motifphotos & Chr(34) & " -pass 1" & tailleimage & " -vcodec libx264 -b:v " & debit & "k " & formatpixel & crop & " -an -y " & Chr(34) & dossierdest & "\Timelapse_2pass.mp4" & Chr(34)
                commande2 = "-r " & vrate & " -i " & Chr(34) & motifphotos & Chr(34) & " -pass 2" & tailleimage & " -vcodec libx264 -aspect 16:9 -b:v " & debit & "k " & formatpixel & crop & " -an -y " & Chr(34) & dossierdest & "\Timelapse_2pass.mp4" & Chr(34)

            Else
                commande = "-r " & vrate & " -i " & Chr(34) & motifphotos & Chr(34) & tailleimage & " -vcodec libx264 -b:v " & debit & "k " & formatpixel & crop & " -an -y " & Chr(34) & dossierdest & "\Timelapse.mp4" & Chr(34)
                commande2 = Nothing
            End If

        Else
            commande = "-i " & Chr(34) & motifphotos & Chr(34) & " -vcodec copy -an -y " & Chr(34) & dossierdest & "\Timelapse.mp4" & Chr(34)
            commande2 = Nothing
        End If

        ' The file that this run writes: the two passes write Timelapse_2pass.mp4.
        Dim sortie As String = "Timelapse.mp4"
        ' For example, compression 1 with a pass value gives Timelapse_2pass.mp4, and compression
        ' 0 gives Timelapse.mp4 whatever pass holds.
        If Form2.compression = 1 And Form2.pass <> Nothing Then sortie = "Timelapse_2pass.mp4"
        If IO.File.Exists(dossierdest & "\" & sortie) Then
            Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", _
            "Le fichier " & sortie & " existe déjà", _
            MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            ' Declining resets the counter and triggers the cancel button before leaving, so
            ' nothing is encoded, although the photos are already renamed and moved.
            If response = DialogResult.No Then

                numerophoto = 0
                cancel.PerformClick()

                Exit Sub
            ElseIf response = DialogResult.Yes Then
                ' Agreeing clears any earlier cancel so the checks after each start() do not stop
                ' this run.
                cancelled = False

            End If
        End If

        Try
            boxencode.Text = "Fichier en cours : " & premier
            ' A non-empty pass value runs commande and then commande2 in sequence; otherwise only
            ' commande runs once.
            If Form2.pass <> Nothing Then

                objProcess.StartInfo.Arguments = commande
                start()

                ' After the first pass the counter in fencode is lowered by one, but only while it
                ' holds a number.
                If IsNumeric(fencode.Text) Then fencode.Text -= 1
                ' A cancel during pass 1 removes the partial two-pass file and skips pass 2.
                If cancelled = True Then
                    numerophoto = 0
                    fencode.Text = 0
                    If Form2.compression = 1 Then
                        If IO.File.Exists(dossierdest & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse_2pass.mp4")
                    Else
                        If IO.File.Exists(dossierdest & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse_2pass.mp4")
                    End If
                    Exit Sub
                End If

                objProcess.StartInfo.Arguments = commande2
                start()

                ' A cancel during pass 2 removes the same output, so no half-finished video is
                ' left.
                If cancelled = True Then
                    numerophoto = 0
                    fencode.Text = 0
                    If Form2.compression = 1 Then
                        If IO.File.Exists(dossierdest & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse_2pass.mp4")
                    Else
                        If IO.File.Exists(dossierdest & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse_2pass.mp4")
                    End If
                    Exit Sub
                End If

            Else

                objProcess.StartInfo.Arguments = commande
                start()

            End If

            ' fencode is then set to the number of photos in the list.
            fencode.Text = ListBox1.Items.Count
            ' This check applies to the single-pass path as well, and removes Timelapse.mp4 on
            ' cancel.
            If cancelled = True Then
                numerophoto = 0
                fencode.Text = 0
                If Form2.compression = 1 Then
                    If IO.File.Exists(dossierdest & "\Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse.mp4")
                Else
                    If IO.File.Exists(dossierdest & "\Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\Timelapse.mp4")
                End If
                Exit Sub
            End If

            If CheckBox2.Checked = True Then

                ' Only the folder part of the first photo's original path is used, so this works
                ' though the photo itself was moved.
                Dim openfolder As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(premier)
                premier = openfolder.DirectoryName
                Explorateur.ouvrir(premier)

            End If

        Catch
            ' Only an output that this run has begun is deleted.
            If Form2.compression = 1 Then
                If IO.File.Exists(dossierdest & "\" & sortie) Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & sortie)
            Else
                If IO.File.Exists(dossierdest & "\" & sortie) Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & sortie)
            End If
            ' Any exception in the encode steps ends with an error box and the error sound instead
            ' of failing the worker.
            MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
        End Try

        ' Reset after success or failure so the next run numbers from 000001 again.
        numerophoto = 0

    End Sub

    Private Sub Timelapse_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Timelapse.RunWorkerCompleted
        ' An exception that escaped DoWork is treated as a cancel, so the success text below is
        ' not shown.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The text is kept when it already reads Encodage annulé, so a cancel notice is not
        ' replaced.
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Timelapse terminé !"


        End If
    End Sub

    ''' <summary>
    ''' Analyses each listed file in turn; a No on the overwrite prompt or a cancel during encoding
    ''' ends the whole loop, not just the current file.
    ''' </summary>
    Private Sub Loudness_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Loudness.DoWork

        Dim fichier As String
        For Each fichier In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 

            Control.CheckForIllegalCrossThreadCalls = False

            Dim dossier As String = Path.GetDirectoryName(fichier)
            Dim nom As String = (Path.GetFileName(fichier))
            Dim infodossier As New DirectoryInfo(dossier)
            ' Explorateur.nomtemp gives the work folder name for this folder; the folder is
            ' created beside the source file.
            Dim nomtravail As String = Explorateur.nomtemp(dossier)
            infodossier.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dossier & "\" & nomtravail & "\"

            Dim hidden As New DirectoryInfo(dossiertemp)
            ' The work folder is hidden while the encoder writes into it, and it is removed on
            ' every exit path below.
            hidden.Attributes = FileAttributes.Hidden
            ' sortietemp is the same path as basetemp with .webm added, which is where the encoder
            ' writes.
            Dim sortietemp As String = dossiertemp & nom & ".webm"
            ' The name without its extension: clip.mp4 gives clip.
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nom)
            Dim destfinale As String = dossier & "\" & nomsansext & "_loudness.webm"
            Dim basetemp As String = dossier & "\" & nomtravail & "\" & nom
            Dim decoupe As String
            ' All eight trim fields give a start and a length, the four start fields alone give
            ' only a start, and anything else encodes the whole file. For example 00,01,30,5 with
            ' 00,00,10,0 gives -ss 00:01:30.5 -t 00:00:10.0.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & "")
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & "")
            Else
                decoupe = Nothing
            End If

            ' destfinale is only used for this existence check; the saved path is chosen later in
            ' the save dialog.
            If IO.File.Exists(destfinale) Then
                Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", _
                "Le fichier " & nomsansext & "_loudness.webm existe déjà", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If response = DialogResult.No Then

                    ' Declining removes this file's work folder and triggers cancel, and Exit Sub
                    ' skips every remaining file.
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()

                    Exit Sub
                ElseIf response = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' ebur128 with video=1 draws the loudness meter as video, written as WebM into the
            ' work folder; -ss and -t sit after -i so they apply to the output.
            Dim commande As String = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -filter_complex ebur128=video=1 -y " & Chr(34) & basetemp & Chr(34) & ".webm"

            Try
                point()
                boxencode.Text = "Fichier en cours : " & nom
                objProcess.StartInfo.Arguments = commande
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    ' Exit Sub leaves the loop, so a cancel stops all remaining files as well.
                    Exit Sub
                End If

                Dim sauvegarde As DialogResult
                sauvegarde = MessageBox.Show("Voulez-vous sauvegarder le résultat ?", "Analyse terminée", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If sauvegarde = DialogResult.Yes Then
                    Dim enregistrer As New SaveFileDialog
                    enregistrer.RestoreDirectory = True
                    enregistrer.ShowHelp = True
                    enregistrer.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                    enregistrer.Title = "Importer les éléments"
                    enregistrer.Filter = "Tous les fichiers|*.*"

                    ' The dialog is run through Me.Invoke so it opens on the form's thread rather
                    ' than on the worker thread.
                    If Me.Invoke(Function() enregistrer.ShowDialog()) = Windows.Forms.DialogResult.OK Then
                        ' .webm is always appended to the chosen name, so entering clip saves
                        ' clip.webm.
                        destfinale = enregistrer.FileName & ".webm"
                        My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Else
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    End If
                Else
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next

    End Sub

    Private Sub Loudness_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Loudness.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Analyse terminée !"
        End If
    End Sub

    ''' <summary>
    ''' Converts each listed file to a Motion JPEG QuickTime file; a No on an overwrite prompt or a
    ''' cancel stops the whole loop.
    ''' </summary>
    Private Sub jpeg_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles jpeg.DoWork

        Dim fichier As String
        For Each fichier In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 

            Control.CheckForIllegalCrossThreadCalls = False

            Dim dossierdest As String
            ' The destination is chosen per file, so without CheckBox3 each output lands beside
            ' its own source.
            If CheckBox3.Checked = True Then
                dossierdest = dest.Text
            Else
                dossierdest = (Path.GetDirectoryName(fichier))
                dest.Text = dossierdest
            End If

            ' And binds tighter than Or here, so the probe runs when all four timecode parts are
            ' set or when a crop is set.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then

                Dim commandedata As String = "-i " & Chr(34) & fichier & Chr(34)
                objdata.StartInfo.Arguments = commandedata
                data()

            End If

            Dim nom As String = (Path.GetFileName(fichier))
            ' The work folder is made inside the destination folder, so the final move stays
            ' within that folder.
            Dim infodossier As New DirectoryInfo(dossierdest)
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            infodossier.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = dossierdest & "\" & nomtravail & "\"

            Dim hidden As New DirectoryInfo(dossiertemp)
            hidden.Attributes = FileAttributes.Hidden
            Dim sortietemp As String = dossiertemp & nom & ".mov"
            Dim nomsansext As String = System.IO.Path.GetFileNameWithoutExtension(nom)
            Dim basetemp As String = dossierdest & "\" & nomtravail & "\" & nom
            Dim decoupe As String
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & "")
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & "")
            Else
                decoupe = Nothing
            End If

            ' Local copies of the timecode parts, which feed the drawtext timecode below.
            Dim hour As String = Form2.timecode1
            Dim min As String = Form2.timecode2
            Dim sec As String = Form2.timecode3
            Dim frame As String = Form2.timecode4

            ' The overlay timecode is shifted back by the trim start, with or without a length.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(hour, min, sec, frame)
            End If
            Dim entrelacement As String
            ' Deinterlacing needs entrelace = 1; with no timecode it is a separate -vf option, and
            ' with a full timecode it is appended after drawtext inside the same quoted filter. A
            ' partly filled timecode gives no deinterlacing.
            If entrelace = 1 And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then
                entrelacement = " -vf yadif=0:" & tff & ":0"
            ElseIf entrelace = 1 And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                entrelacement = ",yadif=0:" & tff & ":0"
            Else
                entrelacement = Nothing
            End If
            Dim optiontaille As String
            Dim pixels As String = Form2.jpgpixels
            ' jpgsource = 1 drops both the -s option and its value so the source size is kept;
            ' otherwise -s is followed by Form2.jpgpixels.
            If Form2.jpgsource = 1 Then
                optiontaille = Nothing
                pixels = Nothing
            Else
                optiontaille = " -s "
            End If

            Dim destfinale As String
            Dim commande As String
            ' A full timecode burns it into the picture and changes the output name to end in
            ' _QT_JPEG_TC.mov.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then

                destfinale = dossierdest & "\" & nomsansext & "_QT_JPEG_TC.mov"
                If IO.File.Exists(destfinale) Then
                    Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_H.264_TC.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If response = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Exit Sub
                    ElseIf response = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' The timecode starts at the adjusted hour, min, sec and frame and counts at 25
                ' frames per second, centred horizontally two line heights above the bottom, in
                ' white on a partly transparent black box, at size Form1.tc.
                commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & optiontaille & pixels & " -vcodec mjpeg -vf " & Chr(34) & "drawtext=fontfile=arial.ttf: timecode='" & hour & "\:" & min & "\:" & sec & "\:" & frame & "': r=25: x=(w-tw)/2: y=h-(2*lh): fontcolor=white: fontsize=" & Form1.tc & ": box=1: boxcolor=0x00000099" & entrelacement & Chr(34) & " -y " & Chr(34) & basetemp & Chr(34) & ".mov"

            Else
                destfinale = dossierdest & "\" & nomsansext & "_QT_JPEG.mov"
                If IO.File.Exists(destfinale) Then
                    Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & ".mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If response = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Exit Sub
                    ElseIf response = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' Without a timecode, any deinterlacing is the standalone -vf option and the
                ' output ends in _QT_JPEG.mov.
                commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & optiontaille & pixels & entrelacement & " -vcodec mjpeg -y " & Chr(34) & basetemp & Chr(34) & ".mov"
            End If
            Try
                point()
                boxencode.Text = "En cours d'encodage : " & nom
                objProcess.StartInfo.Arguments = commande
                start()
                ' A cancel removes the work folder with the partial file and leaves the loop.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                ' The source folder is opened before the result is moved to its final name.
                If CheckBox2.Checked = True Then
                    Dim openfolder As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = openfolder.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If
                ' sortietemp equals the encoder output path basetemp plus .mov.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)
                ' The work folder is removed once the file is out of it.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                ' On failure the work folder and anything in it are deleted, the error is shown
                ' and the loop goes on to the next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next

    End Sub

End Class
