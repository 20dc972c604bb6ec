' Three BackgroundWorker handlers convert every path in ListBox1 to a .mov file with ffmpeg
' options: DNxHD at 185 Mb/s, ProRes profile 3, or ProRes profile 2. For each file, a worker picks
' the output folder and creates a hidden working subfolder there. It builds optional -ss/-t trim
' options from the Form3 fields and asks before replacing an existing result. It then sets
' objProcess's arguments, calls start(), moves the finished file out to its final name and deletes
' the subfolder. The shared cancelled flag is set by the overwrite prompt, by the encode step and
' by failures, and each completion handler reads it after termine() to decide whether to show the
' success text. Only the DNxHD worker first runs framedata to fill entrelace and tff for its
' interlace options.
Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.WindowsAPICodePack.Dialogs

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form


    ''' <summary>
    ''' Encodes each listed file with dnxhd at 185M in yuv422p10 with 16-bit PCM audio, giving
    ''' &lt;name&gt;_DNxHD_185_X.mov. Every Return below leaves the whole handler, so files after
    ''' the current one in the list are not processed.
    ''' </summary>
    Private Sub DNxHD185X_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DNxHD185X.DoWork

        ' Set only in the Catch and merged into cancelled after the loop, so one failed file does
        ' not stop later files but still suppresses the final success text.
        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items
            Dim commande As String
            Dim commandframe As String
            Dim repertoirefinal As String
            Dim nomfichier As String
            Dim destination_fichier As String
            Dim nomsanssuffixe As String
            Dim basetemp As String
            Dim destination_fichiertemp As String
            Dim decoupe As String
            Dim entrelacement As String
            Dim rate As String


            ' This is a Shared Control setting. Turning it off lets this worker thread read the
            ' check boxes and list and write dest.Text and boxencode.Text directly.
            Form1.CheckForIllegalCrossThreadCalls = False

            'On récupère les images du clip sélectionné
            commandframe = "-i " + Chr(34) + fichier + Chr(34) + " -show_frames"
            ' Chr(34) puts double quotes around the path, so a path with spaces stays a single
            ' argument; -show_frames asks for per-frame data.
            objframe.StartInfo.Arguments = commandframe
            ' RunWorkerAsync throws if framedata is still busy, so the wait below lets the probe
            ' of one file finish before the next loop pass.
            entrelace = Nothing
            ' Both values are cleared before each probe, so the interlace decision below reflects
            ' this file rather than the previous one.
            tff = Nothing
            framedata.RunWorkerAsync()

            ' Blocks this worker, polling every 100 ms, until framedata has set entrelace and tff
            ' and ended. The interlace flags below depend on them.
            If entrelace = Nothing Then
                Do
                    Thread.Sleep(100)
                Loop While framedata.IsBusy
            End If

            ' With CheckBox3 checked, output goes to the typed dest.Text. Otherwise it goes next
            ' to the source (C:\clips\a.mxf gives C:\clips), and that folder is written back to
            ' dest.Text.
            If CheckBox3.Checked = True Then
                repertoirefinal = dest.Text
            Else
                repertoirefinal = Path.GetDirectoryName(fichier)
                dest.Text = repertoirefinal
            End If
            nomfichier = Path.GetFileName(fichier)

            Dim inforepertoire As New IO.DirectoryInfo(repertoirefinal)
            ' The working folder takes a name that no folder holds yet.
            Dim nomtravail As String = Explorateur.nomtemp(repertoirefinal)
            inforepertoire.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = repertoirefinal + "\" + nomtravail + "\"

            Dim myDir As New DirectoryInfo(dossiertemp)
            ' Assigning Hidden replaces the folder's attribute set rather than adding to it.
            myDir.Attributes = FileAttributes.Hidden

            ' This must equal basetemp + ".mov" from the encoder arguments, or MoveFile finds
            ' nothing. For C:\clips\a.mxf the temp output is C:\clips\temp\a.mxf.mov.
            destination_fichiertemp = dossiertemp + nomfichier + ".mov"
            nomsanssuffixe = Path.GetFileNameWithoutExtension(nomfichier)
            ' The final name drops the source extension and adds a suffix, so C:\clips\a.mxf gives
            ' C:\clips\a_DNxHD_185_X.mov.
            destination_fichier = repertoirefinal + "\" + nomsanssuffixe + "_DNxHD_185_X.mov"
            basetemp = repertoirefinal + "\" + nomtravail + "\" + nomfichier

            ' Trimming uses all eight Form3 parts, joined as start1:start2:start3.start4. For
            ' example, "00","01","30","5" with lengths "00","00","10","0" gives " -ss 00:01:30.5
            ' -t 00:00:10.0 ". With only the four start parts set, just -ss is used and the encode
            ' runs to the end. Otherwise a lone space still separates the input from the options
            ' that follow.
            If (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) And (Not Form3.length1 = Nothing) And (Not Form3.length2 = Nothing) And (Not Form3.length3 = Nothing) And (Not Form3.length4 = Nothing) Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + " "
            ElseIf (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " "
            Else
                decoupe = " "
            End If

            ' Any value in Form2.rate forces 25 fps; the value itself is never used. Nothing
            ' concatenates as an empty string.
            If Form2.rate <> Nothing Then
                rate = "-r 25 "
            Else
                rate = Nothing
            End If

            ' Only entrelace = 1 adds interlaced DCT flags, with tff appended after -top as the
            ' field order. Any other value leaves the option out.
            If entrelace = 1 Then
                entrelacement = "-flags +ildct -top " + tff + ""
            Else
                entrelacement = Nothing
            End If

            point()

            ' If the user answers No, the new work folder is removed, cancelled is set, and the
            ' whole list stops. Yes resets cancelled to False, clearing any earlier value.
            If IO.File.Exists(destination_fichier) Then
                Dim result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsanssuffixe + "_DNxHD_185_X.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Return
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' -y lets the encoder overwrite inside the work folder without asking. The closing
            ' quote falls before ".mov", and Windows argument parsing joins the quoted part and
            ' the suffix into one path that matches destination_fichiertemp.
            commande = " -threads 8 -i " + Chr(34) + fichier + Chr(34) + decoupe + rate + "-acodec pcm_s16le -vcodec dnxhd -b:v 185M " + entrelacement + " -pix_fmt yuv422p10 -y " + Chr(34) + basetemp + Chr(34) + ".mov"


            Try
                'On lance l'encodage
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande
                ' The checks of cancelled and the file move right after this call treat start() as
                ' having returned only once the encode is over.
                start()

                ' A cancelled encode discards its partial output together with the work folder and
                ' ends the whole list.
                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return
                End If

                ' CheckBox2 opens the source file's folder, which differs from the output folder
                ' when CheckBox3 is set. This happens before the move, so the final file is not
                ' there yet when the folder opens.
                If CheckBox2.Checked Then
                    Dim objFileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = objFileInfo.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' Overwrite is True because any existing file was already approved for replacement
                ' at the prompt.
                My.Computer.FileSystem.MoveFile(destination_fichiertemp, destination_fichier, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' Any failure removes the temp folder and marks the run as failed, so the completion
                ' handler shows no success. The loop then goes on to the next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        ' The flag stays True if it was already set, and also becomes True when any file failed.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' An exception that escaped DoWork arrives as e.Error and counts as cancelled. termine() runs
    ''' in every case, and the success text appears only if nothing was cancelled or failed and
    ''' boxencode does not already read "Encodage annulé".
    ''' </summary>
    Private Sub DNxHD185X_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DNxHD185X.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en DNxHD 185 X terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Follows the same per-file flow as DNxHD185X but skips the frame probe, the 25 fps option and
    ''' the interlace options. It encodes ProRes profile 3 with 24-bit PCM audio into
    ''' &lt;name&gt;_ProRes_422_HQ.mov, and point() runs inside the Try.
    ''' </summary>
    Private Sub proreshq_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles proreshq.DoWork

        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items
            Dim commande As String
            Dim repertoirefinal As String
            Dim nomfichier As String
            Dim destination_fichier As String
            Dim nomsanssuffixe As String
            Dim basetemp As String
            Dim destination_fichiertemp As String
            Dim decoupe As String

            Form1.CheckForIllegalCrossThreadCalls = False

            If CheckBox3.Checked = True Then
                repertoirefinal = dest.Text
            Else
                repertoirefinal = Path.GetDirectoryName(fichier)
                dest.Text = repertoirefinal
            End If

            nomfichier = Path.GetFileName(fichier)

            Dim inforepertoire As New IO.DirectoryInfo(repertoirefinal)
            Dim nomtravail As String = Explorateur.nomtemp(repertoirefinal)
            inforepertoire.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = repertoirefinal + "\" + nomtravail + "\"

            Dim myDir As New DirectoryInfo(dossiertemp)
            myDir.Attributes = FileAttributes.Hidden

            destination_fichiertemp = dossiertemp + nomfichier + ".mov"
            nomsanssuffixe = Path.GetFileNameWithoutExtension(nomfichier)
            destination_fichier = repertoirefinal + "\" + nomsanssuffixe + "_ProRes_422_HQ.mov"
            basetemp = repertoirefinal + "\" + nomtravail + "\" + nomfichier


            If (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) And (Not Form3.length1 = Nothing) And (Not Form3.length2 = Nothing) And (Not Form3.length3 = Nothing) And (Not Form3.length4 = Nothing) Then
                ' Unlike the DNxHD version there is no trailing space here, because the codec
                ' string that follows begins with one. When no trim is set, decoupe is Nothing and
                ' adds nothing.
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + ""
            ElseIf (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
            Else
                decoupe = Nothing
            End If

            If IO.File.Exists(destination_fichier) Then
                Dim result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsanssuffixe + "_ProRes_422_HQ.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Return
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' For C:\clips\a.mxf, the encoder writes the work copy as C:\clips\<work
            ' folder>\a.mxf.mov, which is later moved to C:\clips\a_ProRes_422_HQ.mov.
            commande = " -threads 8 -i " + Chr(34) + fichier + Chr(34) + decoupe + " -vcodec prores -profile:v 3 -acodec pcm_s24le -y " + Chr(34) + basetemp + Chr(34) + ".mov"

            Try

                point()

                'On lance l'encodage
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande
                start()

                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return
                End If

                If CheckBox2.Checked Then
                    Dim objFileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = objFileInfo.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                ' The move and the folder deletion both sit inside the Try, so a failed move also
                ' lands in the Catch and marks the run as failed.
                My.Computer.FileSystem.MoveFile(destination_fichiertemp, destination_fichier, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' Any exception in the Try removes the work folder and records the failure, and
                ' the loop continues with the next file.
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Follows the same rules as the DNxHD completion handler, and shares its success text with the
    ''' profile 2 worker.
    ''' </summary>
    Private Sub proreshq_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles proreshq.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en Apple ProRes terminé !"
        End If
    End Sub

    ''' <summary>
    ''' Matches proreshq step for step except for -profile:v 2 and the _ProRes_422.mov suffix.
    ''' </summary>
    Private Sub prores_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles prores.DoWork

        Dim echec As Boolean
        For Each fichier As String In ListBox1.Items
            Dim commande As String
            Dim repertoirefinal As String
            Dim nomfichier As String
            Dim destination_fichier As String
            Dim nomsanssuffixe As String
            Dim basetemp As String
            Dim destination_fichiertemp As String
            Dim decoupe As String

            Form1.CheckForIllegalCrossThreadCalls = False

            If CheckBox3.Checked = True Then
                repertoirefinal = dest.Text
            Else
                repertoirefinal = Path.GetDirectoryName(fichier)
                dest.Text = repertoirefinal
            End If

            nomfichier = Path.GetFileName(fichier)

            Dim inforepertoire As New IO.DirectoryInfo(repertoirefinal)
            Dim nomtravail As String = Explorateur.nomtemp(repertoirefinal)
            inforepertoire.CreateSubdirectory(nomtravail)

            Dim dossiertemp As String = repertoirefinal + "\" + nomtravail + "\"

            Dim myDir As New DirectoryInfo(dossiertemp)
            myDir.Attributes = FileAttributes.Hidden

            destination_fichiertemp = dossiertemp + nomfichier + ".mov"
            nomsanssuffixe = Path.GetFileNameWithoutExtension(nomfichier)
            ' Here C:\clips\a.mxf gives C:\clips\a_ProRes_422.mov.
            destination_fichier = repertoirefinal + "\" + nomsanssuffixe + "_ProRes_422.mov"
            basetemp = repertoirefinal + "\" + nomtravail + "\" + nomfichier

            If (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) And (Not Form3.length1 = Nothing) And (Not Form3.length2 = Nothing) And (Not Form3.length3 = Nothing) And (Not Form3.length4 = Nothing) Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + ""
            ElseIf (Not Form3.start1 = Nothing) And (Not Form3.start2 = Nothing) And (Not Form3.start3 = Nothing) And (Not Form3.start4 = Nothing) Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
            Else
                decoupe = Nothing
            End If

            If IO.File.Exists(destination_fichier) Then
                Dim result As DialogResult = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsanssuffixe + "_ProRes_422.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Return
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            ' The trim text, when present, sits between the quoted input and the codec options;
            ' with no trim, the input is followed directly by " -vcodec".
            commande = " -threads 8 -i " + Chr(34) + fichier + Chr(34) + decoupe + " -vcodec prores -profile:v 2 -acodec pcm_s24le -y " + Chr(34) + basetemp + Chr(34) + ".mov"

            Try

                point()

                'On lance l'encodage
                boxencode.Text = "Fichier en cours : " & nomfichier

                objProcess.StartInfo.Arguments = commande
                start()

                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return
                End If

                If CheckBox2.Checked Then
                    Dim objFileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fichier)
                    fichier = objFileInfo.DirectoryName
                    Explorateur.ouvrir(fichier)
                End If

                My.Computer.FileSystem.MoveFile(destination_fichiertemp, destination_fichier, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        ' Folds any per-file failure into cancelled so the completion handler withholds the
        ' success text.
        cancelled = cancelled Or echec

    End Sub
    ''' <summary>
    ''' Shows the same success text as the profile 3 worker, so the message does not tell the two
    ''' ProRes profiles apart.
    ''' </summary>
    Private Sub prores_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles prores.RunWorkerCompleted
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en Apple ProRes terminé !"
        End If
    End Sub

End Class
