' Two background jobs run ffmpeg-style argument strings over every path in ListBox1. The first
' re-encodes each video to an MJPEG .mov and can burn in a timecode, trim and deinterlace. The
' second grabs a single frame as a .jpg still. For each item, both pick the output folder, create
' a hidden working subfolder, build arguments from settings on Form2 and Form3, and ask before
' replacing an existing result. Both then run the process through start(), move the output out and
' delete the working folder. They share the cancelled flag with start() and with the completion
' handlers, which call termine() and set the final status text only when nothing was cancelled or
' failed.
Imports System.IO
Imports System.text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Security
Imports System.Media


Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form




    '---------- DEBUT JPEG ----------'

    Sub jpeg_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles jpeg.DoWork
        '---------------- [DECLARATIONS] ---------------
        Dim commandline As String


        ' echec starts False and is set only in the Catch, so a failing item does not stop the
        ' loop.
        Dim echec As Boolean
        For Each item As String In ListBox1.Items

            ' This lets the worker thread read and write controls such as dest and boxencode; the
            ' setting is global, not per item.
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            '---------------- [DESTINATION] ----------------
            Dim dossierdest As String
            Dim sortietemp As String

            ' With CheckBox3 checked, every output goes to the folder typed in dest; otherwise
            ' each item uses its own folder, which is also shown in dest.
            If CheckBox3.Checked Then
                dossierdest = Me.dest.Text
            Else
                dossierdest = System.IO.Path.GetDirectoryName(item)
                dest.Text = dossierdest
            End If

            '---------------- [TIMECODE] ---------------

            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then

            ' And binds tighter than Or, so this block runs when all four timecode parts are set,
            ' or when croped is set. data() then runs objdata with only "-i" on the item.
            Dim commandedata As String
            commandedata = "-i """ + item + """"

            objdata.StartInfo.Arguments = commandedata
            data()

            End If

            '---------------- [NOM DU FICHIER ET EXTENSION] ----------------
            Dim nomfichier As String
            nomfichier = System.IO.Path.GetFileName(item)

            '---------------- [CREATION DOSSIER TEMP] ----------------
            Dim dir As New System.IO.DirectoryInfo(dossierdest)
            ' The working folder takes a name that no folder holds yet.
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            ' Creating the folder before anything else guarantees that the cleanup calls below
            ' always have a folder to delete.
            dir.CreateSubdirectory(nomtravail)


            Dim temPath As String
            Dim basetemp As String
            temPath = dossierdest + "\" + nomtravail + "\"
            Dim infotemp As New System.IO.DirectoryInfo(temPath)
            ' Setting Attributes replaces them, leaving the working folder marked only as Hidden.
            infotemp.Attributes = System.IO.FileAttributes.Hidden

            ' This path must match where the command writes (basetemp + ".mov"). For example,
            ' "clip.avi" is written as "temp\clip.avi.mov" and later moved to "clip_QT_JPEG.mov".
            sortietemp = temPath + nomfichier + ".mov"

            '------ [NETTOYAGE NOM] ------'
            Dim nomsansext As String
            nomsansext = System.IO.Path.GetFileNameWithoutExtension(nomfichier)
            basetemp = dossierdest + "\" + nomtravail + "\" + nomfichier

            Dim decoupe As String

            ' Example: start 00,01,30,5 and length 00,00,10,0 give " -ss 00:01:30.5 -t
            ' 00:00:10.0". A length without a start gives no trim at all. Nothing concatenates as
            ' an empty string, so an unset decoupe drops out of the command.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + ""
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
            Else : decoupe = Nothing
            End If


            Dim timecode1 As String
            Dim timecode2 As String
            Dim timecode3 As String
            Dim timecode4 As String
            ' The copies, not Form2's fields, are what go into the drawtext filter. Form3.decale
            ' receives them only when a start point is set.
            timecode1 = Form2.timecode1
            timecode2 = Form2.timecode2
            timecode3 = Form2.timecode3
            timecode4 = Form2.timecode4

            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(timecode1, timecode2, timecode3, timecode4)
            End If

            Dim yadif As String
            ' Without a timecode, deinterlacing needs its own -vf option. With a full timecode, it
            ' is appended with a leading comma inside the drawtext filter, forming a chain.
            ' Example: tff "1" gives ",yadif=0:1:0". A partly set timecode gives no yadif at all.
            If entrelace = 1 And Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then
                yadif = " -vf yadif=0:" + tff + ":0"
            ElseIf entrelace = 1 And Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
                yadif = ",yadif=0:" + tff + ":0"
            Else : yadif = Nothing
            End If

            Dim taille As String
            Dim optiontaille As String
            taille = Form2.jpgpixels


            ' jpgsource = 1 keeps the source frame size by leaving both parts empty; otherwise the
            ' command gets " -s " followed by Form2.jpgpixels.
            If Form2.jpgsource = 1 Then
                optiontaille = Nothing
                taille = Nothing
            Else : optiontaille = " -s "
            End If


            Dim destfinale As String
            ' A burned-in timecode adds the _TC suffix, so "clip.avi" ends up as
            ' "clip_QT_JPEG_TC.mov".
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then

                destfinale = dossierdest + "\" + nomsansext + "_QT_JPEG_TC.mov"
                If System.IO.File.Exists(destfinale) Then
                    Dim result As DialogResult

                    result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsansext + "_QT_JPEG_TC.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                    ' Return leaves DoWork, so answering No ends the whole batch, not just this
                    ' item. Answering Yes clears any cancelled state left by earlier items.
                    If result = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Return
                    ElseIf result = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If

                ' The text is centred horizontally, sits two line heights above the bottom and
                ' counts at 25 frames per second. It uses font size tc on a semi-transparent black
                ' box. The colons are escaped with a backslash because a bare colon separates
                ' drawtext options.
                commandline = " -threads 8 -i """ + item + """" + decoupe + optiontaille + taille + " -vcodec mjpeg -vf ""drawtext=fontfile=arial.ttf: timecode='" + timecode1 + "\:" + timecode2 + "\:" + timecode3 + "\:" + timecode4 + "': r=25: x=(w-tw)/2: y=h-(2*lh): fontcolor=white: fontsize=" + tc + ": box=1: boxcolor=0x00000099" + yadif + """ -y """ + basetemp + """.mov"

            Else

                destfinale = dossierdest + "\" + nomsansext + "_QT_JPEG.mov"
                If System.IO.File.Exists(destfinale) Then
                    Dim result As DialogResult

                    result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsansext + "_QT_JPEG.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                    If result = DialogResult.No Then
                        My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        cancelled = True
                        Return
                    ElseIf result = DialogResult.Yes Then
                        cancelled = False
                    End If
                End If

                ' Argument order is input, optional trim, optional size, optional standalone
                ' deinterlace filter, codec, then the forced-overwrite output.
                commandline = " -threads 8 -i """ + item + """" + decoupe + optiontaille + taille + yadif + " -vcodec mjpeg -y """ + basetemp + """.mov"

            End If

            Try : point()

                boxencode.Text = "En cours d'encodage : " + nomfichier

                objProcess.StartInfo.Arguments = commandline
                ' cancelled is read right after start() returns; when set, the working folder is
                ' removed and the batch stops.
                start()
                If cancelled Then
                    My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return
                End If

                ' Explorateur.ouvrir opens that folder. This is the source folder, not
                ' dossierdest.
                If CheckBox2.Checked Then
                    Dim Files As FileInfo = My.Computer.FileSystem.GetFileInfo(item)

                    ' item is reassigned here, but sortietemp and destfinale were built from it
                    ' earlier, so the move below is not affected.
                    item = Files.DirectoryName

                    Explorateur.ouvrir(item)
                End If

                ' Overwrite is True because any existing destfinale was already approved for
                ' replacement at the prompt.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                ' Deleting the folder after the move leaves nothing behind for this item.
                My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' An error cleans up and reports, but the loop still moves on to the next item.
                ' cancelled is set once the loop has ended, which hides the completion message.
                My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try

        Next
        cancelled = cancelled Or echec
    End Sub

    Sub jpeg_RunWorkerCompleted(ByVal sender As Object, _
       ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles jpeg.RunWorkerCompleted
        ' An exception that escapes DoWork counts as a cancellation, so the success text is
        ' suppressed.
        If e.Error IsNot Nothing Then cancelled = True
        ' termine() runs on every outcome, before the status text is decided.
        termine()

        ' The status text is also checked, so an earlier "Encodage annulé" message is not replaced
        ' by the success text.
        If Not cancelled And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Encodage en QT JPEG terminé !"
        End If
    End Sub

    '---------- FIN JPEG ----------'

    '---------- DEBUT Vignettes ----------'

    Sub Vignettes_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Vignettes.DoWork
        '---------------- [DECLARATIONS] ---------------
        Dim commande As String
        Dim echec As Boolean
        For Each item As String In ListBox1.Items

            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            Dim taille As String
            ' Form2.taille always goes to -s, so the still is always resized, unlike the jpgsource
            ' choice in the JPEG job.
            taille = Form2.taille

            '---------------- [DESTINATION] ----------------
            Dim dossierdest As String


            If CheckBox3.Checked Then
                dossierdest = Me.dest.Text
            Else
                dossierdest = System.IO.Path.GetDirectoryName(item)
                dest.Text = dossierdest
            End If
            '---------------- [NOM DU FICHIER ET EXTENSION] ----------------
            Dim nomfichier As String
            nomfichier = System.IO.Path.GetFileName(item)

            '---------------- [CREATION DOSSIER TEMP] ----------------
            Dim dir As New System.IO.DirectoryInfo(dossierdest)
            Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
            dir.CreateSubdirectory(nomtravail)

            Dim temPath As String
            Dim basetemp As String
            temPath = dossierdest + "\" + nomtravail + "\"
            Dim infotemp As New System.IO.DirectoryInfo(temPath)
            infotemp.Attributes = System.IO.FileAttributes.Hidden

            Dim sortietemp As String
            ' The command writes to basetemp + ".jpg", so "clip.avi" becomes "temp\clip.avi.jpg"
            ' and is later moved to "clip.jpg".
            sortietemp = temPath + nomfichier + ".jpg"

            '------ [NETTOYAGE NOM] ------'

            Dim nomsansext As String
            nomsansext = System.IO.Path.GetFileNameWithoutExtension(nomfichier)

            '------ [DESTINATION FICHIER PAR NOM] ------'

            Dim destfinale As String

            ' No suffix is added, so an existing "clip.jpg" beside the video is replaced after the
            ' prompt.
            destfinale = dossierdest + "\" + nomsansext + ".jpg"

            basetemp = dossierdest + "\" + nomtravail + "\" + nomfichier

            '------ [DECOUPE/LONGUEUR] ------'

            Dim decoupe As String

            ' Only a start point is used here; with one frame taken, a length has no effect, so
            ' none is read.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                decoupe = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
            Else : decoupe = Nothing
            End If

            If System.IO.File.Exists(destfinale) Then
                Dim result As DialogResult

                result = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " + nomsansext + ".jpg existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)

                ' As in the JPEG job, No ends the whole batch through Return.
                If result = DialogResult.No Then
                    My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Return
                ElseIf result = DialogResult.Yes Then
                    cancelled = False
                End If
            End If

            '------ [LIGNE DE COMMANDE] ------'

            commande = " -threads 8 -i """ + item + """" + decoupe + " -vcodec mjpeg -vframes 1 -an -f rawvideo -s " + taille + " -y """ + basetemp + """.jpg"

            ' The command takes one frame (-vframes 1), drops audio (-an) and writes the MJPEG
            ' frame as raw data, which yields a plain JPEG file.
            Try : point()

                boxencode.Text = "Fichier en cours : " + nomfichier

                objProcess.StartInfo.Arguments = commande
                start()
                ' This matches the JPEG job: a cancellation during start() removes the working
                ' folder and stops the loop.
                If cancelled Then
                    My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Return
                End If

                If CheckBox2.Checked Then
                    Dim Files As FileInfo = My.Computer.FileSystem.GetFileInfo(item)

                    item = Files.DirectoryName

                    Explorateur.ouvrir(item)

                End If

                ' Overwrite is True because any existing destfinale was already approved at the
                ' prompt.
                My.Computer.FileSystem.MoveFile(sortietemp, destfinale, True)

                My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

            Catch
                ' A failure cleans up and reports, then the loop continues with the next item.
                My.Computer.FileSystem.DeleteDirectory(temPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                echec = True
            End Try
        Next
        ' The failure flag is folded in only after all items are done, so the completion message
        ' is hidden if any item failed.
        cancelled = cancelled Or echec
    End Sub

    Sub Vignettes_RunWorkerCompleted(ByVal sender As Object, _
       ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles Vignettes.RunWorkerCompleted
        ' An exception escaping DoWork is treated like a cancellation.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The success message appears only when nothing cancelled or failed and no cancellation
        ' text is already shown.
        If Not cancelled And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Création d'image vidéo terminé !"
        End If

    End Sub

    '---------- FIN Vignettes ----------'

End Class
