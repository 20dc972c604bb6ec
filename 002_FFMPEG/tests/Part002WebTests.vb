Imports System.Net
Imports System.Net.Sockets

''' <summary>Part 002's Web vidéo mode, against a made clip served by a local web server on
''' 127.0.0.1.</summary>
Public Class Part002WebTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own site folder, which holds the clip.mp4 the server offers.
    ''' </summary>
    Private ReadOnly served As String = NewFolder("site")
    Private ReadOnly server As Process
    Private ReadOnly address As String

    Public Sub New()
        MakeClip(served, "clip.mp4")
        ' Port 0 lets the system pick a free port, and the listener is stopped at once so that
        ' python3 can bind it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' Python's file server, answering a missing file with the standard reason "Not Found".
        Dim info As New ProcessStartInfo("python3", "-c ""import functools, http.server as h" & vbLf &
            "class H(h.SimpleHTTPRequestHandler):" & vbLf &
            "    def send_error(self, code, message=None, explain=None): super().send_error(code)" & vbLf &
            "h.test(HandlerClass=functools.partial(H, directory='" & served & "'), port=" & port & ", bind='127.0.0.1')""")
        ' UseShellExecute must be False for stderr to be redirected.
        info.UseShellExecute = False
        info.RedirectStandardError = True
        server = Process.Start(info)
        ' The trailing slash lets file names be appended directly to the address.
        address = "http://127.0.0.1:" & port & "/"
        ' The loop makes up to 100 tries 50 ms apart, about 5 seconds, until a connection
        ' succeeds; a refused one throws SocketException. After the last failure the constructor
        ' returns anyway.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(50)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' xUnit disposes each instance after its test, so each server lasts for one test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    ''' <summary>Downloads from the address with the Form6 choice given, into a chosen folder.</summary>
    Private Function Download(ByVal url As String, ByVal choice As String, Optional ByVal outputs As String = Nothing) As String
        ' Form6 is answered by filling adresse, checking the radio named by choice and clicking
        ' ok. Without a folder argument, one is named from the choice, such as webgarder.
        If outputs Is Nothing Then outputs = NewFolder("web" & choice)
        ChooseInDialog(outputs)
        Dialogs("Form6") = Sub(window)
                               window.Controls("adresse").Text = url
                               CType(window.Controls(choice), RadioButton).Checked = True
                               CType(window.Controls("ok"), Button).PerformClick()
                           End Sub
        OnForm(Sub(f)
                   f.ComboBox1.Text = "Web vidéo"
                   f.CheckBox3.Checked = True
                   StartAndWait(f)
                   ' Only a clip.mp4 address should end in "Téléchargement terminé !"; the failure
                   ' message joins the status with every box shown.
                   Assert.True(If(url.EndsWith("clip.mp4"), "Téléchargement terminé !", "Encodage annulé") = f.boxencode.Text, f.boxencode.Text & " : " & String.Join(" / ", Shown()))
               End Sub)
        Return outputs
    End Function

    <Fact>
    Public Sub Web_video_is_downloaded_into_the_destination_and_asks_before_overwriting()
        Dim outputs As String = Download(address & "clip.mp4", "garder")
        Assert.Equal(New FileInfo(Path.Combine(served, "clip.mp4")).Length, New FileInfo(Path.Combine(outputs, "clip.mp4")).Length)
        Assert.False(Directory.Exists(Path.Combine(outputs, "temp")))
        ' Text replaces the first copy so that the second download meets an existing clip.mp4;
        ' afterwards the file must match the served size again.
        File.WriteAllText(Path.Combine(outputs, "clip.mp4"), "ancienne copie")
        Download(address & "clip.mp4", "garder", outputs)
        Assert.Contains("Le fichier clip.mp4 existe déjà|Voulez-vous écraser le fichier ?", Shown())
        Assert.Equal(New FileInfo(Path.Combine(served, "clip.mp4")).Length, New FileInfo(Path.Combine(outputs, "clip.mp4")).Length)
        Assert.False(Directory.Exists(Path.Combine(outputs, "temp")))
    End Sub

    <Fact>
    Public Sub Web_video_can_be_kept_as_mp3()
        Dim outputs As String = Download(address & "clip.mp4", "enmp3")
        ' With enmp3, the folder must end up holding clip.mp3 alone.
        Assert.Equal({"clip.mp3"}, Directory.GetFiles(outputs).Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub A_wrong_web_address_says_so()
        ' The server answers absent.mp4 with a 404, and the run ends in "Encodage annulé".
        Download(address & "absent.mp4", "garder")
        Assert.Contains("Erreur de téléchargement|URL invalide", Shown())
        ' Where nothing answers, the downloader gives no file name and the run ends.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim closed As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' Stop freed the port, so nothing listens there.
        Download("http://127.0.0.1:" & closed & "/video.mp4", "garder")
    End Sub
End Class
