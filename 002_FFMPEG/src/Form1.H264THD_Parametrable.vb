' Runs batch H.264 encodes with an external encoder process on a background worker, one file at a
' time from ListBox1. Each worker first starts framedata with -show_frames arguments on objframe
' and waits for it. It then reads the shared entrelace and tff fields to decide whether to add a
' yadif deinterlace filter. The fixed variant encodes at set bitrates, while the configurable
' variant builds its command from values held by Form2 and Form3: size, bitrates, pixel format,
' trim, burned timecode, crop, and one or two passes. Output goes into a hidden temporary folder
' in the destination and is moved to its final name afterwards, and the shared cancelled flag
' decides what the completion handler shows.
Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports WMPLib
Imports AxWMPLib
Imports System.Threading
Imports Microsoft.WindowsAPICodePack
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem
Imports System.Security
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Encodes every listed file with fixed settings: MP3 audio at 320k and libx264 video at 50000k
    ''' in yuv420p, deinterlaced when the frame scan reports interlacing. A No on an overwrite
    ''' prompt, or a cancel, ends the whole batch through Exit Sub, so later files are never
    ''' encoded. An encode error only moves on to the next file.
    ''' </summary>
    Private Sub h264_THD_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_THD.DoWork

        ' Stays False until some file's encode throws. It is never reset inside the loop, so one
        ' failure marks the whole batch.
        Dim echec As Boolean
        ' Runs on the worker thread but reads ListBox1, the check boxes and ComboBox2, and writes
        ' dest.Text and boxencode.Text directly. Cross-thread checks are switched off inside the
        ' loop to allow this.
        For Each fichier As String In ListBox1.Items

            '########Verifie le scan entrelacé########
            Control.CheckForIllegalCrossThreadCalls = False
            Dim commandframe As String
            ' Frame dump arguments for objframe. The source path is quoted so that spaces in it
            ' stay within one argument.
            commandframe = "-i """ & fichier & """ -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            framedata.RunWorkerAsync()
            ' entrelace and tff are cleared for each file; the wait goes on until framedata has
            ' stored this file's values and ended.
            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            '########Definie la destination ########
            Dim dossierdest As String
            Dim filename As String
            ' With CheckBox3 checked, all files go to the folder typed in dest. Otherwise each
            ' file goes beside its source, and dest is updated to show that folder.
            If CheckBox3.Checked = True Then
                dossierdest = Me.dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                Me.dest.Text = dossierdest
            End If
            filename = Path.GetFileName(fichier)

            Dim WorkFolder As New DirectoryInfo(dossierdest) 'creation du dossier temps
            ' The working folder takes a name that no folder holds yet.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            ' The temporary folder is created before the overwrite prompt, so every exit below,
            ' including the No answer, has to delete it first.
            WorkFolder.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String
            dossiertemp = dossierdest & "\" & nomtravail & "\"
            Dim TempFolder As New DirectoryInfo(dossiertemp) 'caché
            ' Assigning Hidden replaces the folder's attributes with Hidden alone, which keeps the
            ' partial output out of view while encoding.
            TempFolder.Attributes = FileAttributes.Hidden
            Dim sortietemp As String
            ' Must match the encoder output path, which is basetemp followed by the ComboBox2
            ' text. With C:\v\clip.mov and ".mp4" this gives C:\v\temp\clip.mov.mp4, and the final
            ' file is C:\v\clip_H.264.mp4.
            sortietemp = dossiertemp & filename & ComboBox2.Text

            '########Definie le fichier de destination ########
            Dim target As String
            Dim name As String
            name = Path.GetFileNameWithoutExtension(filename)
            target = dossierdest & "\" & name & "_H.264" & ComboBox2.Text

            Dim basetemp As String
            ' basetemp has no added extension. The command appends ComboBox2.Text right after the
            ' closing quote, and under Windows command-line parsing that text still joins the same
            ' argument, which gives the same path as sortietemp.
            basetemp = dossierdest & "\" & nomtravail & "\" & filename

            '########Definie la couleur ########
            Dim P_color As String
            P_color = "-pix_fmt yuv420p"

            '########Definie le scan entrelacé########
            Dim lace As String
            ' yadif takes mode, parity and deint. Mode and deint are fixed at 0, and parity comes
            ' from the tff value framedata stored. Any entrelace other than 1 means no filter, so
            ' lace adds nothing to the command.
            If entrelace = 1 Then
                lace = " -filter:v yadif=0:" & tff & ":0"
            Else
                lace = Nothing
            End If

            '########Ecrase le fichier si il existe########
            Dim dlg As DialogResult
            ' The prompt is shown from the worker thread. No drops the temporary folder and stops
            ' the batch. Yes clears cancelled, so a value left over from before does not carry
            ' into this encode.
            If File.Exists(target) Then
                dlg = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & name & "_H.264" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If dlg = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                ElseIf dlg = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            '########Definie le mode d'encodage########

            Dim commande As String
            ' -threads 8 and the 50000k video bitrate are fixed here. -y lets the encoder
            ' overwrite the temporary output without asking.
            commande = " -threads 8 -i " & """" & fichier & """" & lace & " -acodec mp3 -b:a 320k -vcodec libx264 -b:v 50000k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text

            '########Lance l'encodage########

            Try
                boxencode.Text = "Fichier en cours : " & filename
                objProcess.StartInfo.Arguments = commande
                ' start() is called once objProcess has its arguments. cancelled is checked only
                ' after start() returns.
                start()

                If cancelled = True Then 'au cas où il clique sur annuler
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                ElseIf CheckBox2.Checked = True Then 'ouvre le dossier de l'ecrit si oui
                    ' Opens the folder of the source file, not dossierdest, and does so before the
                    ' move. fichier is reassigned only to pass that folder.
                    Dim info As IO.FileInfo
                    info = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = info.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' Overwrites target, which the Yes answer or the file's absence allowed, then
                ' removes the temporary folder with anything left in it.
                My.Computer.FileSystem.MoveFile(sortietemp, target, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' Any exception from the encode, the folder opening or the move lands here. The
                ' temporary folder is removed, the error is shown, and the loop continues with the
                ' next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        ' Folds failures into cancelled so the completion handler skips the success text. A Yes on
        ' a later prompt resets cancelled, but it cannot hide an earlier failure this way.
        cancelled = cancelled Or echec
    End Sub


    ''' <summary>
    ''' An exception that escaped DoWork, such as one raised before the Try while creating folders,
    ''' counts as a cancel. termine() runs in every case. The success text appears only when nothing
    ''' cancelled and the label does not already show the cancel message.
    ''' </summary>
    Private Sub h264_THD_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_THD.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()

        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en H.264 terminé !" 'sauf si annulé
        End If

    End Sub

    ''' <summary>
    ''' Follows the same flow as the fixed worker, but every encoder setting comes from fields on
    ''' Form2 and Form3. An empty string counts as unset, because comparing a String with Nothing in
    ''' Visual Basic is also true for an empty string.
    ''' </summary>
    Private Sub h264_parametrable_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_parametrable.DoWork

        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items

            '########Verifie le scan entrelacé########
            Control.CheckForIllegalCrossThreadCalls = False
            Dim commandframe As String
            commandframe = "-i """ & fichier & """ -show_frames"
            objframe.StartInfo.Arguments = commandframe
            entrelace = Nothing
            tff = Nothing
            framedata.RunWorkerAsync()
            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            '########Verifie les TimeCode########
            Dim commandedata As String
            ' And binds tighter than Or, so this reads as "all four timecode parts set, or a crop
            ' set". data() on objdata runs before the crop filter is built from cropheight,
            ' cropwidth and croppixels.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then
                commandedata = "-i """ & fichier & """"
                objdata.StartInfo.Arguments = commandedata
                data()
            End If

            '########Récupère les dimensions########
            Dim resol As String
            ' Size, video bitrate and audio bitrate are passed on as strings. The commands add the
            ' k suffix to both bitrates.
            resol = Form2.pixels

            '########Récupère le debit########
            Dim debit As String
            debit = Form2.debit

            Dim audiobit As String
            audiobit = Form2.audio

            '########Definie la destination########
            Dim dossierdest As String
            Dim filename As String

            If CheckBox3.Checked = True Then
                dossierdest = Me.dest.Text
            Else
                dossierdest = Path.GetDirectoryName(fichier)
                Me.dest.Text = dossierdest
            End If
            filename = Path.GetFileName(fichier)

            Dim WorkFolder As New DirectoryInfo(dossierdest) 'creation du dossier temps
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            WorkFolder.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String
            dossiertemp = dossierdest & "\" & nomtravail & "\"
            Dim TempFolder As New DirectoryInfo(dossiertemp) 'caché
            TempFolder.Attributes = FileAttributes.Hidden
            Dim sortietemp As String
            sortietemp = dossiertemp & filename & ComboBox2.Text

            '########Definie le fichier de destination ########
            Dim target As String
            Dim name As String
            name = Path.GetFileNameWithoutExtension(filename)

            Dim basetemp As String
            basetemp = dossierdest & "\" & nomtravail & "\" & filename

            '########Definie la couleur SI elle existe########
            Dim P_color As String
            If Form2.color = Nothing Then
                P_color = "-pix_fmt yuv420p"
            Else
                P_color = Form2.color
            End If

            '########Definie l'ecart de temps########
            Dim startpos As String
            ' Start and length are each written as h:m:s.ms. For example, start parts 00,01,30,200
            ' and length parts 00,00,10,0 give " -ss 00:01:30.200 -t 00:00:10.0". A length without
            ' a full start is ignored. Because -ss is placed after -i, it seeks on the output
            ' side, decoding and dropping the skipped part.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                startpos = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                startpos = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
            Else
                startpos = Nothing
            End If

            '########Définie le scan entrelacé########
            Dim lace As String
            ' Without timecodes, yadif opens its own -vf chain. With all four timecode parts set,
            ' it is appended after a comma inside the quoted drawtext chain. Interlaced input with
            ' only some timecode parts set gets no deinterlacing.
            If entrelace = 1 And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then
                lace = " -vf yadif=0:" & tff & ":0"
            ElseIf entrelace = 1 And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                lace = ",yadif=0:" & tff & ":0"
            Else
                lace = Nothing
            End If

            '########Definie le ratio########
            Dim optiontaille As String
            Dim recadrage As String
            ' source = 1 keeps the input size: both the -s option and its value are cleared, so
            ' neither reaches the command.
            If Form2.source = 1 Then
                optiontaille = Nothing
                resol = Nothing
            Else
                optiontaille = " -s "
            End If

            '########Definie les timecodes########
            Dim timecode1 As String
            Dim timecode2 As String
            Dim timecode3 As String
            Dim timecode4 As String

            timecode1 = Form2.timecode1
            timecode2 = Form2.timecode2
            timecode3 = Form2.timecode3
            timecode4 = Form2.timecode4

            ' Shifts the burned timecode back by the trim start, with or without a length. At r=25
            ' one frame is 40 ms, so start4 in milliseconds becomes frames: 200 / 40 = 5.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(timecode1, timecode2, timecode3, timecode4)
            End If

            '########Definie le crop########

            If Form2.croped <> Nothing And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing And entrelace = 1 Then
                ' Crop joins whichever filter chain is open: after yadif's -vf when entrelace is
                ' 1, as its own -vf when entrelace is 0, or inside the drawtext chain when
                ' timecodes are burned. Its values fill crop's width, height and y, with x fixed
                ' at 0. Any other case, such as partial timecodes, drops the crop.
                recadrage = ",crop=" & cropheight & ":" & cropwidth & ":0:" & croppixels
            ElseIf Form2.croped <> Nothing And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing And entrelace = 0 Then
                recadrage = " -vf crop=" & cropheight & ":" & cropwidth & ":0:" & croppixels
            ElseIf Form2.croped <> Nothing And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                recadrage = ", crop=" & cropheight & ":" & cropwidth & ":0:" & croppixels
            Else
                recadrage = Nothing
            End If

            '########Definie l'espace entre le timecode et le bas########
            Dim Y As String
            ' Sets the vertical place of the burned timecode, where h is the frame height and lh
            ' the text line height. For h=1080 and lh=40, the cropped form gives (1080-40)/1.5 ≈
            ' 693, and the other form gives 1080-80 = 1000.
            If Form2.croped <> Nothing Then
                Y = "(h-lh)/1.5"
            Else
                Y = "h-(2*lh)"
            End If

            '########Lance l'encodage avec ou sans timecodes########
            Dim commande, commande2 As String

            ' Four outcomes, each with its own name suffix: _H.264_TC, _H.264_TC_2pass,
            ' _H.264_2pass and _H.264. The overwrite prompt in each branch behaves as in the fixed
            ' worker.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing And Form2.pass = Nothing Then
                '#######ecrase si le fichier existe deja#######
                target = dossierdest & "\" & name & "_H.264_TC" & ComboBox2.Text
                Dim dlg As DialogResult
                If File.Exists(target) Then
                    dlg = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & name & "_H.264_TC" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If dlg = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Exit Sub
                    ElseIf dlg = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' The chain runs drawtext, then crop, then yadif, all inside one quoted -vf value.
                ' r=25 sets the timecode's frame rate, and fontsize comes from tc.
                commande = " -threads 8 -i " & """" & fichier & """" & startpos & optiontaille & resol & " -acodec mp3 -b:a " & audiobit & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode='" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "': r=25: x=(w-tw)/2: y=" & Y & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" & recadrage & lace & """ -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
                commande2 = Nothing
            ElseIf Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing And Form2.pass <> Nothing Then
                '#######ecrase si le fichier existe deja#######
                target = dossierdest & "\" & name & "_H.264_TC_2pass" & ComboBox2.Text
                Dim dlg As DialogResult
                If File.Exists(target) Then
                    dlg = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & name & "_H.264_TC_2pass" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If dlg = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Exit Sub
                    ElseIf dlg = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' Both passes write the same temporary output. Pass 2 reads the statistics file
                ' pass 1 leaves in the working directory, so pass 1 must finish first, and only
                ' the second run's output is kept.
                commande = " -threads 8 -i " & """" & fichier & """" & startpos & optiontaille & resol & " -pass 1 -acodec mp3 -b:a " & audiobit & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode='" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "': r=25: x=(w-tw)/2: y=" & Y & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" & recadrage & lace & """ -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
                commande2 = " -threads 8 -i " & """" & fichier & """" & startpos & optiontaille & resol & " -pass 2 -acodec mp3 -b:a " & audiobit & "k -vf " & """" & "drawtext=fontfile=arial.ttf: timecode='" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "': r=25: x=(w-tw)/2: y=" & Y & ": fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" & recadrage & lace & """ -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
            ElseIf Form2.pass <> Nothing Then
                '#######ecrase si le fichier existe deja#######
                target = dossierdest & "\" & name & "_H.264_2pass" & ComboBox2.Text
                Dim dlg As DialogResult
                If File.Exists(target) Then
                    dlg = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & name & "_H.264_2pass" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If dlg = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Exit Sub
                    ElseIf dlg = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                ' In this chain lace comes before recadrage, so a " -vf yadif" and a ",crop" join
                ' into one chain, with yadif applied first.
                commande = " -threads 8 -i " & """" & fichier & """" & startpos & " -pass 1" & optiontaille & resol & lace & recadrage & " -acodec mp3 -b:a " & audiobit & "k -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
                commande2 = " -threads 8 -i " & """" & fichier & """" & startpos & " -pass 2" & optiontaille & resol & lace & recadrage & " -acodec mp3 -b:a " & audiobit & "k -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
            Else
                '#######ecrase si le fichier existe deja#######
                target = dossierdest & "\" & name & "_H.264" & ComboBox2.Text
                Dim dlg As DialogResult
                If File.Exists(target) Then
                    dlg = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & name & "_H.264" & ComboBox2.Text & " existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If dlg = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Exit Sub
                    ElseIf dlg = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If
                commande = " -threads 8 -i " & """" & fichier & """" & startpos & optiontaille & resol & lace & recadrage & " -acodec mp3 -b:a " & audiobit & "k -vcodec libx264 -b:v " & debit & "k " & P_color & " -y """ & basetemp & """" & ComboBox2.Text
                commande2 = Nothing
            End If
            Try
                point()
                boxencode.Text = "Fichier en cours : " & filename
                ' Uses the same test as the branch selection above, so commande2 is set whenever
                ' this path runs.
                If Form2.pass <> Nothing Then
                    objProcess.StartInfo.Arguments = commande
                    start()
                    ' The label text is converted to a number, unless it shows the thousands form.
                    If IsNumeric(fencode.Text) Then fencode.Text = fencode.Text - 1
                    ' A cancel during pass 1 stops the batch before pass 2 starts.
                    If cancelled = True Then 'au cas où il clique sur annuler
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                    objProcess.StartInfo.Arguments = commande2
                    start()
                Else
                    objProcess.StartInfo.Arguments = commande
                    start()
                End If

                If cancelled = True Then 'au cas où il clique sur annuler
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                ElseIf CheckBox2.Checked = True Then 'ouvre le dossier de l'ecrit si oui
                    Dim info As IO.FileInfo
                    info = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = info.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' sortietemp equals basetemp plus the extension in every branch, so the move finds
                ' the encoder's file whichever command ran.
                My.Computer.FileSystem.MoveFile(sortietemp, target, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' Same recovery as in the fixed worker: this file is dropped and the batch
                ' continues.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try
        Next
        ' Leaves cancelled True after any failure, even if a later prompt had cleared it.
        cancelled = cancelled Or echec
    End Sub
End Class
