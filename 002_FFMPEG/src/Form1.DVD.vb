' Runs the DVD job of the dvd BackgroundWorker over the paths in ListBox1 and reports the outcome
' when the worker completes. If the list holds a VIDEO_TS.IFO, that folder is burned as it stands
' and the job ends. Otherwise each file gets a hidden work folder, a two-pass PAL DVD encode
' through objProcess and a dvdauthor run driven by a filled-in copy of dvdauthor/dvd.xml. The
' authored folder is then either burned through objburn or moved to a path the user picks. The
' steps share form state: cancelled is read after each external run and makes the job delete the
' work folder and stop, check drives the disc-wait loops, and disk is handed to the burner as the
' device.
Imports System.IO
Imports System.ComponentModel
Imports System
Imports System.Diagnostics

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

#Region "Traitement d'image"

#Region "Save DVD"

#Region "Save Dolby Digital"

    ''' <summary>
    ''' Runs on the worker thread. Every Exit Sub ends the whole batch, not just the current file,
    ''' and later list items are then left unprocessed.
    ''' </summary>
    Private Sub dvd_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles dvd.DoWork

        ' The first pass only looks for an already authored disc. The first item named
        ' VIDEO_TS.IFO is burned and the sub returns, so the encoding pass below never runs for
        ' that list.
        For Each fichier As String In ListBox1.Items

            ' Lets this worker thread set boxencode, cancel and the other controls directly
            ' instead of getting a cross-thread exception; the property is shared by all controls.
            Control.CheckForIllegalCrossThreadCalls = False


            If Path.GetFileName(fichier) = "VIDEO_TS.IFO" Then
                'systeme arrêt
                cancel.Enabled = False
                boxencode.Text = "Vérification du disque"
                device()

                ' Repeats closes then checkdisk for as long as check is True afterwards; cancelled
                ' is not read in this loop, so only checkdisk can end the wait.
                Do
                    closes()
                    checkdisk()
                Loop While check

                Dim directory As String = Path.GetDirectoryName(fichier)
                Dim parties() As String = directory.Split(Path.DirectorySeparatorChar)
                ' The disc label is the folder above VIDEO_TS, e.g.
                ' D:\Films\Vacances\VIDEO_TS\VIDEO_TS.IFO splits into D:, Films, Vacances,
                ' VIDEO_TS and index 4-2=2 gives Vacances.
                Dim nomdisque As String = parties(parties.Length - 2)

                'burn
                objburn.StartInfo.Arguments = "--burn-video -speed:4 -device:" + disk + " -name:""" + nomdisque + """ -folder[\]:""" + Path.GetDirectoryName(fichier) + """"
                ' Cancel stays disabled during this burn, and no cancelled check follows it.
                burndvd()

                'terminer

                Dim reponse As DialogResult
                ' Offers any number of extra copies: each Yes waits for a new disc and burns the
                ' same folder with the same arguments, and the loop ends only on No.
                Do
                    reponse = MessageBox.Show("Voulez-vous faire une nouvelle copie ?", "DVD terminé", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If reponse = DialogResult.Yes Then
                        MessageBox.Show("Insérez un nouveau DVD", "Nouvelle copie", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        boxencode.ForeColor = Color.DarkGray
                        boxencode.Text = "Vérification du disque"

                        Do
                            closes()
                            checkdisk()
                        Loop While check

                        objburn.StartInfo.Arguments = "--burn-video -speed:4 -device:" + disk + " -name:""" + nomdisque + """ -folder[\]:""" + Path.GetDirectoryName(fichier) + """"
                        burndvd()

                    End If
                Loop While reponse <> DialogResult.No


                Exit Sub
            End If
        Next
        ' Encoding pass, reached only when no item is a VIDEO_TS.IFO; each item is handled in full
        ' (encode, author, burn or save) before the next.
        For Each fichier As String In ListBox1.Items

            Control.CheckForIllegalCrossThreadCalls = False

            ' And binds tighter than Or, so data() runs when all four timecode parts are set, or
            ' when croped is set on its own. In VB string comparison, Nothing and an empty string
            ' count as equal.
            If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Or Form2.croped <> Nothing Then
                Dim commandedata As String = "-i """ + fichier + """"
                objdata.StartInfo.Arguments = commandedata
                data()
            End If


            Dim fichierdossier As String = Path.GetDirectoryName(fichier)
            Dim fichiernom As String = Path.GetFileName(fichier)
            Dim nomsansext As String = Path.GetFileNameWithoutExtension(fichier)
            Dim chemin As New DirectoryInfo(fichierdossier)

            ' The work folder sits next to the source file, so the source folder must be writable;
            ' its name comes from Explorateur.nomtemp.
            Dim nomtravail As String = Explorateur.nomtemp(fichierdossier)
            chemin.CreateSubdirectory(nomtravail)
            Dim dossiertemp As String = fichierdossier + "\" + nomtravail + "\"
            Dim cheminhidden As New DirectoryInfo(dossiertemp)
            ' Assigning the attribute replaces the folder's attribute set with Hidden rather than
            ' adding to it.
            cheminhidden.Attributes = FileAttributes.Hidden

            ' This must equal basetemp plus ".mpg", the file both passes write. For example,
            ' C:\v\clip.avi gives C:\v\temp\clip.avi.mpg. The dvd.xml template receives this path.
            Dim dvdoutput As String = dossiertemp + fichiernom + ".mpg"

            Dim basetemp As String = fichierdossier + "\" + nomtravail + "\" + fichiernom
            ' These locals, not Form2's fields, are what decale receives and what the drawtext
            ' filter later draws; the branch choice below still reads Form2's fields.
            Dim time1 As String = Form2.timecode1
            Dim time2 As String = Form2.timecode2
            Dim time3 As String = Form2.timecode3
            Dim time4 As String = Form2.timecode4

            ' The shift applies whenever a start is set, with or without a length.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
                Form3.decale(time1, time2, time3, time4)
            End If


            Dim decouper, positiony As String

            ' Start and length are joined as H:M:S.f, e.g. start 00,01,30,5 and length 00,00,10,0
            ' give " -ss 00:01:30.5 -t 00:00:10.0". Both sit after -i, so ffmpeg applies them as
            ' output options.
            If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
                decouper = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + " -t " + Form3.length1 + ":" + Form3.length2 + ":" + Form3.length3 + "." + Form3.length4 + ""
            ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then

                decouper = " -ss " + Form3.start1 + ":" + Form3.start2 + ":" + Form3.start3 + "." + Form3.start4 + ""
            Else
                ' Concatenating Nothing into the commands adds no text, so with no start set the
                ' whole file is encoded.
                decouper = Nothing
            End If
            ' drawtext expression: frame height minus two line heights, which puts the timecode
            ' near the bottom edge; x=(w-tw)/2 below centres it.
            positiony = "h-(2*lh)"

            Dim graver As DialogResult
                ' The dialog offers only Yes and No, so exactly one of the two branches below runs
                ' for each file.
                graver = MessageBox.Show("Voulez-vous graver sur DVD ?", "Encodage DVD", MessageBoxButtons.YesNo, MessageBoxIcon.Information)



            If graver = DialogResult.Yes Then

                'système arrêt

                boxencode.Text = "Vérification du disque"

                ' device() is called once per file, before waiting for a disc.
                device()

                Do
                    closes()
                    checkdisk()
                    ' Unlike the VIDEO_TS path, this wait honours cancelled: the work folder is
                    ' removed and the batch stops.
                    If cancelled = True Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                Loop While check


                'encodage fichier temp

                Dim DVDcommand, DVDcommand2 As String

                'encodage playtime
                If Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then

                    'encodage framerate
                    DVDcommand = " -threads 8 -i """ + fichier + """" + decouper + " -pass 1 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y """ + basetemp + """.mpg"
                    ' Both passes write the same output file. The second pass uses the statistics
                    ' the first leaves behind, so they must run in this order.
                    DVDcommand2 = " -threads 8 -i """ + fichier + """" + decouper + " -pass 2 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y """ + basetemp + """.mpg"
                Else
                    'encodage framerate
                    DVDcommand = " -threads 8 -i """ + fichier + """" + decouper + " -pass 1 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 " + "-vf ""drawtext=fontfile=arial.ttf: timecode='" + time1 + "\:" + time2 + "\:" + time3 + "\:" + time4 + _
                        "': r=25: x=(w-tw)/2: y=" + positiony + ": fontcolor=white: fontsize=" + tc + ": box=1: boxcolor=0x00000099" + """" + _
                        " -y """ + basetemp + """.mpg"
                    ' Colons inside the timecode are escaped as \: so the filter parser does not
                    ' read them as option separators; r=25 matches the 25 fps of the pal-dvd
                    ' target.
                    DVDcommand2 = " -threads 8 -i """ + fichier + """" + decouper + " -pass 2 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 " + "-vf ""drawtext=fontfile=arial.ttf:" +
                            " timecode='" + time1 + "\:" + time2 + "\:" + time3 + "\:" + time4 + "': r=25: x=(w-tw)/2: y=" + positiony + ": fontcolor=white: fontsize=" + tc + _
                            ": box=1: boxcolor=0x00000099" + """" + _
                        " -y """ + basetemp + """.mpg"

                End If


                ' Any exception from point() or either pass lands in the Catch below instead of
                ' reaching RunWorkerCompleted as e.Error.
                Try
                    point()

                    boxencode.Text = "Fichier en cours : " + fichiernom
                    objProcess.StartInfo.Arguments = DVDcommand
                    start()
                    If cancelled = True Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                    ' Pass 2 starts only if pass 1 ended without setting cancelled.
                    objProcess.StartInfo.Arguments = DVDcommand2
                    start()
                    If cancelled = True Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                Catch
                    ' On failure the work folder is removed and cancelled is set, so the
                    ' completion handler does not show the success text.
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    cancelled = True
                    Exit Sub
                End Try

                'encodagedvd
                tempsrestant.Visible = False
                boxencode.Text = "Préparation des fichiers pour la gravure"

                ' Builds the dvdauthor project in the work folder from the template, which is
                ' opened relative to the current directory.
                Dim projetxml As New IO.StreamWriter(dossiertemp + "dvd.xml")
                Using sr As New IO.StreamReader("dvdauthor/dvd.xml")
                    Dim text As String
                    text = sr.ReadToEnd
                    ' Every occurrence of the text "path" in the template becomes the encoded
                    ' MPEG's full path, so the template may contain that word only where the path
                    ' belongs.
                    projetxml.WriteLine(text.Replace("path", dvdoutput))
                    sr.Close()
                    projetxml.Close()
                End Using

                ' dvdauthor writes the disc structure under the work folder's dvd subfolder; the
                ' burn and the final move both read from there.
                objdvd.StartInfo.Arguments = "-x """ + dossiertemp + "dvd.xml"" -o """ + dossiertemp + "dvd/"""
                dvdauthor()

                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If


                ' From here on the burn cannot be cancelled from the form, and no cancelled check
                ' follows it.
                cancel.Enabled = False
                'gravure

                objburn.StartInfo.Arguments = "--burn-video -speed:4 -device:" + disk + " -name:""" + nomsansext + """ -folder[\]:""" + dossiertemp + "dvd\VIDEO_TS"""
                ' The burn points at the VIDEO_TS folder that dvdauthor produced and uses the
                ' source name without extension as the disc label.
                burndvd()

                'terminer

                Dim reponse2 As DialogResult
                ' Same extra-copy loop as the VIDEO_TS path, reusing the authored folder, which
                ' stays in place until the keep question below.
                Do
                    reponse2 = MessageBox.Show("Voulez-vous faire une nouvelle copie ?", "DVD terminé", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If reponse2 = DialogResult.Yes Then
                        MessageBox.Show("Insérez un nouveau DVD", "Nouvelle copie", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        boxencode.ForeColor = Color.DarkGray
                        boxencode.Text = "Vérification du disque"

                        Do
                            closes()
                            checkdisk()
                        Loop While check

                        objburn.StartInfo.Arguments = "--burn-video -speed:4 -device:" + disk + " -name:""" + nomsansext + """ -folder[\]:""" + dossiertemp + "dvd\VIDEO_TS"""
                        burndvd()

                    End If
                Loop While reponse2 <> DialogResult.No


                Dim gardedvd As DialogResult




                ' Only Yes keeps the authored files; any other answer removes the whole work
                ' folder.
                gardedvd = MessageBox.Show("Voulez-vous conserver le Fichier ?", "Gravure terminée", MessageBoxButtons.YesNo, MessageBoxIcon.Information)

                If gardedvd = DialogResult.Yes Then

                    Dim savedialogdvd As New SaveFileDialog()

                    savedialogdvd.RestoreDirectory = True
                    savedialogdvd.ShowHelp = True
                    savedialogdvd.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                    savedialogdvd.Title = "Sauvegarde fichier"
                    savedialogdvd.Filter = "Tous les fichiers|*.*"


                    Dim chemindvd As String


                    ' The dialog is opened through Invoke so it runs on the UI thread, while this
                    ' method runs on the worker thread.
                    If Me.Invoke(Function() savedialogdvd.ShowDialog()) = DialogResult.OK Then

                        ' The authored dvd folder is moved to the chosen path, overwriting
                        ' clashing files, and the work folder is then deleted.
                        chemindvd = savedialogdvd.FileName

                        'final
                        My.Computer.FileSystem.MoveDirectory(dossiertemp + "dvd", chemindvd, True)

                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                    Else
                        ' Closing the dialog here discards the output but leaves cancelled unset,
                        ' so the batch goes on with the next file.
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    End If
                ElseIf gardedvd = DialogResult.No Then

                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

                End If


            ElseIf graver = DialogResult.No Then

                ' Without burning, the destination is asked for before encoding, so a refusal
                ' costs no encode time.
                Dim savedialog As New SaveFileDialog()

                savedialog.RestoreDirectory = True
                savedialog.ShowHelp = True
                savedialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                savedialog.Title = "Sauvegarde fichier"
                savedialog.Filter = "Tous les fichiers|*.*"


                Dim cheminfinal As String


                If Me.Invoke(Function() savedialog.ShowDialog()) = DialogResult.OK Then

                    cheminfinal = savedialog.FileName

                    'final
                Else
                    ' Refusing a destination deletes the still-empty work folder and stops the
                    ' whole batch as cancelled.
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    cancelled = True
                    Exit Sub
                End If

                ' Same command pair as in the burn branch, built from the same decouper, timecodes
                ' and basetemp.
                Dim DVDcommand, DVDcommand2 As String

                'encodage playtime
                If Form2.timecode1 = Nothing And Form2.timecode2 = Nothing And Form2.timecode3 = Nothing And Form2.timecode4 = Nothing Then

                    'encodage framerate
                    DVDcommand = " -threads 8 -i """ + fichier + """" + decouper + " -pass 1 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y """ + basetemp + """.mpg"
                    DVDcommand2 = " -threads 8 -i """ + fichier + """" + decouper + " -pass 2 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 -y """ + basetemp + """.mpg"
                Else
                    'encodage framerate
                    DVDcommand = " -threads 8 -i """ + fichier + """" + decouper + " -pass 1 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 " + "-vf ""drawtext=fontfile=arial.ttf: timecode='" + time1 + "\:" + time2 + "\:" + time3 + "\:" + time4 + _
                        "': r=25: x=(w-tw)/2: y=" + positiony + ": fontcolor=white: fontsize=" + tc + ": box=1: boxcolor=0x00000099" + """" + _
                        " -y """ + basetemp + """.mpg"
                    DVDcommand2 = " -threads 8 -i """ + fichier + """" + decouper + " -pass 2 -aspect 16:9 -target pal-dvd -flags +ildct -top 1 " + "-vf ""drawtext=fontfile=arial.ttf:" +
                            " timecode='" + time1 + "\:" + time2 + "\:" + time3 + "\:" + time4 + "': r=25: x=(w-tw)/2: y=" + positiony + ": fontcolor=white: fontsize=" + tc + _
                            ": box=1: boxcolor=0x00000099" + """" + _
                        " -y """ + basetemp + """.mpg"

                End If


                ' Same failure handling as the burn branch: cleanup, error message, cancelled set
                ' and the batch stops.
                Try

                    point()

                    boxencode.Text = "Fichier en cours : " + fichiernom
                    objProcess.StartInfo.Arguments = DVDcommand
                    start()
                    If cancelled = True Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                    objProcess.StartInfo.Arguments = DVDcommand2
                    start()
                    If cancelled = True Then
                        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Exit Sub
                    End If
                Catch
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    cancelled = True
                    Exit Sub
                End Try

                'encodagedvd
                boxencode.Text = "Création des fichiers au format DVD"

                ' Same template fill as the burn branch; dvdoutput must match the file the two
                ' passes wrote.
                Dim projetxml As New IO.StreamWriter(dossiertemp + "dvd.xml")
                Using sr As New IO.StreamReader("dvdauthor/dvd.xml")
                    Dim text As String
                    text = sr.ReadToEnd
                    projetxml.WriteLine(text.Replace("path", dvdoutput))
                    sr.Close()
                    projetxml.Close()
                End Using

                objdvd.StartInfo.Arguments = "-x """ + dossiertemp + "dvd.xml"" -o """ + dossiertemp + "dvd/"""
                dvdauthor()


                ' The encoded-file counter grows only while its text parses as a number, e.g. "3"
                ' becomes 4; it is bumped before the cancelled check below.
                If IsNumeric(fencode.Text) Then fencode.Text += 1


                If cancelled = True Then
                    My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Exit Sub
                End If

                ' Overwrites clashing files at the chosen path with the authored folder, then
                ' removes the work folder, including the intermediate MPEG.
                My.Computer.FileSystem.MoveDirectory(dossiertemp + "dvd", cheminfinal, True)
                My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

            End If


        Next fichier
    End Sub

    ''' <summary>
    ''' Runs after DoWork returns or throws; an exception escaping DoWork shows up here as e.Error.
    ''' </summary>
    Private Sub dvd_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles dvd.RunWorkerCompleted
        ' A thrown error is treated like a cancellation, so the success text below is not shown.
        If e.Error IsNot Nothing Then cancelled = True
        termine()
        ' The success text is skipped both when cancelled is set and when the status already reads
        ' "Encodage annulé".
        If cancelled = False And boxencode.Text <> "Encodage annulé" Then
            boxencode.Text = "Création DVD terminé !"
        End If
    End Sub
#End Region

#End Region

#End Region

#Region "Déclarations"



#End Region

End Class
