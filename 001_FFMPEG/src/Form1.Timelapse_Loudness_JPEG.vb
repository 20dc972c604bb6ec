Imports System.ComponentModel
Imports System.IO

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    Friend WithEvents settings As System.Windows.Forms.Button
    Friend WithEvents Timelapse As System.ComponentModel.BackgroundWorker

    Private c As Integer

    Private Sub Timelapse_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Timelapse.DoWork
        ' The worker reads and writes form controls directly. This switches off the cross-thread
        ' check that would otherwise throw in the debugger.
        Control.CheckForIllegalCrossThreadCalls = False

        ' The first file is probed before the loop below moves every file into photos\. Once the
        ' loop has run, that path no longer holds the file.
        Dim i As String = "-i " & Chr(34) & ListBox1.Items(0) & Chr(34)

        objdata.StartInfo.Arguments = i
        data()

        For Each d2 As String In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 
            Dim dossier As String = Path.GetDirectoryName(d2)

            Dim ext As String = Path.GetExtension(d2)
            Dim nom As String = (Path.GetFileName(d2))

            ' c carries across the whole list. It is set back to 0 at the end of the run and on
            ' every cancel, so the next run starts again at 000001.
            c = c + 1

            ' The six-digit counter must match the %06d pattern built below. For example, the
            ' seventh file becomes 000007 plus its own extension.
            Dim num As String = Format(c, "000000")
            ' Replacing the whole name means only the number and the extension survive. For
            ' example, IMG_1234.JPG becomes 000001.JPG.
            Dim renomer As String = nom.Replace(nom, num & ext)

            Dim allo As New DirectoryInfo(dossier)
            allo.CreateSubdirectory("photos")

            Dim dest As String = dossier & "\photos\"

            Dim source As String = dossier & "\" & nom
            Dim before As String = dest & renomer
            ' Files are moved, not copied, and any file of the same number already in photos\ is
            ' overwritten.
            My.Computer.FileSystem.MoveFile(source, before, True)

        Next
        Dim d As String = ListBox1.Items(0)
        Dim dest1 As String
        If CheckBox3.Checked = True Then
            dest1 = dest.Text
        Else
            dest1 = (Path.GetDirectoryName(d))
            dest.Text = dest1
        End If

        Dim fichier As String = (Path.GetFileName(d))
        Dim dossiers As String = (Path.GetDirectoryName(d))
        Dim ext1 As String = (Path.GetExtension(d))
        Dim velo As String
        Dim velo2 As String
        ' Only frames moved into the first item's folder are read, and only those with the first
        ' item's extension.
        Dim photos As String = dossiers & "\photos\"
        Dim nomcomplet As String = photos & "%06d" & ext1

        Dim vrate As String
        vrate = (Form2.framerate)
        Dim pix As String
        Dim pixels As String
        If Form2.color = Nothing Then
            pix = "-pix_fmt yuv420p"
        Else
            pix = (Form2.color)
        End If
        Dim debit As String
        debit = (Form2.debit)

        Dim pixels0 As String = " -s " & Form2.pixels
        ' With "Source", no -s is passed and the encoder keeps the input size.
        If Form2.pixels = "Source" Then
            pixels0 = Nothing
        End If
        ' Auto mode overrides the chosen size, bitrate and rate with 1920x1080, 30000 kbit/s and
        ' 25 fps.
        If Form2.auto = 1 Then
            pixels0 = " -s 1920x1080"
            debit = "30000"
            vrate = "25"
        End If
        pixels = Form2.pixels

        Dim crop As String
        If Form2.croped <> Nothing Then
            ' The three values fill crop's first three arguments, and the last argument is fixed
            ' at 0.
            crop = " -vf crop=" & cropheight & ":" & cropwidth & ":" & croppixels & ":0"
        Else
            crop = Nothing
        End If
        If Form2.compression = 1 Then

            If Form2.pass <> Nothing Then
                ' Both passes write to the same file. Pass 2 overwrites the output of pass 1
                ' through -y.
                velo = "-r " & vrate & " -i " & Chr(34) & nomcomplet & Chr(34) & " -pass 1" & pixels0 & " -vcodec libx264 -b:v " & debit & "k " & pix & crop & " -an -y " & Chr(34) & dest1 & "\Timelapse_2pass.mp4" & Chr(34)
                velo2 = "-r " & vrate & " -i " & Chr(34) & nomcomplet & Chr(34) & " -pass 2" & pixels0 & " -vcodec libx264 -aspect 16:9 -b:v " & debit & "k " & pix & crop & " -an -y " & Chr(34) & dest1 & "\Timelapse_2pass.mp4" & Chr(34)

            Else
                velo = "-r " & vrate & " -i " & Chr(34) & nomcomplet & Chr(34) & pixels0 & " -vcodec libx264 -b:v " & debit & "k " & pix & crop & " -an -y " & Chr(34) & dest1 & "\Timelapse.mp4" & Chr(34)
                velo2 = Nothing
            End If

        Else
            ' Without compression the stream is copied, so rate, size, pixel format and crop are
            ' not applied.
            velo = "-i " & Chr(34) & nomcomplet & Chr(34) & " -vcodec copy -an -y " & Chr(34) & dest1 & "\Timelapse.mp4" & Chr(34)
            velo2 = Nothing
        End If

        ' The file that this run writes: the two passes write Timelapse_2pass.mp4.
        Dim sortie As String = "Timelapse.mp4"
        If Form2.compression = 1 And Form2.pass <> Nothing Then sortie = "Timelapse_2pass.mp4"
        If IO.File.Exists(dest1 & "\" & sortie) Then
            Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", _
            "Le fichier " & sortie & " existe déjà", _
            MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If response = DialogResult.No Then

                c = 0
                cancel.PerformClick()

                Exit Sub
            ElseIf response = DialogResult.Yes Then
                cancelled = False

            End If
        End If

        Try
            boxencode.Text = "Fichier en cours : " & d
            If Form2.pass <> Nothing Then

                objProcess.StartInfo.Arguments = velo
                start()

                ' fencode holds a number as text and is converted implicitly for the decrement.
                If IsNumeric(fencode.Text) Then fencode.Text -= 1
                If cancelled = True Then
                    c = 0
                    fencode.Text = 0
                    If Form2.compression = 1 Then
                        If IO.File.Exists(dest1 & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse_2pass.mp4")
                    Else
                        If IO.File.Exists(dest1 & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse_2pass.mp4")
                    End If
                    Exit Sub
                End If

                objProcess.StartInfo.Arguments = velo2
                start()

                If cancelled = True Then
                    c = 0
                    fencode.Text = 0
                    If Form2.compression = 1 Then
                        If IO.File.Exists(dest1 & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse_2pass.mp4")
                    Else
                        If IO.File.Exists(dest1 & "\Timelapse_2pass.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse_2pass.mp4")
                    End If
                    Exit Sub
                End If

            Else

                objProcess.StartInfo.Arguments = velo
                start()

            End If

            fencode.Text = ListBox1.Items.Count
            If cancelled = True Then
                c = 0
                fencode.Text = 0
                If Form2.compression = 1 Then
                    If IO.File.Exists(dest1 & "\Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse.mp4")
                Else
                    If IO.File.Exists(dest1 & "\Timelapse.mp4") Then My.Computer.FileSystem.DeleteFile(dest1 & "\Timelapse.mp4")
                End If
                Exit Sub
            End If

            If CheckBox2.Checked = True Then

                Dim openfolder As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(d)
                d = openfolder.DirectoryName
                Explorateur.ouvrir(d)

            End If

        Catch
            ' Only an output that this run has begun is deleted.
            If Form2.compression = 1 Then
                If IO.File.Exists(dest1 & "\" & sortie) Then My.Computer.FileSystem.DeleteFile(dest1 & "\" & sortie)
            Else
                If IO.File.Exists(dest1 & "\" & sortie) Then My.Computer.FileSystem.DeleteFile(dest1 & "\" & sortie)
            End If
            MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
        End Try

        c = 0

    End Sub

    Private Sub Timelapse_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Timelapse.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The completion message is shown only when the run was neither cancelled nor already
        ' marked as cancelled in the status box.
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Timelapse terminé !"


        End If
    End Sub

    Private Sub Loudness_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Loudness.DoWork

        ' This c is the file path and hides the Integer counter of the class.
        Dim c As String
        For Each c In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 

            Control.CheckForIllegalCrossThreadCalls = False

            Dim dossier As String = Path.GetDirectoryName(c)
            Dim nom As String = (Path.GetFileName(c))
            Dim allo As New DirectoryInfo(dossier)
            Dim nomtravail As String = Explorateur.nomtemp(dossier)
            allo.CreateSubdirectory(nomtravail)
            Dim temp As String = dossier & "\" & nomtravail & "\"

            Dim hidden As New DirectoryInfo(temp)
            ' The assignment replaces the folder's whole attribute set with Hidden rather than
            ' adding the flag.
            hidden.Attributes = FileAttributes.Hidden
            Dim dest As String = temp & nom & ".webm"
            ' The name without its extension: clip.mp4 gives clip.
            Dim namef As String = System.IO.Path.GetFileNameWithoutExtension(nom)
            Dim final As String = dossier & "\" & namef & "_loudness.webm"
            Dim sourcemp4 As String = dossier & "\" & nomtravail & "\" & nom
            Dim tc As String
            ' If start and length are both set, the output is trimmed with -ss and -t. For
            ' example, 00,01,30,500 gives -ss 00:01:30.500. With a start alone only -ss is passed,
            ' and with neither the whole file is analysed.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                tc = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & "")
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                tc = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & "")
            Else
                tc = Nothing
            End If

            If IO.File.Exists(final) Then
                Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", _
                "Le fichier " & namef & "_loudness.webm existe déjà", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                If response = DialogResult.No Then

                    ' Answering No stops the whole list, not only this file.
                    My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancel.PerformClick()

                    Exit Sub
                ElseIf response = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' The output name is the same path as dest above, which is the file moved once the
            ' user chooses to save.
            Dim youtube As String = " -threads 8 -i " & Chr(34) & c & Chr(34) & tc & " -filter_complex ebur128=video=1 -y " & Chr(34) & sourcemp4 & Chr(34) & ".webm"

            Try
                point()
                boxencode.Text = "Fichier en cours : " & nom
                objProcess.StartInfo.Arguments = youtube
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If

                Dim rien As String
                rien = MessageBox.Show("Voulez-vous sauvegarder le résultat ?", "Analyse terminée", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If rien = DialogResult.Yes Then
                    Dim importer As New SaveFileDialog
                    importer.RestoreDirectory = True
                    importer.ShowHelp = True
                    importer.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                    importer.Title = "Importer les éléments"
                    importer.Filter = "Tous les fichiers|*.*"

                    If Me.Invoke(Function() importer.ShowDialog()) = Windows.Forms.DialogResult.OK Then
                        ' The dialog filter adds no extension, so .webm is appended to whatever
                        ' name is chosen.
                        final = importer.FileName & ".webm"
                        My.Computer.FileSystem.MoveFile(dest, final, True)
                        My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Else
                        My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    End If
                Else
                    My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
            Catch
                My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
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

    Private Sub jpeg_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles jpeg.DoWork

        Dim c As String
        For Each c In ListBox1.Items 'On parcours la liste de n à "n-1" (n étant le nombre de lignes de la liste) 

            Control.CheckForIllegalCrossThreadCalls = False

            Dim dest1 As String
            If CheckBox3.Checked = True Then
                dest1 = dest.Text
            Else
                dest1 = (Path.GetDirectoryName(c))
                dest.Text = dest1
            End If

            ' And binds tighter than Or, so the probe runs when all four timecode fields are set,
            ' or when croped is set on its own. Both operators evaluate every operand.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then

                Dim i As String = "-i " & Chr(34) & c & Chr(34)
                objdata.StartInfo.Arguments = i
                data()

            End If

            Dim nom As String = (Path.GetFileName(c))
            ' Here temp is created under the destination folder, while the loudness pass creates
            ' it under the source folder.
            Dim allo As New DirectoryInfo(dest1)
            Dim nomtravail As String = Explorateur.nomtemp(dest1)
            allo.CreateSubdirectory(nomtravail)
            Dim temp As String = dest1 & "\" & nomtravail & "\"

            Dim hidden As New DirectoryInfo(temp)
            hidden.Attributes = FileAttributes.Hidden
            Dim destfile As String = temp & nom & ".mov"
            Dim namef As String = System.IO.Path.GetFileNameWithoutExtension(nom)
            Dim sourcemp4 As String = dest1 & "\" & nomtravail & "\" & nom
            Dim tc As String
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                tc = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & "")
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                tc = (" -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & "")
            Else
                tc = Nothing
            End If

            Dim hour As String = Form2.timecode1
            Dim min As String = Form2.timecode2
            Dim sec As String = Form2.timecode3
            Dim frame As String = Form2.timecode4

            ' The overlay timecode is shifted back by the trim start, with or without a length.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(hour, min, sec, frame)
            End If
            Dim croped As String
            If entrelace = 1 And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then
                croped = " -vf yadif=0:" & tff & ":0"
            ElseIf entrelace = 1 And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                ' With a timecode, one -vf already carries drawtext, so yadif is chained onto it
                ' after a comma inside the quotes. This form is only reached when all four
                ' timecode fields are set, which is also the only case that builds the drawtext
                ' command.
                croped = ",yadif=0:" & tff & ":0"
            Else
                croped = Nothing
            End If
            Dim entree As String
            Dim pixels As String = Form2.jpgpixels
            ' A value of 1 keeps the source size. Otherwise -s is followed by the chosen size.
            If Form2.jpgsource = 1 Then
                entree = Nothing
                pixels = Nothing
            Else
                entree = " -s "
            End If

            Dim mov As String
            Dim jpeg As String
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then

                mov = dest1 & "\" & namef & "_QT_JPEG_TC.mov"
                If IO.File.Exists(mov) Then
                    Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & namef & "_H.264_TC.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If response = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Exit Sub
                    ElseIf response = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' In drawtext the colons of the timecode are escaped. The text is centred, drawn
                ' two line heights above the bottom, and sized by the shared Form1.tc.
                jpeg = " -threads 8 -i " & Chr(34) & c & Chr(34) & tc & entree & pixels & " -vcodec mjpeg -vf " & Chr(34) & "drawtext=fontfile=arial.ttf: timecode='" & hour & "\:" & min & "\:" & sec & "\:" & frame & "': r=25: x=(w-tw)/2: y=h-(2*lh): fontcolor=white: fontsize=" & Form1.tc & ": box=1: boxcolor=0x00000099" & croped & Chr(34) & " -y " & Chr(34) & sourcemp4 & Chr(34) & ".mov"

            Else
                mov = dest1 & "\" & namef & "_QT_JPEG.mov"
                If IO.File.Exists(mov) Then
                    Dim response As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & namef & ".mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If response = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancel.PerformClick()
                        Exit Sub
                    ElseIf response = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                jpeg = " -threads 8 -i " & Chr(34) & c & Chr(34) & tc & entree & pixels & croped & " -vcodec mjpeg -y " & Chr(34) & sourcemp4 & Chr(34) & ".mov"
            End If
            Try
                point()
                boxencode.Text = "En cours d'encodage : " & nom
                objProcess.StartInfo.Arguments = jpeg
                start()
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If
                ' The source folder is opened before the encoded file has been moved out of temp.
                If CheckBox2.Checked = True Then
                    Dim openfolder As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(c)
                    c = openfolder.DirectoryName
                    Explorateur.ouvrir(c)
                End If
                ' destfile equals the encoder output path sourcemp4 plus .mov.
                My.Computer.FileSystem.MoveFile(destfile, mov, True)
                My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch
                My.Computer.FileSystem.DeleteDirectory(temp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
            End Try
        Next

    End Sub

End Class
