Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests of both parts share: the working folder that stubs/workdir.sh makes, a UI
''' thread for each test with the program's own Form1 on it, media made by ffmpeg, and a watcher
''' that answers the message boxes and dialogs the program shows, keeping their texts.
''' </summary>
Public Module Harness

    Public ReadOnly Root As String
    Public ReadOnly Work As String
    ''' <summary>"caption|text" of each message box shown, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The answer to give to a message box whose text or caption holds the key; the
    ''' others get their first button.</summary>
    Public ReadOnly Answers As New Dictionary(Of String, DialogResult)
    ''' <summary>What to do with another modal window, by its type name (Form6,
    ''' FolderBrowserDialog...). It runs on the window's own thread.</summary>
    Public ReadOnly Dialogs As New Dictionary(Of String, Action(Of Form))
    ''' <summary>How long, in ms, each message box stays open before it is answered.</summary>
    Public Hold As Integer
    ''' <summary>The tests, run one after the other on the one UI thread, as the program has one.</summary>
    Private ReadOnly Jobs As New System.Collections.Concurrent.BlockingCollection(Of Action)

    Sub New()
        Dim here As String = Path.GetDirectoryName(New Uri(GetType(Harness).Assembly.CodeBase).LocalPath)
        Dim dir As New DirectoryInfo(here)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "stubs"))
            dir = dir.Parent
        Loop
        Root = dir.FullName
        Dim part As String = here.Substring(Root.Length + 1, 3)
        Work = Path.Combine(Path.GetTempPath(), "ffmpeg-tests-" & part)
        If Directory.Exists(Work) Then Directory.Delete(Work, True)
        Run("bash", """" & Root & "/stubs/workdir.sh"" " & part & " """ & Work & """")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Work & "/registry")
        Environment.CurrentDirectory = Work
        Dim ui As New Thread(Sub()
                                 SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                 For Each job As Action In Jobs.GetConsumingEnumerable()
                                     job()
                                 Next
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim watcher As New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    ''' <summary>Runs a program to its end and returns its standard output; fails on an error.</summary>
    Public Function Run(ByVal program As String, ByVal arguments As String) As String
        Dim info As New ProcessStartInfo(program, arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(program & " " & arguments & ": " & errors.Result)
            Return output
        End Using
    End Function

    ''' <summary>A new empty folder for one test's files.</summary>
    Public Function NewFolder(ByVal name As String) As String
        Dim dir As String = Path.Combine(Work, "data", name)
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>A clip made by ffmpeg from its test sources: seconds long, 320x240 at 25 fps with
    ''' a tone, in the format that the name's extension gives (extra: more output options).</summary>
    Public Function MakeClip(ByVal folder As String, ByVal name As String, Optional ByVal seconds As Integer = 2, Optional ByVal extra As String = "") As String
        Dim file As String = Path.Combine(folder, name)
        Run("ffmpeg", "-loglevel error -y -f lavfi -i testsrc=duration=" & seconds & ":size=320x240:rate=25 -f lavfi -i sine=duration=" & seconds & " " & extra & " -shortest """ & file & """")
        Return file
    End Function

    ''' <summary>Runs a test on the UI thread, on the Form1 that My.Forms makes there,
    ''' with the settings of Form2 and Form3 back at their start values.</summary>
    Public Sub OnForm(ByVal test As Action(Of Form1))
        Dim failure As Exception = Nothing
        SyncLock Messages
            Messages.Clear()
        End SyncLock
        ResetShared(GetType(Form2))
        ResetShared(GetType(Form3))
        Dim done As New ManualResetEvent(False)
        Jobs.Add(Sub()
                     Dim f As Form1 = My.Forms.Form1
                     Try
                         f.Show()
                         Application.DoEvents()
                         test(f)
                     Catch ex As Exception
                         failure = ex
                     Finally
                         f.Dispose()
                         My.Forms.Form1 = Nothing
                         My.Forms.Form2 = Nothing
                         My.Forms.Form3 = Nothing
                         My.Forms.Form5 = Nothing
                         Answers.Clear()
                         Dialogs.Clear()
                         Hold = 0
                         done.Set()
                     End Try
                 End Sub)
        done.WaitOne()
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Sub ResetShared(ByVal form As Type)
        For Each field As FieldInfo In form.GetFields(BindingFlags.Public Or BindingFlags.Static)
            If Not field.IsInitOnly Then field.SetValue(Nothing, If(field.FieldType.IsValueType, Activator.CreateInstance(field.FieldType), Nothing))
        Next
    End Sub

    ''' <summary>Lets the form's thread work until the condition holds; fails after the time out
    ''' with what the window shows.</summary>
    Public Sub WaitFor(ByVal f As Form1, ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 120)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException("état : " & f.boxencode.Text & " | ffmpeg : " & f.ffmpeg.Text & " | messages : " & String.Join(" / ", Shown()))
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks demarrer as a user does and waits until the job has ended.</summary>
    Public Sub StartAndWait(ByVal f As Form1, Optional ByVal seconds As Integer = 120)
        f.demarrer.PerformClick()
        Application.DoEvents()
        WaitFor(f, Function() f.demarrer.Enabled, seconds)
    End Sub

    ''' <summary>The next file or folder dialog gets this path and OK.</summary>
    Public Sub ChooseInDialog(ByVal chosen As String)
        Dialogs("DialogForm") = Sub(window)
                                    Dim owner As Object = window.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)
                                    Dim controls As List(Of Control) = AllControls(window)
                                    If TypeOf owner Is FileDialog Then
                                        controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = chosen
                                    Else
                                        CType(owner, FolderBrowserDialog).SelectedPath = chosen
                                    End If
                                    Dim ok As Button = controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open" OrElse b.Text = "OK")
                                    ' Focus leaves the name box first, as a user's click does, so its caret is gone before
                                    ' the window beneath repaints: Mono can crash when one thread ends a caret that another draws.
                                    ok.Focus()
                                    ok.PerformClick()
                                End Sub
    End Sub

    Private Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim found As New List(Of Control)
        For Each child As Control In parent.Controls
            found.Add(child)
            found.AddRange(AllControls(child))
        Next
        Return found
    End Function

    ''' <summary>Puts the files in the list, chooses the mode as a user does (which rebuilds the
    ''' extension list), starts and waits.</summary>
    Public Sub Encode(ByVal f As Form1, ByVal mode As String, ByVal ParamArray files() As String)
        f.ListBox1.Items.AddRange(files)
        f.ComboBox1.Text = mode
        StartAndWait(f)
    End Sub

    ''' <summary>Opens the settings panel as a user does and gives a value to a field
    ''' through its button.</summary>
    Public Sub SetValue(ByVal f As Form1, ByVal field As Control, ByVal value As String, ByVal button As Button)
        If f.settings.Text = "Paramètres >>" Then f.settings.PerformClick()
        field.Text = value
        button.PerformClick()
    End Sub

    ''' <summary>Raises a control's event as Windows Forms does, through its protected On... method.</summary>
    Public Sub Raise(ByVal control As Control, ByVal method As String, ByVal args As EventArgs)
        control.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, New Object() {args})
    End Sub

    ''' <summary>What a drop of these files or folders from a file manager carries.</summary>
    Public Function Dropping(ByVal ParamArray paths() As String) As DragEventArgs
        Return New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
    End Function

    ''' <summary>The next Form3 gets these in and out points (h, min, s, ms each) typed into
    ''' its boxes, and OK.</summary>
    Public Sub InAndOut(ByVal ParamArray points() As Integer)
        Dialogs("Form3") = Sub(window)
                               Dim boxes() As String = {"h1", "m1", "s1", "ms1", "h2", "m2", "s2", "ms2"}
                               For i As Integer = 0 To 7
                                   window.Controls(boxes(i)).Text = points(i).ToString()
                               Next
                               CType(window.Controls("ok"), Button).PerformClick()
                           End Sub
    End Sub

    ''' <summary>The duration of a media file in seconds, as ffprobe reads it.</summary>
    Public Function Duration(ByVal file As String) As Double
        Return Double.Parse(Run("ffprobe", "-v error -show_entries format=duration -of csv=p=0 """ & file & """").Trim(), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>DNxHD 120 of an interlaced then a progressive clip, the first one's output there
    ''' before (replaced, as Yes answers): "1" for each output whose first frame is interlaced,
    ''' "0" for one that is not.</summary>
    Public Function InterlacingOfABatch(ByVal folder As String) As String()
        Dim dir As String = NewFolder(folder)
        Dim interlacedClip As String = MakeClip(dir, "entrelace.mov", 1, "-s 1920x1080 -c:v mpeg2video -flags +ildct+ilme -top 1")
        Dim progressiveClip As String = MakeClip(dir, "progressif.mov", 1, "-s 1920x1080 -pix_fmt yuv420p")
        File.WriteAllText(Path.Combine(dir, "entrelace_DNxHD_120.mov"), "ancien")
        OnForm(Sub(f)
                   Encode(f, "DNxHD 120", interlacedClip, progressiveClip)
                   Assert.Equal("Encodage en DNxHD 120 terminé !", f.boxencode.Text)
               End Sub)
        Return {"entrelace", "progressif"}.Select(Function(name) Run("ffprobe", "-v error -select_streams v -show_entries frame=interlaced_frame -read_intervals %+#1 -of csv=p=0 """ & Path.Combine(dir, name & "_DNxHD_120.mov") & """").Trim()).ToArray()
    End Function

    ''' <summary>The first image of what a mode writes (output) from a still clip with 10:00:00:00
    ''' burnt in, once from the whole clip and once cut at the in and out points given (h, min, s,
    ''' ms each); choose picks the mode and opens its settings.</summary>
    Public Function FirstImagesWithTimecode(ByVal folder As String, ByVal output As String, ByVal choose As Action(Of Form1), ByVal ParamArray points() As Integer) As String()
        Dim images As New List(Of String)
        For Each cut As Boolean In {False, True}
            Dim dir As String = NewFolder(folder & cut.ToString())
            Dim clip As String = MakeClip(dir, "fixe.mkv", 3, "-vf drawbox=c=blue:t=fill -c:v ffv1")
            If cut Then InAndOut(points)
            OnForm(Sub(f)
                       f.ListBox1.Items.Add(clip)
                       choose(f)
                       Form2.tc.Checked = True
                       Form2.tc1.Text = "10"
                       Form2.Button8.PerformClick()
                       Form2.inandout.Checked = cut
                       StartAndWait(f)
                   End Sub)
            images.Add(Run("ffmpeg", "-v error -i """ & Path.Combine(dir, output) & """ -frames:v 1 -an -f md5 -"))
        Next
        Return images.ToArray()
    End Function

    ''' <summary>Runs the action with tests/bureau/xdg-open first on the PATH, which only notes the
    ''' folder it is given (a desktop opens it in its file manager), and returns the folders noted.</summary>
    Public Function FoldersOpened(ByVal action As Action) As String()
        Dim noted As String = Path.Combine(NewFolder("ouverts"), "ouverts")
        Dim before As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Root & "/002_FFMPEG/tests/bureau:" & before)
        Environment.SetEnvironmentVariable("OUVERTS", noted)
        Try
            action()
        Finally
            Environment.SetEnvironmentVariable("PATH", before)
        End Try
        Return If(File.Exists(noted), File.ReadAllLines(noted), New String() {})
    End Function

    Public Function Shown() As String()
        SyncLock Messages
            Return Messages.ToArray()
        End SyncLock
    End Function

    Private Sub Watch()
        Do
            Thread.Sleep(100)
            Try
                Dim open(Application.OpenForms.Count - 1) As Form
                CType(Application.OpenForms, ICollection).CopyTo(open, 0)
                For Each window As Form In open
                    If window Is Nothing OrElse Not window.Visible OrElse Not window.Modal Then Continue For
                    Dim kind As String = window.GetType().Name
                    If kind = "MessageBoxForm" Then
                        Dim text As String = CStr(window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window))
                        Dim buttons As MessageBoxButtons = CType(window.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window), MessageBoxButtons)
                        Dim answer As DialogResult = If(buttons = MessageBoxButtons.YesNo OrElse buttons = MessageBoxButtons.YesNoCancel, DialogResult.Yes, DialogResult.OK)
                        For Each pair In Answers.ToArray()
                            If text.Contains(pair.Key) OrElse window.Text.Contains(pair.Key) Then answer = pair.Value
                        Next
                        SyncLock Messages
                            Messages.Add(window.Text & "|" & text)
                        End SyncLock
                        Thread.Sleep(Hold)
                        window.Invoke(Sub() window.DialogResult = answer)
                    Else
                        For Each pair In Dialogs.ToArray()
                            If kind.Contains(pair.Key) Then
                                Dialogs.Remove(pair.Key)
                                window.Invoke(Sub() pair.Value.Invoke(window))
                            End If
                        Next
                    End If
                Next
            Catch ex As Exception
            End Try
        Loop
    End Sub
End Module
