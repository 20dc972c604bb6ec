' Batch-converts every file listed in ListBox1 with ffmpeg-style command lines, using one
' BackgroundWorker per target format: ProRes 422 HQ, ProRes 422, DV PAL (with an optional
' burned-in timecode) and H.264. For each file, a DoWork handler picks the output folder, creates
' a hidden working folder inside it, builds the arguments (including an optional trim read from
' Form3), puts them on objProcess and calls start(). It then moves the result out of the working
' folder to its final name and deletes the working folder. The handlers share the cancelled flag,
' boxencode's text and objProcess, so the steps must run in that order. Each RunWorkerCompleted
' handler calls termine() and then shows a success message only when nothing was cancelled.
Partial Public Class Form1
  Inherits DevComponents.DotNetBar.Office2007Form

  ''' <summary>
  ''' Workers raise the DV and prores handlers below; mp3 has no handler in this file.
  ''' </summary>
  Friend WithEvents DV As System.ComponentModel.BackgroundWorker
  Friend WithEvents prores As System.ComponentModel.BackgroundWorker
  Friend WithEvents mp3 As System.ComponentModel.BackgroundWorker

  ''' <summary>
  ''' Process used only by DV_DoWork, which sets its arguments to "-i &lt;source&gt;" before calling
  ''' data() when Form2 holds a complete timecode.
  ''' </summary>
  Private objdata As New System.Diagnostics.Process
  ''' <summary>
  ''' Shared text placed as the drawtext fontsize in the DV timecode command, so it must hold a
  ''' value the filter accepts as a size.
  ''' </summary>
  Public Shared tc As String

#Region "encodage en proreshq"


  ''' <summary>
  ''' Encodes each listed file to ProRes with profile 3, which is ffmpeg's prores HQ profile, and
  ''' 24-bit PCM audio. Output is written in a per-file working folder and then moved to
  ''' &lt;name&gt;_ProRes_422_HQ.mov.
  ''' </summary>
  Private Sub proreshq_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles proreshq.DoWork

    Dim commande As String

    ' Each pass handles one file completely, from folder creation to the move, before the next
    ' file starts, so only one working folder exists at a time.
    For Each fichier As String In ListBox1.Items
      Control.CheckForIllegalCrossThreadCalls = False
      Dim dossierdest As String
      ' With CheckBox3 checked, every file goes to the folder typed in dest. Otherwise each file
      ' goes beside its source, and dest is updated to show that folder.
      If CheckBox3.Checked = True Then
        dossierdest = dest.Text
      Else
        dossierdest = System.IO.Path.GetDirectoryName(fichier)
        dest.Text = dossierdest
      End If

      ' Chemin d'accès au dossier
      Dim basetemp As String

      '' Nom de la vidéo source
      Dim nomfichier As String
      nomfichier = System.IO.Path.GetFileName(fichier)

      '' Création du dossier temporaire
      Dim infodest As System.IO.DirectoryInfo
      infodest = New System.IO.DirectoryInfo(dossierdest)
      ' The working folder takes a name that no folder holds yet, so a user's own temp folder is
      ' neither used nor deleted.
      Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
      infodest.CreateSubdirectory(nomtravail)

      Dim cacher As System.IO.DirectoryInfo
      Dim dossiertemp As String
      dossiertemp = dossierdest & "\" & nomtravail & "\"

      ' Dossier temporaire caché
      cacher = New System.IO.DirectoryInfo(dossiertemp)
      ' The working folder is hidden so the user doesn't see it while the encode is writing into
      ' it.
      cacher.Attributes = vbHidden

      ' Chemin d'accès au fichier temp
      Dim sortietemp As String
      sortietemp = dossiertemp & nomfichier & ".mov"

      Dim fichiersansext As String
      fichiersansext = System.IO.Path.GetFileNameWithoutExtension(fichier)

      ' Chemin d'accès au fichier final
      Dim nomfin As String
      ' For example, D:\rush\clip.avi gives D:\rush\clip_ProRes_422_HQ.mov. Only the extension is
      ' dropped, so names with several dots keep the earlier ones.
      nomfin = dossierdest & "\" & fichiersansext & "_ProRes_422_HQ.mov"

      basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier

      Dim decoupe As String

      ' A trim needs all four start parts. If the four length parts are also set, start1..4 =
      ' 00,01,30,00 with length1..4 = 00,00,10,00 gives " -ss 00:01:30.00 -t 00:00:10.00". Without
      ' the length, only -ss is added and the encode runs to the end. Without a full start, a set
      ' length is ignored.
      If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""

      ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
        ' Start-only trim: the output begins at the start time and keeps the rest of the source.
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
      Else
        decoupe = Nothing
      End If

      ' Vérification de l'existance des fichiers
      If System.IO.File.Exists(nomfin) Then
        ' The prompt is raised before any encoding, so refusing wastes no work.
        Dim getoverwrite As DialogResult
        getoverwrite = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichiersansext & "_ProRes_422_HQ.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If getoverwrite = Windows.Forms.DialogResult.No Then
          ' Exit Sub here stops the whole batch, not just this file; files later in ListBox1 are
          ' not processed. The working folder just created is removed first.
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          cancel.PerformClick()
          Exit Sub
        ElseIf getoverwrite = Windows.Forms.DialogResult.Yes Then
          ' Answering Yes clears cancelled, and MoveFile later replaces the existing file because
          ' its overwrite argument is True.
          cancelled = False
        End If
      End If


      ' The output path is dossierdest\temp\<source name> plus ".mov", which matches sortietemp.
      ' This match is what lets MoveFile find it. For example, D:\rush\clip.avi is written to
      ' D:\rush\temp\clip.avi.mov and then moved to D:\rush\clip_ProRes_422_HQ.mov.
      commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -vcodec prores -profile:v 3 -acodec pcm_s24le -y " & Chr(34) & basetemp & Chr(34) & ".mov"
      Try

        point()
        boxencode.Text = "Fichier en cours : " & nomfichier
        ' objProcess is shared by all four workers, so its arguments are replaced for each file
        ' just before start() is called.
        objProcess.StartInfo.Arguments = commande
        start()


        ' cancelled is read after start() returns. A cancel during the encode removes the working
        ' folder with whatever partial output it holds and ends the batch.
        If cancelled = True Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          Exit Sub
        End If


        ' This opens the source file's folder, not dossierdest, and it does so before the move.
        ' fichier is reassigned only for the rest of this pass.
        If CheckBox2.Checked = True Then
          Dim inputdir As System.IO.FileInfo
          inputdir = My.Computer.FileSystem.GetFileInfo(fichier)
          fichier = inputdir.DirectoryName
          Explorateur.ouvrir(fichier)
        End If


        ' The temporary output is moved only after a run that was not cancelled, so a file with
        ' the final name is never a partial encode from a cancelled run.
        My.Computer.FileSystem.MoveFile(sortietemp, nomfin, True)
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

      Catch
        ' Any exception inside the Try removes this file's working folder, reports the error and
        ' plays a sound. The loop then goes on to the next file rather than ending the batch.
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
        MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
      End Try

    Next
  End Sub

  ''' <summary>
  ''' Runs once after DoWork returns, whether it finished the list or left early through Exit Sub.
  ''' </summary>
  Private Sub proreshq_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles proreshq.RunWorkerCompleted

    ' An exception thrown outside DoWork's own Try, such as while creating the folder, arrives
    ' here; setting cancelled keeps the success text from being shown.
    If e.Error IsNot Nothing Then cancelled = True
    termine()

    ' Both conditions are needed. For example, a run that ends with cancelled False but with
    ' boxencode already reading "Encodage annulé" keeps that text.
    If cancelled = False And boxencode.Text <> "Encodage annulé" Then
      boxencode.Text = "Encodage en Apple ProRes terminé !"
    End If
  End Sub

#End Region

#Region "encodage en prores"

  ''' <summary>
  ''' Same steps as proreshq_DoWork, but with profile 2, ffmpeg's standard ProRes 422 profile, and
  ''' output named &lt;name&gt;_ProRes_422.mov.
  ''' </summary>
  Private Sub prores_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles prores.DoWork

    Dim commande As String

    For Each fichier As String In ListBox1.Items
      Control.CheckForIllegalCrossThreadCalls = False
      Dim dossierdest As String
      If CheckBox3.Checked = True Then
        dossierdest = dest.Text
      Else
        dossierdest = System.IO.Path.GetDirectoryName(fichier)
        dest.Text = dossierdest
      End If


      ' Chemin d'accès au dossier
      Dim basetemp As String

      '' Nom de la vidéo source
      Dim nomfichier As String
      nomfichier = System.IO.Path.GetFileName(fichier)

      '' Création du dossier temporaire
      Dim infodest As System.IO.DirectoryInfo
      infodest = New System.IO.DirectoryInfo(dossierdest)
      Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
      infodest.CreateSubdirectory(nomtravail)

      Dim cacher As System.IO.DirectoryInfo
      Dim dossiertemp As String
      dossiertemp = dossierdest & "\" & nomtravail & "\"

      ' Dossier temporaire caché
      cacher = New System.IO.DirectoryInfo(dossiertemp)
      cacher.Attributes = vbHidden

      ' Chemin d'accès au fichier temp
      Dim sortietemp As String
      sortietemp = dossiertemp & nomfichier & ".mov"

      Dim fichiersansext As String
      fichiersansext = System.IO.Path.GetFileNameWithoutExtension(fichier)

      ' Chemin d'accès au fichier final
      Dim nomfin As String
      ' The suffix must match the one in the overwrite prompt title below, or the user is asked
      ' about a different name than the one replaced.
      nomfin = dossierdest & "\" & fichiersansext & "_ProRes_422.mov"

      basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier

      Dim decoupe As String

      If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""

      ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""
      Else
        decoupe = Nothing
      End If


      ' Vérification de l'existance des fichiers
      If System.IO.File.Exists(nomfin) Then
        Dim getoverwrite As DialogResult
        getoverwrite = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichiersansext & "_ProRes_422.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If getoverwrite = Windows.Forms.DialogResult.No Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          cancel.PerformClick()
          Exit Sub
        ElseIf getoverwrite = Windows.Forms.DialogResult.Yes Then
          cancelled = False
        End If
      End If

      ' -y lets ffmpeg write over a leftover file in the working folder without stopping to ask.
      commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -vcodec prores -profile:v 2 -acodec pcm_s24le -y " & Chr(34) & basetemp & Chr(34) & ".mov"
      Try
        point()
        boxencode.Text = "Fichier en cours : " & nomfichier
        objProcess.StartInfo.Arguments = commande
        start()
        ' As in the HQ handler, a cancel deletes the partial output and leaves the remaining files
        ' unprocessed.
        If cancelled = True Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          Exit Sub
        End If
        If CheckBox2.Checked = True Then
          Dim inputdir As System.IO.FileInfo
          inputdir = My.Computer.FileSystem.GetFileInfo(fichier)
          fichier = inputdir.DirectoryName
          Explorateur.ouvrir(fichier)
        End If
        My.Computer.FileSystem.MoveFile(sortietemp, nomfin, True)
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
      Catch
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
        MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
      End Try

    Next
  End Sub

  ''' <summary>
  ''' Shows the same success text as the HQ handler, so the message doesn't tell the two profiles
  ''' apart.
  ''' </summary>
  Private Sub prores_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles prores.RunWorkerCompleted

    If e.Error IsNot Nothing Then cancelled = True
    termine()

    If cancelled = False And boxencode.Text <> "Encodage annulé" Then
        boxencode.Text = "Encodage en Apple ProRes terminé !"
    End If
  End Sub

#End Region

#Region "encodage en dv"

  ''' <summary>
  ''' Encodes each file to DV PAL: 720x576 at 25 fps, 16-bit 48 kHz stereo PCM. When Form2 holds all
  ''' four timecode parts, it also burns a running timecode into the picture and names the output
  ''' &lt;name&gt;_DV_TC.mov instead of &lt;name&gt;_DV.mov.
  ''' </summary>
  Private Sub DV_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles DV.DoWork
    Dim commande As String
    Dim commandedata As String
    Dim decoupe As String

    For Each fichier As String In ListBox1.Items
      Control.CheckForIllegalCrossThreadCalls = False

      ' The probe runs only when a full timecode is set, and it runs before any folder is created
      ' for this file.
      If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
        commandedata = "-i " & Chr(34) & fichier & Chr(34)
        objdata.StartInfo.Arguments = commandedata
        Me.data()
      End If

      Dim dossierdest As String
      If CheckBox3.Checked = True Then
        dossierdest = dest.Text
      Else
        dossierdest = System.IO.Path.GetDirectoryName(fichier)
        dest.Text = dossierdest
      End If


      ' Chemin d'accès au dossier
      Dim basetemp As String

      '' Nom de la vidéo source
      Dim nomfichier As String
      nomfichier = System.IO.Path.GetFileName(fichier)

      '' Création du dossier temporaire
      Dim infodest As System.IO.DirectoryInfo
      infodest = New System.IO.DirectoryInfo(dossierdest)
      Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
      infodest.CreateSubdirectory(nomtravail)
      Dim cacher As System.IO.DirectoryInfo
      Dim dossiertemp As String
      dossiertemp = dossierdest & "\" & nomtravail & "\"

      ' Dossier temporaire caché
      cacher = New System.IO.DirectoryInfo(dossiertemp)
      cacher.Attributes = vbHidden
      ' Chemin d'accès au fichier temp
      Dim sortietemp As String
      ' The .mov here must match the ".mov" appended to basetemp in both DV commands below, or
      ' MoveFile cannot find the output.
      sortietemp = dossiertemp & nomfichier & ".mov"
      Dim fichiersansext As String
      fichiersansext = System.IO.Path.GetFileNameWithoutExtension(fichier)
      basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier

      ' Local copies are taken for each file, so Form2's fields are read fresh on every pass and
      ' the command uses these copies.
      Dim timecode1 As String = Form2.timecode1
      Dim timecode2 As String = Form2.timecode2
      Dim timecode3 As String = Form2.timecode3
      Dim timecode4 As String = Form2.timecode4

      ' decale receives the copies only when a trim start is set. Its effect on them, if any, is
      ' what reaches the drawtext timecode.
      If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
        Form3.decale(timecode1, timecode2, timecode3, timecode4)
      End If

      ' Trim rules are the same as for ProRes. For example, only a start of 00:00:05.00 gives "
      ' -ss 00:00:05.00".
      If Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing And Form3.length1 <> Nothing And Form3.length2 <> Nothing And Form3.length3 <> Nothing And Form3.length4 <> Nothing Then
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & " -t " & Form3.length1 & ":" & Form3.length2 & ":" & Form3.length3 & "." & Form3.length4 & ""

      ElseIf Form3.start1 <> Nothing And Form3.start2 <> Nothing And Form3.start3 <> Nothing And Form3.start4 <> Nothing Then
        decoupe = " -ss " & Form3.start1 & ":" & Form3.start2 & ":" & Form3.start3 & "." & Form3.start4 & ""

      Else
        decoupe = Nothing
      End If

      Dim nomfin As String
      ' This test reads Form2 directly, not the local copies, so it matches the test that decided
      ' whether to probe the file.
      If Form2.timecode1 <> Nothing And Form2.timecode2 <> Nothing And Form2.timecode3 <> Nothing And Form2.timecode4 <> Nothing Then
        nomfin = dossierdest & "\" & fichiersansext & "_DV_TC.mov"
        ' verification de l'existance du/des fichier(s)
        If System.IO.File.Exists(nomfin) Then
          Dim getoverwrite As DialogResult
          getoverwrite = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichiersansext & "_DV_TC.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
          If getoverwrite = Windows.Forms.DialogResult.No Then
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            ' Refusing the overwrite ends the whole batch, as in the other handlers.
            cancel.PerformClick()
            Exit Sub
          ElseIf getoverwrite = Windows.Forms.DialogResult.Yes Then
            cancelled = False
          End If
        End If

        ' The drawtext timecode is built as hh\:mm\:ss\:ff, with colons escaped for the filter.
        ' For example, copies 10,00,00,00 give timecode='10\:00\:00\:00'. r=25 matches -r 25, so
        ' the counter advances one frame per output frame. x=(w-tw)/2 centres the text, y=h-(2*lh)
        ' puts it two line heights above the bottom, and box=1 draws it on black with alpha 0x99.
        commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -acodec pcm_s16le -ar 48000 -ac 2 -s 720x576 -vcodec dvvideo -b:v 25000 -r 25 -vf " & Chr(34) & "drawtext=fontfile=arial.ttf: timecode='" & timecode1 & "\:" & timecode2 & "\:" & timecode3 & "\:" & timecode4 & "': r=25: x=(w-tw)/2: y=h-(2*lh): fontcolor=white: fontsize=" & tc & ": box=1: boxcolor=0x00000099" & Chr(34) & " -y " & Chr(34) & basetemp & Chr(34) & ".mov"
      Else
        nomfin = dossierdest & "\" & fichiersansext & "_DV.mov"
        ' verification de l'existance du/des fichier(s)
        If System.IO.File.Exists(nomfin) Then
          Dim getoverwrite As DialogResult
          getoverwrite = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichiersansext & "_DV.mov existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
          If getoverwrite = Windows.Forms.DialogResult.No Then
            My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
            cancel.PerformClick()
            Exit Sub
          ElseIf getoverwrite = Windows.Forms.DialogResult.Yes Then
            cancelled = False
          End If
        End If

        ' Same DV settings without the -vf filter, so the picture is encoded as is.
        commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & decoupe & " -acodec pcm_s16le -ar 48000 -ac 2 -s 720x576 -vcodec dvvideo -b:v 25000 -r 25 -y " & Chr(34) & basetemp & Chr(34) & ".mov"
      End If

      Try

        point()
        boxencode.Text = "Fichier en cours : " & nomfichier
        objProcess.StartInfo.Arguments = commande
        start()

        If cancelled = True Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          Exit Sub
        End If


        If CheckBox2.Checked = True Then
          Dim inputdir As System.IO.FileInfo
          inputdir = My.Computer.FileSystem.GetFileInfo(fichier)
          fichier = inputdir.DirectoryName
          Explorateur.ouvrir(fichier)
        End If


        ' The final name was fixed before encoding, so the TC or plain suffix follows whether
        ' Form2 held a full timecode when this file was reached.
        My.Computer.FileSystem.MoveFile(sortietemp, nomfin, True)
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

      Catch
        ' A failed file is reported and skipped, and the next file in the list is still encoded.
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
        MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
      End Try
    Next

  End Sub

  ''' <summary>
  ''' Reports completion as DV PAL whether or not a timecode was burned in.
  ''' </summary>
  Private Sub DV_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles DV.RunWorkerCompleted

    If e.Error IsNot Nothing Then cancelled = True
    termine()

    If cancelled = False And boxencode.Text <> "Encodage annulé" Then
      boxencode.Text = "Encodage en DV PAL terminé !"
    End If
  End Sub

#End Region

#Region "encodage en h.264"

  ''' <summary>
  ''' Encodes each file to H.264 in MP4 (1400k video, 192k MP3 audio, yuv420p). Before building the
  ''' command, it runs a -show_frames probe through the framedata worker to learn whether the source
  ''' is interlaced, and deinterlaces with yadif when it is.
  ''' </summary>
  Private Sub h264_TBD_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles h264_TBD.DoWork

    Dim commande As String
    Dim commandframe As String

    For Each fichier As String In ListBox1.Items
      Control.CheckForIllegalCrossThreadCalls = False

      ' entrelace and tff are cleared for each file, so the wait below gets this file's values.
      commandframe = "-i " & Chr(34) & fichier & Chr(34) & " -show_frames"
      ' objframe receives the probe arguments before framedata starts, so the worker probes the
      ' current file and not the previous one.
      Me.objframe.StartInfo.Arguments = commandframe
      entrelace = Nothing
      tff = Nothing
      ' The probe runs on a second worker while this one waits below, so the two overlap only for
      ' the length of the probe.
      Me.framedata.RunWorkerAsync()

      If entrelace = Nothing Then
        ' This polls every 100 ms until the framedata worker has set entrelace and tff and
        ' ended. The interlace choice below depends on them.
        Do
          System.Threading.Thread.Sleep(100)
        Loop While Me.framedata.IsBusy
      End If

      Dim dossierdest As String
      If CheckBox3.Checked = True Then
        dossierdest = dest.Text
      Else
        dossierdest = System.IO.Path.GetDirectoryName(fichier)
        dest.Text = dossierdest
      End If

      ' Chemin d'accès au dossier
      Dim basetemp As String

      '' Nom de la vidéo source
      Dim nomfichier As String
      nomfichier = System.IO.Path.GetFileName(fichier)

      '' Création du dossier temporaire
      Dim infodest As System.IO.DirectoryInfo
      infodest = New System.IO.DirectoryInfo(dossierdest)
      Dim nomtravail As String = Explorateur.nomtemp(dossierdest)
      infodest.CreateSubdirectory(nomtravail)

      Dim cacher As System.IO.DirectoryInfo
      Dim dossiertemp As String
      dossiertemp = dossierdest & "\" & nomtravail & "\"

      ' Dossier temporaire caché
      cacher = New System.IO.DirectoryInfo(dossiertemp)
      cacher.Attributes = vbHidden

      ' Chemin d'accès au fichier temp 
      Dim sortietemp As String
      ' The .mp4 extension here must match the one appended to basetemp in the arguments.
      sortietemp = dossiertemp & nomfichier & ".mp4"

      Dim fichiersansext As String
      fichiersansext = System.IO.Path.GetFileNameWithoutExtension(fichier)

      ' Chemin d'accès au fichier final 
      Dim nomfin As String
      nomfin = dossierdest & "\" & fichiersansext & "_H.264.mp4"

      basetemp = dossierdest & "\" & nomtravail & "\" & nomfichier

      Dim pixformat As String
      ' yuv420p is set explicitly so libx264 outputs 4:2:0 whatever the source's pixel format.
      pixformat = "-pix_fmt yuv420p"

      Dim interlace As String
      ' Only entrelace = 1 turns deinterlacing on, and tff is inserted as yadif's parity. For
      ' example, entrelace 1 and tff 0 give " -filter:v yadif=0:0:0": one output frame per input
      ' frame, with every frame processed.
      If entrelace = 1 Then
        interlace = " -filter:v yadif=0:" & tff & ":0"
      Else
        interlace = Nothing
      End If

      ' Vérification de l'existance des fichiers
      If System.IO.File.Exists(nomfin) Then
        Dim getoverwrite As DialogResult
        getoverwrite = MessageBox.Show("Voulez-vous écraser le fichier ?", "Le fichier " & fichiersansext & "_H.264.mp4 existe déjà", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        ' Refusing stops the batch here, after the probe for this file has already run.
        If getoverwrite = Windows.Forms.DialogResult.No Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          cancel.PerformClick()
          Exit Sub
        ElseIf getoverwrite = Windows.Forms.DialogResult.Yes Then
          cancelled = False
        End If
      End If

      ' Form3's trim values play no part in this command, and no timecode is added. Only the
      ' interlace filter varies from file to file.
      commande = " -threads 8 -i " & Chr(34) & fichier & Chr(34) & interlace & " -acodec mp3 -b:a 192k -vcodec libx264 -b:v 1400k " & pixformat & " -y " & Chr(34) & basetemp & Chr(34) & ".mp4"
      Try

        ' boxencode shows the current file name while the encode runs.
        boxencode.Text = "Fichier en cours : " & nomfichier
        objProcess.StartInfo.Arguments = commande
        start()

        If cancelled = True Then
          My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
          Exit Sub
        End If


        If CheckBox2.Checked = True Then
          Dim inputdir As System.IO.FileInfo
          inputdir = My.Computer.FileSystem.GetFileInfo(fichier)
          fichier = inputdir.DirectoryName
          Explorateur.ouvrir(fichier)
        End If


        ' The move targets <name>_H.264.mp4, built from the name without its extension, while the
        ' temporary file keeps the full source name plus .mp4.
        My.Computer.FileSystem.MoveFile(sortietemp, nomfin, True)
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)

      Catch
        My.Computer.FileSystem.DeleteDirectory(dossiertemp, FileIO.DeleteDirectoryOption.DeleteAllContents)
        MessageBox.Show("Problème d'encodage", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
        My.Computer.Audio.Play(My.Resources._error, AudioPlayMode.Background)
      End Try

    Next

  End Sub

  ''' <summary>
  ''' Same completion logic as the other handlers, with H.264 in the success text.
  ''' </summary>
  Private Sub h264_TBD_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles h264_TBD.RunWorkerCompleted

    If e.Error IsNot Nothing Then cancelled = True
    termine()

    If cancelled = False And boxencode.Text <> "Encodage annulé" Then
      boxencode.Text = "Encodage en H.264 terminé !"
    End If
  End Sub

#End Region

End Class
