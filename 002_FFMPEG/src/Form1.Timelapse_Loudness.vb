' Runs three background-worker jobs and their completion handlers: a timelapse encode built from a
' folder of photos, and a per-file loudness analysis. The timelapse job moves and renumbers each
' listed photo, builds an ffmpeg argument string from the Form2 settings, and passes it to start()
' through objProcess once or twice. The loudness job renders each file through the ebur128 filter
' into a hidden working folder and lets the user save the result. The jobs share the cancelled,
' numerophoto, boxencode and fencode members: a DoWork sets cancelled, and its completion handler
' reads it to decide whether to show the success text.
Imports System.IO
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.ComponentModel
Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' An exception that escapes DoWork arrives here through e.Error and is folded into cancelled.
    ''' The success text then appears only if nothing failed and the status is not already "Encodage
    ''' annulé".
    ''' </summary>
    Private Sub h264_parametrable_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_parametrable.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !"
        End If
    End Sub
    Private Sub Timelapse_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Timelapse.DoWork
        ' With cross-thread checks off, this worker thread reads ListBox1, the checkboxes and
        ' dest, and writes boxencode and fencode, without raising an exception.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim commande As String
        Dim commande2 As String
        Dim filtercrop As String
        Dim framerate As String
        Dim pixels As String
        Dim debit As String
        Dim src As String
        Dim dossierphotos As String
        Dim extension As String
        Dim dossierdest As String
        Dim formatpixel As String

        ' The first listed photo is quoted with Chr(34) so that a path with spaces stays one
        ' argument, and is given to objdata before data() runs.
        objdata.StartInfo.Arguments = "-i " & Chr(34) & ListBox1.Items.Item(0) & Chr(34)
        data()

        ' Each photo is moved, not copied, into a photos subfolder of its own directory and
        ' renamed by position. numerophoto is incremented before formatting, so from 0 the first
        ' photo becomes 000001 with its original extension. MoveFile with True overwrites a
        ' same-named file, and ListBox1 keeps the old paths.
        For Each photo As String In ListBox1.Items
            src = Path.GetDirectoryName(photo)
            extension = Path.GetExtension(photo)
            Dim filename As String = Path.GetFileName(photo)
            numerophoto = numerophoto + 1
            Dim numero As String = Format(numerophoto, "000000")
            Dim dstfilename As String = numero & extension
            Dim di As New IO.DirectoryInfo(src)
            di.CreateSubdirectory("photos")
            dossierphotos = src & "\photos\"
            Dim srcfilename As String = src & "\" & filename
            Dim dstfile As String = dossierphotos & dstfilename
            My.Computer.FileSystem.MoveFile(srcfilename, dstfile, True)
        Next

        ' Later code uses only the directory and extension of the first entry, so it does not
        ' matter that the file itself has already been moved.
        Dim premier As String = ListBox1.Items.Item(0)
        If CheckBox3.Checked = True Then
            dossierdest = dest.Text
        Else
            dossierdest = Path.GetDirectoryName(premier)
            dest.Text = dossierdest
        End If

        Dim dirsrc As String = Path.GetDirectoryName(premier)
        Dim extsrc As String = Path.GetExtension(premier)
        Dim sourcephotos As String = dirsrc & "\photos\"
        ' The %06d pattern must match the Format(numerophoto, "000000") names given above, so
        ' numbering has to start at 000001 for ffmpeg to find the first image. Only the first file's
        ' extension is used, so every photo must share it. For example, the third photo becomes
        ' 000003.jpg.
        Dim srcphoto As String = sourcephotos & "%06d" & extsrc

        ' Form2.color is inserted in place of the whole "-pix_fmt yuv420p" option, as written.
        If Form2.color = Nothing Then
            formatpixel = "-pix_fmt yuv420p"
        Else
            formatpixel = Form2.color
        End If

        ' In auto mode the settings are fixed at 1920x1080, 30000 kbit/s (the "k" is appended when
        ' the command is built) and 25 fps. Both compression branches below set the same values.
        ' "Source" leaves pixels as Nothing, which concatenates as an empty string, so no -s
        ' option is emitted.
        If Form2.auto = 1 Then
            pixels = " -s 1920x1080"
            debit = "30000"
            framerate = "25"
        Else
            If Form2.compression = Nothing Then
                If Form2.pixels = "Source" Then
                    pixels = Nothing
                Else
                    pixels = " -s " & Form2.pixels
                End If
                debit = Form2.debit
                framerate = Form2.framerate
            Else
                If Form2.pixels = "Source" Then
                    pixels = Nothing
                Else
                    pixels = " -s " & Form2.pixels
                End If
                debit = Form2.debit
                framerate = Form2.framerate
            End If
        End If

        ' The crop filter is added when either croped or widescreen is set. Its four values are
        ' cropheight, cropwidth, 0 and croppixels, in that order.
        If Form2.croped <> Nothing Or Form2.widescreen <> Nothing Then
            filtercrop = " -vf crop=" & cropheight & ":" & cropwidth & ":0:" & croppixels & ""
        Else
            filtercrop = Nothing
        End If

        ' When compression is 1, libx264 writes an .mp4 at the debit bitrate. Any other value
        ' copies the image stream into Timelapse.avi with -vcodec copy, which ignores size,
        ' bitrate, pixel format and crop. The two-pass commands differ only in -pass 1 and -pass
        ' 2, and both write Timelapse_2pass.mp4 with -y.
        If Form2.compression = 1 Then
            If Form2.pass <> Nothing Then
                If File.Exists(dossierdest & "\" & "Timelapse_2pass.mp4") Then
                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier Timelapse_2pass.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    ' Answering No stops the job, but by this point the photos have already been
                    ' moved and renamed.
                    If reponse = DialogResult.No Then
                        cancelled = True
                        numerophoto = 0
                        Exit Sub
                    ElseIf reponse = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                commande = "-r " & framerate & " -i " & Chr(34) & srcphoto & Chr(34) & " -pass 1" & pixels & " -vcodec libx264 -b:v " & debit & "k " & formatpixel & filtercrop & " -an -y " & Chr(34) & dossierdest & "\" & "Timelapse_2pass.mp4" & Chr(34)
                commande2 = "-r " & framerate & " -i " & Chr(34) & srcphoto & Chr(34) & " -pass 2" & pixels & " -vcodec libx264 -b:v " & debit & "k " & formatpixel & filtercrop & " -an -y " & Chr(34) & dossierdest & "\" & "Timelapse_2pass.mp4" & Chr(34)
            Else
                If File.Exists(dossierdest & "\" & "Timelapse.mp4") Then
                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier Timelapse.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If reponse = DialogResult.No Then
                        cancelled = True
                        numerophoto = 0
                        Exit Sub
                    ElseIf reponse = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                commande = "-r " & framerate & " -i " & Chr(34) & srcphoto & Chr(34) & pixels & " -vcodec libx264 -b:v " & debit & "k " & formatpixel & filtercrop & " -an -y " & Chr(34) & dossierdest & "\" & "Timelapse.mp4" & Chr(34)
                commande2 = Nothing
            End If
        Else
            If File.Exists(dossierdest & "\" & "Timelapse.avi") Then
                Dim reponse As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier Timelapse.avi existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If reponse = DialogResult.No Then
                    cancelled = True
                    numerophoto = 0
                    Exit Sub
                ElseIf reponse = DialogResult.Yes Then
                    cancelled = False
                End If
            End If
            commande = "-r " & framerate & " -i " & Chr(34) & srcphoto & Chr(34) & " -vcodec copy -an -y " & Chr(34) & dossierdest & "\" & "Timelapse.avi" & Chr(34)
            commande2 = Nothing
        End If

        Try

            boxencode.Text = "Fichier en cours : " & premier
            ' After each start(), cancelled is checked because an interrupted pass leaves a
            ' partial output file. That file is deleted and the counters are reset before
            ' returning.
            If Form2.pass <> Nothing Then
                objProcess.StartInfo.Arguments = commande
                start()
                ' Text - 1 relies on VB's implicit conversion from string to number, which is why
                ' IsNumeric guards it.
                If IsNumeric(fencode.Text) Then fencode.Text = fencode.Text - 1
                If cancelled = True Then
                    numerophoto = 0
                    fencode.Text = 0
                    If File.Exists(dossierdest & "\" & "Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse_2pass.mp4")
                    Exit Sub
                End If
                objProcess.StartInfo.Arguments = commande2
                start()
                If cancelled = True Then
                    numerophoto = 0
                    fencode.Text = 0
                    If File.Exists(dossierdest & "\" & "Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse_2pass.mp4")
                    Exit Sub
                End If
            Else
                objProcess.StartInfo.Arguments = commande
                start()
                If cancelled = True Then
                    numerophoto = 0
                    fencode.Text = 0
                    If Form2.compression = 1 Then
                        If File.Exists(dossierdest & "\" & "Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse.mp4")
                    Else
                        If File.Exists(dossierdest & "\" & "Timelapse.avi") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse.avi")
                    End If
                    Exit Sub
                End If
            End If

            ' On success, fencode is set to the number of listed photos. CheckBox2 opens the first
            ' photo's original folder, which differs from dossierdest when CheckBox3 chose another
            ' destination.
            fencode.Text = ListBox1.Items.Count
            If CheckBox2.Checked = True Then
                Dim mySelectedFile As FileInfo = My.Computer.FileSystem.GetFileInfo(premier)
                premier = mySelectedFile.DirectoryName
                Explorateur.ouvrir(premier)
            End If
        Catch ex As Exception
            ' Any exception removes the output file that matches the chosen mode, reports the
            ' error and sets cancelled, so the completion handler skips the success text. The
            ' renamed photos stay in the photos folder.
            If Form2.compression = 1 Then
                If Form2.pass <> Nothing Then
                    If File.Exists(dossierdest & "\" & "Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse_2pass.mp4")
                Else
                    If File.Exists(dossierdest & "\" & "Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse.mp4")
                End If
            Else
                If File.Exists(dossierdest & "\" & "Timelapse.avi") Then My.Computer.FileSystem.DeleteFile(dossierdest & "\" & "Timelapse.avi")
            End If
            MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)

            cancelled = True
        End Try

        ' numerophoto is a field shared across runs, so it is reset here so that the next batch
        ' numbers from 000001 again.
        numerophoto = 0
    End Sub
    ''' <summary>
    ''' ListBox1 is cleared whatever the outcome, since its entries name the locations the photos
    ''' were moved from.
    ''' </summary>
    Private Sub Timelapse_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Timelapse.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ListBox1.Items.Clear()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Timelapse terminé !"
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Each listed file is analysed in turn. Declining an overwrite or cancelling during encoding
    ''' ends the whole loop, while an exception only skips to the next file.
    ''' </summary>
    Private Sub Loudness_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Loudness.DoWork
        Dim commande As String
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items
            Control.CheckForIllegalCrossThreadCalls = False
            Dim src As String = Path.GetDirectoryName(fichier)
            Dim filename As String = Path.GetFileName(fichier)
            Dim di As New IO.DirectoryInfo(src)
            ' Each file gets its own working folder, named by Explorateur.nomtemp(src) inside the
            ' file's directory and marked Hidden. Every exit path deletes it with
            ' DeleteAllContents.
            Dim nomtravail As String = Explorateur.nomtemp(src)
            di.CreateSubdirectory(nomtravail)
            Dim dirtemp As String = src & "\" & nomtravail & "\"
            Dim fileatt As DirectoryInfo = New DirectoryInfo(dirtemp)
            fileatt.Attributes = FileAttributes.Hidden
            ' This is the same file the command writes. basetemp is the quoted working path, and
            ' ".webm" follows the closing quote, so the argument parser joins them into one name.
            ' For example, D:\v\clip.mp4 gives D:\v\<nomtravail>\clip.mp4.webm.
            Dim sortietemp As String = dirtemp & filename & ".webm"
            Dim nomsansext As String = Path.GetFileNameWithoutExtension(filename)
            ' This name is only tested for existence below. The saved result goes wherever the
            ' save dialog points.
            Dim destfinale As String = src & "\" & nomsansext & "_loudness.webm"
            Dim basetemp As String = src & "\" & nomtravail & "\" & filename
            Dim decoupe As String
            ' When all eight fields are set, the trim is -ss plus -t; when only the four start
            ' fields are set, it is -ss alone; otherwise there is no trim. For example, start
            ' 00,01,30,5 and length 00,00,10,0 give " -ss 00:01:30.5 -t 00:00:10.0". The trim is
            ' placed after -i, so it applies to the output.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""
            Else
                If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                    decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
                Else
                    decoupe = Nothing
                End If
            End If

            If File.Exists(destfinale) Then
                Dim msg As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & nomsansext & "_loudness.webm existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                ' The working folder is removed before leaving, because Exit Sub ends the loop for
                ' all remaining files.
                If msg = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                ElseIf msg = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' With ebur128=video=1, the filter produces a video stream showing the loudness graph,
            ' and that stream is what gets written to the .webm.
            commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -filter_complex ebur128=video=1 -y " & Chr(34) & basetemp & Chr(34) & ".webm"

            Try
                point()
                boxencode.Text = "Fichier en cours : " & filename
                objProcess.StartInfo.Arguments = commande
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If

                ' After a successful run, every branch deletes dirtemp, whether or not the result
                ' is kept.
                Dim msgboxloud As DialogResult = MessageBox.Show("Voulez-vous sauvegarder le résultat ?", "Analyse terminée", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                If msgboxloud = DialogResult.Yes Then

                    Dim save As New SaveFileDialog()
                    save.RestoreDirectory = True
                    save.ShowHelp = True
                    save.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                    save.Title = "Sauvegarde fichier"
                    save.Filter = "Tous les fichiers|*.*"

                    ' Me.Invoke runs ShowDialog on the UI thread, and the boxed DialogResult it
                    ' returns is compared with OK. ".webm" is always appended, so "result" becomes
                    ' result.webm and "result.webm" becomes result.webm.webm.
                    If Me.Invoke(Function() save.ShowDialog()) = Windows.Forms.DialogResult.OK Then


                        destfinale = save.FileName & ".webm"

                        'On copie ou déplace le fichier
                        My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                        My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Else
                        My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    End If
                Else
                    My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If


            Catch ex As Exception
                ' If DeleteDirectory itself throws here, the exception leaves DoWork and reaches
                ' the completion handler through e.Error.
                My.Computer.FileSystem.DeleteDirectory(dirtemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        ' A failure on any single file suppresses the final success text, even if later files
        ' succeed.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Unlike the timelapse handler, this one leaves ListBox1 filled, because the analysed files
    ''' were not moved.
    ''' </summary>
    Private Sub Loudness_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Loudness.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Analyse terminée !"
            Exit Sub
        End If
    End Sub
End Class
