' Runs ffprobe, ffmpeg and the ripping, authoring, burning and download executables as hidden
' child processes, and turns their text output into form state, progress bar values,
' remaining-time labels and window titles. Each method sets up the StartInfo of a Process field,
' starts it, then reads one redirected stream line by line, looking for fixed markers such as
' "Duration:", "time=", "%" or "ETA". The 32- or 64-bit build is chosen from the processor
' identifier in the registry. Results pass between methods through form fields: data sets duree
' and the crop values, device sets disk and drive for open, closes and checkdisk, and dloadtitle
' sets webnameext, which dloadtitlecomplete appends to the title. Once a download step sets
' cancelled, the later download steps skip their reading.
Imports System.IO
Imports System.ComponentModel
Imports System.Diagnostics
Imports Microsoft.Win32
Imports System.Net.Mail
Imports DevComponents.DotNetBar
Imports Microsoft.WindowsAPICodePack.Taskbar
Imports System.Globalization.CultureInfo
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    'CREATION VARIABLES

    'DISQUE
    '_______________

    'DETECTION DUREE ET TIMECODE
    Function [data]()
        ' Reads the probe's standard error until a blank or missing line, and takes the frame size
        ' and the total duration from it; this fills the crop fields and duree for later steps.
        Dim ligne As String
        'DETECTER LA DUREE DU FICHIER
        If Form2.calc <> Nothing And ListBox1.Items.Count <> 0 Then
            ' Arguments are set only when Form2.calc is set and the list holds a file; the first
            ' listed file is quoted so paths with spaces stay whole. Otherwise the arguments
            ' already on objdata stay in place.
            Dim argdata As String = ("-i """ & ListBox1.Items(0) & """")
            objdata.StartInfo.Arguments = argdata
        End If

        'EXECUTABLE
        If Registry.LocalMachine.OpenSubKey("Hardware\Description\System\CentralProcessor\0").GetValue("Identifier").ToString.Contains("x86") Then
            ' An identifier containing "x86" selects the 32-bit probe, and any other identifier
            ' selects the 64-bit one.
            objdata.StartInfo.FileName = "FFMPEG\ffprobe32.exe"
        Else
            objdata.StartInfo.FileName = "FFMPEG\ffprobe64.exe"
        End If

        'PARAMETRES
        objdata.StartInfo.UseShellExecute = False
        objdata.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ' The stream and duration lines are read from standard error, where the probe writes them.
        objdata.StartInfo.RedirectStandardError = True
        objdata.StartInfo.RedirectStandardOutput = True
        objdata.StartInfo.CreateNoWindow = True

        'LANCEMENT
        objdata.Start()

        Do
            Dim lecteur As StreamReader = objdata.StandardError
            ligne = lecteur.ReadLine()
            ffmpeg.Text = ligne

            ' In VB, comparing a String to Nothing is also true for "", so a blank line ends the
            ' read just as the end of the stream does.
            If ligne = Nothing Then
                Return 0
            End If

            'DETECTION W * H
            If ligne.Contains("Video:") Then
                Dim dataCmd = ligne
                ' Fields are counted from "Video:". The size field, e.g. " 1920x1080 [SAR 1:1
                ' DAR 16:9]", is put in the third place, since a pixel format such as
                ' "yuvj420p(pc, bt470bg/unknown/unknown)" holds commas too. splittedAR(0) is
                ' then the height "1080 ".
                dataCmd = dataCmd.Substring(dataCmd.IndexOf("Video:"))
                Dim splitted() As String = dataCmd.Split(",")
                ' If no field matches, Array.Find gives Nothing and the Substring that follows
                ' throws.
                splitted(2) = Array.Find(splitted, Function(field) System.Text.RegularExpressions.Regex.IsMatch(field, "^ \d+x\d+"))

                Dim splittedAR() As String = splitted(2).Substring(splitted(2).IndexOf("x") + 1).Split("[")

                Dim taillepolice As String
                Dim facteur As String
                facteur = "0,075"
                ' The factor string is converted with the current culture's decimal separator.
                ' Where that separator is a comma, "1080 " times 0.075 gives 81, and Int keeps the
                ' whole part.
                taillepolice = splittedAR(0) * facteur
                tc = Int(taillepolice)

                'DIVISION WIDTH / HEIGHT
                Dim separate() As String = splitted(2).Split("x")
                Dim width As Integer
                If Form2.widescreen <> Nothing Then
                    ' separate(0) is the width text, e.g. " 1920". Dividing by 1.77 gives about
                    ' 1084.7, which the Integer assignment rounds to 1085; dividing by 2.39 gives
                    ' about 803.3, which rounds to 803.
                    width = separate(0) / 1.77
                Else
                    width = separate(0) / 2.39
                End If

                'PIXELS CROP
                cropwidth = width
                ' cropheight gets the source width digits with spaces stripped, e.g. "1920", while
                ' cropwidth gets the divided value.
                cropheight = separate(0).Replace(" ", "")
                ' The difference from the height is halved and floored by Int. With 2.39 on
                ' 1920x1080, 1080 - 803 = 277, so croppixels is 138; with 1.77 it is 1080 - 1085 =
                ' -5, and Int(-2.5) gives -3.
                Dim pixels As String = splittedAR(0) - width
                croppixels = Int(pixels / 2)
            End If

            'DUREE TOTALE
            If ligne.Contains("Duration:") Then
                ' Adding 2 to the first colon skips "Duration: ", which leaves text such as
                ' "00:01:30.50, start: ...".
                Dim textduree As String = ligne.Substring(ligne.IndexOf(":") + 2)

                'DUREE TOTALE
                Dim dureetotale As String
                ' When Form2.inout is set and Form3 has no manual in/out, the total comes from
                ' Form3's four length parts: 0 h, 1 min, 30 s and 500 ms give 0*3600 + 60 + 30 +
                ' 0.5 = 90.5 seconds.
                If Form2.inout <> Nothing And Form3.manuelinout = Nothing Then
                    dureetotale = Form3.length1 * 3600 + Form3.length2 * 60 + Form3.length3 + Form3.length4 / 1000
                Else
                    ' Otherwise the text up to the first comma, "00:01:30.50", parses to 90.5
                    ' seconds.
                    dureetotale = TimeSpan.Parse(textduree.Remove(textduree.IndexOf(","))).TotalSeconds
                End If
                duree = dureetotale

            End If
        Loop Until ligne = ""
        objdata.Close()
        Return 0
    End Function

    'DETECTION P OU I (ENTRELACEMENT)
    Private Sub framedata_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles framedata.DoWork
        ' Turning off cross-thread checks lets this BackgroundWorker handler write ffmpeg.Text
        ' from its worker thread.
        System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

        'EXECUTABLE
        If Registry.LocalMachine.OpenSubKey("Hardware\Description\System\CentralProcessor\0").GetValue("Identifier").ToString.Contains("x86") Then
            objframe.StartInfo.FileName = "FFMPEG\ffprobe32.exe"
        Else
            objframe.StartInfo.FileName = "FFMPEG\ffprobe64.exe"
        End If

        'PARAMETRES
        objframe.StartInfo.UseShellExecute = False
        objframe.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objframe.StartInfo.RedirectStandardError = True
        objframe.StartInfo.RedirectStandardOutput = True
        objframe.StartInfo.CreateNoWindow = True

        'LANCEMENT
        objframe.Start()

        Do
            ' Frame details are read from standard output, and each line is shown in ffmpeg.Text
            ' as it arrives.
            Dim lecteur As StreamReader = objframe.StandardOutput
            Dim ligne As String = lecteur.ReadLine()
            ffmpeg.Text = ligne

            If ligne = Nothing Then
                Return
            End If

            If ligne.Contains("interlaced_frame") Then
                ' Adding 17 skips "interlaced_frame" and the "=" after it, so "interlaced_frame=1"
                ' stores "1".
                Dim valeurentrelace As String = ligne.Substring(ligne.IndexOf("interlaced_frame") + 17)
                entrelace = valeurentrelace
            End If

            If ligne.Contains("top_field_first") Then
                ' Adding 16 skips "top_field_first=", so "top_field_first=0" stores "0".
                Dim valeurtff As String = ligne.Substring(ligne.IndexOf("top_field_first") + 16)
                tff = valeurtff
            End If
        Loop Until entrelace <> Nothing And tff <> Nothing
        ' Kill stops the probe as soon as both flags are held, so output for later frames is never
        ' read.
        objframe.Kill()
    End Sub

    'HOTPOINT
    Function point()
        ' The method only warns, and it returns 0 whether or not the message was shown.
        If Form2.inout <> Nothing Then
            MessageBox.Show("Le changement du point d'entrée et de sortie peut prendre plusieurs minutes", "Changement du point d'entrée et de sortie", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return 0
    End Function

    'DEBUT DE L'ENCODAGE
    Function start()

        ' The Loudness mode always uses the 32-bit ffmpeg. In every other mode the build follows
        ' the registry processor identifier.
        If Me.ComboBox1.Text = "Loudness" Or Registry.LocalMachine.OpenSubKey("Hardware\Description\System\CentralProcessor\0").GetValue("Identifier").ToString.Contains("x86") Then
            objProcess.StartInfo.FileName = "FFMPEG\ffmpeg32.exe"
        Else
            objProcess.StartInfo.FileName = "FFMPEG\ffmpeg64.exe"
        End If

        boxencode.ForeColor = Color.DarkGray

        'PARAMETRES
        objProcess.StartInfo.UseShellExecute = False
        objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objProcess.StartInfo.RedirectStandardError = True
        objProcess.StartInfo.RedirectStandardOutput = True
        objProcess.StartInfo.CreateNoWindow = True

        'LANCEMENT
        objProcess.Start()
        ' cancel is enabled only while the child process runs, and it is disabled again after
        ' WaitForExit.
        Me.cancel.Enabled = True

        'LECTEUR
        Do
            Dim sortie As StreamReader = objProcess.StandardError
            Dim ligne As String = sortie.ReadLine()
            ffmpeg.Text = ligne
            ' Each stderr line is passed to progress_ProgressChanged through ReportProgress. The
            ' line travels as UserState, which is all the handler reads.
            progress.ReportProgress(0, ligne)

        Loop Until objProcess.StandardError.EndOfStream

        ' Waiting after the end of the stream makes sure the process has exited before cancel is
        ' disabled and the counter moves.
        objProcess.WaitForExit()
        Me.cancel.Enabled = False

        If Me.ComboBox1.Text <> "DVD" Then
            ' fencode is incremented only when it holds a number. DVD jobs are counted by burndvd
            ' instead.
            If IsNumeric(fencode.Text) Then fencode.Text += 1
        End If

        Return 0
    End Function

    'PROGRESS BAR ENCODAGE
    Private Sub progress_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles progress.ProgressChanged
        ' Static keeps the total across events. This local hides the duree that data sets, so that
        ' value is not used here.
        Static duree As Double

        ' A line that fails to parse throws inside the Try and is dropped by the empty Catch, so
        ' the bar and labels keep their last values.
        Try

            'DETECTION DU DEBUT
            Dim ligne As String = e.UserState.ToString
            If ligne.Contains("Duration:") Then
                Dim textduree As String = ligne.Substring(ligne.IndexOf(":") + 2)


                'DUREE TOTALE
                If Form2.inout <> Nothing Then
                    ' Unlike data, this does not check Form3.manuelinout: whenever Form2.inout is
                    ' set, the Form3 length parts are used.
                    duree = Form3.length1 * 3600 + Form3.length2 * 60 + Form3.length3 + Form3.length4 / 1000
                Else
                    duree = TimeSpan.Parse(textduree.Remove(textduree.IndexOf(","))).TotalSeconds
                End If

            End If

            'ANALYSE LOUDNESS
            If Me.ComboBox1.Text = "Loudness" Then
                ' For a summary line such as "I: -23.0 LUFS", the text after "I:" with spaces
                ' removed is "-23.0LUFS", which is shown as "-23.0 dBLUFS". Any line containing
                ' "I:" opens a message box.
                If ligne.Contains("I:") Then
                    Dim result_loudness As String = ligne.Substring(ligne.IndexOf("I:") + 2).Replace(" ", "")
                    MessageBox.Show("Loudness : " & result_loudness.Replace("LUFS", "") & " dBLUFS", "Analyse Loudness", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If

            If Me.ComboBox1.Text = "Timelapse" Then
                If ligne.Contains("frame=") And Me.ComboBox1.Text = "Timelapse" Then 'TEMPS ENCODAGE TIMELAPSE
                    ' Splitting "frame=  120 fps=..." on "f" gives "", "rame=  120 " and further
                    ' pieces. The second piece without "rame=" is "  120 ", and with 240 listed
                    ' images the bar gets 120*100/240 = 50.
                    Dim time1() As String = ligne.Split("f")
                    Dim time2 As String = time1(1).Replace("rame=", "")
                    Me.ProgressBar1.Value = Int((time2 * 100) / ListBox1.Items.Count)
                End If
            Else
                'TEMPS ENCODAGE
                If ligne.Contains("time=") Then
                    ' The first colon on a progress line lies inside time=, so starting two
                    ' characters before it gives e.g. "00:00:04.00 bitrate=...". Cutting one
                    ' character before the first "b" then leaves "00:00:04.00".
                    Dim time1 As String = ligne.Substring(ligne.IndexOf(":") - 2)
                    'DEFINITION VARIABLE DU TEMPS
                    Me.ProgressBar1.Value = Convert.ToInt32(TimeSpan.Parse(time1.Remove(time1.IndexOf("b") - 1)).TotalSeconds / duree * 100)
                End If
            End If

            'TEMPS ENCODAGE RESTANT
            If ligne.Contains("fps") Then
                ' Adding 6 skips "frame=", and the text up to the next "f" (of fps) is the frame
                ' count, e.g. " 100 ".
                Dim textframe As String = ligne.Substring(ligne.IndexOf("frame") + 6)
                Dim champsframe() As String = textframe.Split("f")
                ' Adding 4 skips "fps=", and the text up to "q" is the speed, e.g. " 25 ". Its "."
                ' becomes "," so it converts under a comma-decimal culture.
                Dim textfps As String = ligne.Substring(ligne.IndexOf("fps") + 4)
                Dim champsfps() As String = textfps.Split("q")
                Dim fpsf As String = champsfps(0).Replace(".", ",")
                ' The total frame count takes 25 frames per second: 90.5 s gives 2262.5 frames,
                ' and (2262.5 - 100) / 25 leaves 86.5 seconds.
                Dim imagestotales As Double = duree * 25
                Dim secondesrestantes As Double = (((imagestotales) - (champsframe(0))) / (fpsf))
                ' The \ operator first rounds 86.5 to 86, so hours are 0 and minutes are 1. A zero
                ' part becomes Nothing and drops out of the label.
                Dim Hour2 As String = Int(secondesrestantes \ 3600) Mod 60
                Dim Minute2 As String = Int(secondesrestantes \ 60) Mod 60

                If (Hour2) > 1 Or (Hour2) = 1 Then
                    Hour2 = Hour2 & "h "
                Else
                    Hour2 = Nothing
                End If

                If (Minute2) > 1 Or (Minute2) = 1 Then
                    Minute2 = Minute2 & "min "
                Else
                    Minute2 = Nothing
                End If

                ' Seconds are 86 Mod 60 = 26, which gives "Temps restant : 1min 26s". A negative
                ' remainder, once more frames are done than the estimate allows, leaves the
                ' seconds out.
                Dim Second2 As String = Int(secondesrestantes) Mod 60

                If (Second2) < 0 Then
                    Second2 = Nothing
                Else
                    Second2 = Second2 & "s"
                End If

                ' The label is shown only for ordinary encodes, but the window title gets the
                ' percentage in every mode.
                If Me.ComboBox1.Text <> "Loudness" And Me.ComboBox1.Text <> "Timelapse" Then
                    tempsrestant.Visible = True
                    tempsrestant.Text = ("Temps restant : " & Hour2 & Minute2 & Second2)
                End If
                Me.Text = Me.ProgressBar1.Value & "% - " & nom
            End If
        Catch
        End Try
    End Sub

    Function device()
        ' Both fields are cleared first so that values from an earlier run cannot end the loop at
        ' once. If no DVD drive line appears before the output ends, they stay Nothing.
        disk = Nothing
        drive = Nothing

        objburn.StartInfo.Arguments = ("-listdevice")
        objburn.StartInfo.FileName = "cdburner\cdbxpcmd.exe"
        objburn.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objburn.StartInfo.CreateNoWindow = True
        objburn.StartInfo.UseShellExecute = False
        objburn.StartInfo.RedirectStandardOutput = True

        objburn.Start()
        Me.cancel.Enabled = True

        Do
            Dim sortie As StreamReader = objburn.StandardOutput
            Dim ligne As String = sortie.ReadLine()
            ffmpeg.Text = ligne
            If ligne = Nothing Then
                Return 0
            End If

            ' The first line naming a DVD drive is used. For a line shaped like "1: Writer DVD
            ' (E:)", disk becomes the text before the first colon, "1", and drive the text after
            ' the first "(" without ")", "E:".
            If ligne.Contains("DVD") Or ligne.Contains("dvd") Then
                Dim lecteur1() As String = ligne.Split(":")
                disk = lecteur1(0)
                Dim lecteur2() As String = ligne.Split("(")
                drive = lecteur2(1).Replace(")", "")
            End If

        Loop Until disk <> Nothing And drive <> Nothing
        ' This is reached only when both values were found; an ended output returns earlier
        ' without waiting.
        objburn.WaitForExit()
        Me.cancel.Enabled = False
        Return 0
    End Function
    Function open()
        ' Ejects the tray of the drive found by device. UseShellExecute and redirection are not
        ' set here, so they keep whatever earlier calls left on the shared objburn StartInfo.
        objburn.StartInfo.Arguments = ("-eject -device:" & disk & "")
        objburn.StartInfo.FileName = "cdburner\cdbxpcmd.exe"
        objburn.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objburn.StartInfo.CreateNoWindow = True

        objburn.Start()
        Me.cancel.Enabled = True
        objburn.WaitForExit()
        Me.cancel.Enabled = False
        Return 0
    End Function
    Function closes()
        ' Loading the tray is skipped when device found no drive.
        If disk <> Nothing Then
            objburn.StartInfo.Arguments = ("-load -device:" & disk & "")
            objburn.StartInfo.FileName = "cdburner\cdbxpcmd.exe"
            objburn.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objburn.StartInfo.CreateNoWindow = True

            objburn.Start()
            Me.cancel.Enabled = True
            objburn.WaitForExit()
            Me.cancel.Enabled = False
            Return 0
        Else
            Return 0
        End If
    End Function

    Function ripdvd()
        If Registry.LocalMachine.OpenSubKey("Hardware\Description\System\CentralProcessor\0").GetValue("Identifier").ToString.Contains("x86") Then
            objrip.StartInfo.FileName = "HandBrake\HandBrake32.exe"
        Else
            objrip.StartInfo.FileName = "HandBrake\HandBrake64.exe"
        End If
        'PARAMETRE
        objrip.StartInfo.UseShellExecute = False
        objrip.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objrip.StartInfo.RedirectStandardOutput = True
        objrip.StartInfo.CreateNoWindow = True

        objrip.Start()
        Me.cancel.Enabled = True

        Do
            Dim lecteur As StreamReader = objrip.StandardOutput
            Dim ligne As String = lecteur.ReadLine()
            ffmpeg.Text = ligne
            ' A missing line goes straight to the HasExited test, so reading goes on until the
            ' process exits.
            If ligne = Nothing Then Continue Do

            ' The muxing message counts as completion: the bar is set to 100 and the method
            ' returns at once.
            If ligne.Contains("Muxing: this may take awhile...") Then
                Me.ProgressBar1.Value = 100
                Me.Text = Me.ProgressBar1.Value & "% - " & nom
                Return 0
            End If

            ' Lines containing "Searching" are passed over.
            If Not ligne.Contains("Searching") Then
                If ligne.Contains("Encoding:") Then
                    ' For "Encoding: task 1 of 1, 45.67 % (30.00 fps, avg 29.50 fps, ETA
                    ' 00h12m34s)", the second comma field is " 45.67 % (30.00 fps". Without "%"
                    ' and split at ".", its first piece " 45" is numeric and sets the bar to 45.
                    Dim Percent1 As String = ligne.Split(",")(1).Replace("%", "")
                    Dim percent2() As String = Percent1.Split(".")
                    If IsNumeric(percent2(0)) Then
                        Me.ProgressBar1.Value = percent2(0)
                        Me.Text = Me.ProgressBar1.Value & "% - " & nom
                    End If
                End If
                If ligne.Contains("ETA") Then
                    ' Splitting that line on "E" gives "", "ncoding: ... fps, " and "TA
                    ' 00h12m34s)". The third piece, with "TA" and ")" removed and h and m turned
                    ' into colons, is " 00:12:34s", which splits into hours, minutes and seconds.
                    Dim morceaux() As String = ligne.Split("E")
                    Dim eta As String = morceaux(2).Replace("TA", "").Replace(")", "").Replace("h", ":").Replace("m", ":")
                    Dim champseta() As String = eta.Split(":")
                    Dim Hour As String
                    Dim Minute As String
                    ' Hours holding "00" are left out, and minutes are left out only when hours
                    ' are also "00", so the example shows "Temps restant : 12min 34s".
                    If champseta(0).Contains("00") Then
                        Hour = Nothing
                    Else
                        Hour = champseta(0) & "h "
                    End If
                    If champseta(1).Contains("00") And champseta(0).Contains("00") Then
                        Minute = Nothing
                    Else
                        Minute = champseta(1) & "min "
                    End If
                    tempsrestant.Visible = True
                    tempsrestant.Text = ("Temps restant : " & Hour & Minute & champseta(2))
                End If
            End If
        Loop Until objrip.HasExited = True
        objrip.WaitForExit()
        objrip.Close()
        Me.cancel.Enabled = False
        Return 0
    End Function
    ''' <summary>
    ''' Shows the ripper's percentage lines from standard error on the bar and the title until the
    ''' process exits. Empty lines lead straight back to the exit test.
    ''' </summary>
    Function ripaudio()

        objripcd.StartInfo.FileName = "cdda2wav\cdda2wav.exe"
        objripcd.StartInfo.UseShellExecute = False
        objripcd.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objripcd.StartInfo.RedirectStandardError = True
        objripcd.StartInfo.CreateNoWindow = True

        objripcd.Start()
        Me.cancel.Enabled = True

        Do
            Dim lecteur As StreamReader = objripcd.StandardError
            Dim ligne As String = lecteur.ReadLine()
            ffmpeg.Text = ligne
            If ligne = Nothing Then Continue Do

            If ligne.Contains("tracks:") Then
                Dim champspistes() As String = ligne.Split(",")
                MsgBox(champspistes(0).IndexOf("tracks"))

            End If
            ' A line such as "45%" gives "45" before the "%", which is assigned to the bar by
            ' implicit conversion. Text that does not convert throws here, because there is no
            ' Try.
            If ligne.Contains("%") Then
                Dim champspourcent() As String = ligne.Split("%")
                Me.ProgressBar1.Value = champspourcent(0)
                Me.Text = Me.ProgressBar1.Value & "% - " & nom
            End If

        Loop Until objripcd.HasExited = True
        objripcd.WaitForExit()
        Me.cancel.Enabled = False
        Return 0
    End Function

    Function checkdisk()
        ' Directory.Exists gives False for Nothing, so check is False when device found no drive.
        ' In DVD mode an existing drive path is treated as a loaded disc, so the tray is ejected
        ' and a blank disc is requested. In DVD RIP mode a missing path ejects the tray and asks
        ' for a disc.
        If Directory.Exists(drive) Then
            check = True
            If Me.ComboBox1.Text = "DVD" Then
                open()
                MessageBox.Show("Veuillez insérer un DVD vierge", "Lecteur DVD", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            check = False
            If Me.ComboBox1.Text = "DVD RIP" Then
                open()
                MessageBox.Show("Veuillez insérer un DVD", "Lecteur DVD", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
        Return 0
    End Function

    Function dvdauthor()
        objdvd.StartInfo.FileName = "dvdauthor\dvdauthor.exe"
        objdvd.StartInfo.UseShellExecute = False
        objdvd.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objdvd.StartInfo.CreateNoWindow = True
        objdvd.StartInfo.RedirectStandardError = True
        ' The bar and title are reset before the run, so the authoring percentages start from
        ' zero.
        ProgressBar1.Value = 0
        Me.Text = nom

        objdvd.Start()
        Me.cancel.Enabled = True

        Do
            Dim sortie As StreamReader = objdvd.StandardError
            Dim dvdinfo As String = sortie.ReadLine()
            ffmpeg.Text = dvdinfo
            ' ReadLine gives Nothing at the end of the stream, before HasExited turns True.
            If dvdinfo = Nothing Then Continue Do
            If dvdinfo.Contains("%") Then
                ' On a progress line, the second comma field with ")" and "%" removed must be a
                ' plain number such as "45"; it sets both the bar and the title.
                Dim dvdinfo1() As String = dvdinfo.Split(",")
                Dim dvdinfo2 As String = dvdinfo1(1).Replace(")", "").Replace("%", "")
                Me.ProgressBar1.Value = dvdinfo2
                Me.Text = dvdinfo2 & "% - " & nom
            End If
        Loop Until objdvd.HasExited = True
        objdvd.WaitForExit()
        Me.cancel.Enabled = False

        Return 0
    End Function

    Function burndvd()
        objburn.StartInfo.FileName = "cdburner\cdbxpcmd.exe"
        objburn.StartInfo.UseShellExecute = False
        objburn.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objburn.StartInfo.CreateNoWindow = True
        objburn.StartInfo.RedirectStandardOutput = True
        objburn.Start()
        Me.ProgressBar1.Value = 0
        Me.Text = "0% - " & nom
        boxencode.Text = "GRAVURE EN COURS"

        Do
            Dim sortie As StreamReader = objburn.StandardOutput
            Dim ligne As String = sortie.ReadLine()
            ffmpeg.Text = ligne
            If ligne = Nothing Then
                Exit Do
            End If

            If ligne.Contains("%") Then
                Dim Percent1() As String = ligne.Split("%")
                ' The text before the first "%" is the burn percentage. At 100 the status shows
                ' that the disc is being finalised, and an ended output leaves the loop at once.
                Me.ProgressBar1.Value = Percent1(0)
                Me.Text = Percent1(0) & "% - " & nom
                If Percent1(0) = 100 Then
                    boxencode.Text = "Finalisation du disque..."
                End If
            End If
        Loop Until objburn.HasExited = True
        objburn.WaitForExit()
        boxencode.Text = "Gravure terminée"
        If IsNumeric(fencode.Text) Then fencode.Text += 1
        ' After the burn, the tray is ejected through open, and fencode counts the job when it is
        ' numeric.
        open()
        Return 0
    End Function

    Function dloadtitle()
        objweb.StartInfo.FileName = "youtubedl\youtubedl.exe"
        objweb.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        objweb.StartInfo.RedirectStandardOutput = True
        objweb.StartInfo.RedirectStandardError = True
        objweb.StartInfo.UseShellExecute = False
        objweb.StartInfo.CreateNoWindow = True

        objweb.Start()
        Me.ProgressBar1.Value = 0
        Me.boxencode.Text = "Récupération du titre de la vidéo"

        ' The first pass reads standard error until the process exits, watching for error texts.
        ' An unavailable quality or a bad URL sets cancelled and stops reading.
        Do 'Verif
            Dim sortie As StreamReader = objweb.StandardError
            Dim infosdl As String = sortie.ReadLine()
            If infosdl <> Nothing Then
                If infosdl.Contains("requested format not available") Then
                    MessageBox.Show("La qualité choisie n'est pas disponible", "Erreur de téléchargement", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    cancelled = True
                    Exit Do
                End If
                If infosdl.Contains("Not Found") Or (infosdl.Contains("Invalid URL")) Then
                    MessageBox.Show("URL invalide", "Erreur de téléchargement", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    cancelled = True
                    Exit Do
                End If
                ' A refused account asks whether to go on. Only No cancels; Yes keeps reading.
                If infosdl.Contains("bad username or password") Then
                    Dim reponse As DialogResult = MessageBox.Show("Voulez-vous continuer ?", "Compte non valide", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
                    If reponse = Windows.Forms.DialogResult.No Then
                        cancelled = True
                        Exit Do
                    End If
                End If
            End If
        Loop Until objweb.HasExited = True

        If cancelled = False Then

            ' Standard output is read only after that first pass. Path.GetExtension of a line such
            ' as "clip.mp4" gives ".mp4", while a line with no dot gives "", which VB treats as
            ' equal to Nothing, so reading moves to the next line.
            Do
                Dim sortie1 As StreamReader = objweb.StandardOutput
                Dim infosdl1 As String = sortie1.ReadLine()
                ffmpeg.Text = infosdl1
                ' The end of the output with no name in it (an address that gives no file) ends
                ' the run.
                If cancelled = True Or infosdl1 Is Nothing Then
                    cancelled = True
                    Exit Do
                End If
                If infosdl1 <> Nothing Then
                    webnameext = System.IO.Path.GetExtension(infosdl1)
                End If
            Loop Until webnameext <> Nothing
        End If
        objweb.WaitForExit()

        Return 0
    End Function

    ''' <summary>
    ''' Starts objweb again with its current StartInfo. The first non-empty output line plus the
    ''' webnameext from dloadtitle becomes webname, so "clip" and ".mp4" give "clip.mp4".
    ''' </summary>
    Function dloadtitlecomplete()
        'TITRE EN ENTIER'
        objweb.Start()
        If cancelled = False Then
            Do
                Dim sortie2 As StreamReader = objweb.StandardOutput
                Dim infosdl2 As String = sortie2.ReadLine()
                ' An output that ends with no line sets cancelled, which makes dload skip its
                ' reading.
                If infosdl2 Is Nothing Then
                    cancelled = True
                    Exit Do
                End If
                If infosdl2 <> Nothing Then
                    webname = (infosdl2 & webnameext)
                End If

            Loop Until webname <> Nothing
        End If
        objweb.WaitForExit()
        Return 0
    End Function
    Function dload()
        ' The process is started even when cancelled is set. Only the reading is skipped, and
        ' WaitForExit still waits for the process.
        objweb.Start()
        Me.cancel.Enabled = True
        Me.ProgressBar1.Value = 0
        Me.boxencode.Text = "En cours de téléchargement"
        If cancelled = False Then
            Do
                Dim sortie As StreamReader = objweb.StandardOutput
                Dim infosdl As String = sortie.ReadLine()
                ffmpeg.Text = infosdl

                If infosdl <> Nothing Then

                    ' A line whose ETA is "Unknown" has no time to show, and is passed over.
                    If infosdl.Contains("ETA") And infosdl.Contains(":") Then

                        Dim Percent2() As String = infosdl.Split("%")
                        ' For "[download]  45.3% of 10.00MiB at 1.00MiB/s ETA 00:12", the text
                        ' before "%" without the tag is "  45.3". With "." turned into ",", it
                        ' converts to 45.3 under a comma-decimal culture, and the Integer
                        ' assignment rounds it to 45.
                        Dim Percent As Integer = Percent2(0).Replace("[download]", "").Replace(".", ",")
                        Me.ProgressBar1.Value = Percent
                        Me.Text = Percent & "% - " & nom
                        ' The first "E" on such a line is the one in ETA, so the second piece is
                        ' "TA 00:12". "TA 00" holds "00", so minutes are dropped and the label
                        ' reads "Temps restant : 12s"; "TA 01:05" gives " 01min 05s".
                        Dim morceaux() As String = infosdl.Split("E")
                        Dim eta As String = morceaux(1)
                        Dim champseta() As String = eta.Split(":")
                        Me.tempsrestant.Visible = True
                        Dim Minute As String
                        If champseta(0).Contains("00") Then
                            Minute = Nothing
                        Else
                            Minute = champseta(0).Replace("TA", "") & "min "
                        End If
                        tempsrestant.Text = ("Temps restant : " & Minute & champseta(1) & "s")
                    End If
                End If

            Loop Until objweb.HasExited = True
        End If
        objweb.WaitForExit()
        Me.cancel.Enabled = False
        Return 0
    End Function

End Class
