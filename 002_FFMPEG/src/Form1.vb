' Declares the fields of a Windows Forms window built on a DotNetBar Office 2007 style form. These
' fields cover its controls, a set of BackgroundWorker components, a Timer and several Process
' objects that live as long as the form. The controls, workers and Timer are declared WithEvents,
' so handlers in the class can bind to their events with Handles clauses once InitializeComponent
' assigns them. Plain string and Boolean fields hold state that those handlers share, and the
' Public Shared fields expose values across every Form1 instance and to other classes. The
' constructor and Dispose follow the designer pattern of building the component tree and later
' releasing it through the components container.
Imports System.IO.Directory
Imports System.Diagnostics.Process
Imports System.Text
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar
Imports Microsoft.WindowsAPICodePack.Shell
Imports Microsoft.WindowsAPICodePack.Shell.PropertySystem

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Holds components registered during initialization, so that Dispose can release all of them
    ''' in one call; it is skipped when it is still Nothing.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents etat As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' Declaring each BackgroundWorker WithEvents lets its DoWork, ProgressChanged and
    ''' RunWorkerCompleted handlers attach through Handles clauses; each field stays Nothing until
    ''' it is assigned.
    ''' </summary>
    Friend WithEvents bw As System.ComponentModel.BackgroundWorker
    Friend WithEvents AC3 As System.ComponentModel.BackgroundWorker
    Friend WithEvents DNxHD120 As System.ComponentModel.BackgroundWorker
    Friend WithEvents DNxHD185X As System.ComponentModel.BackgroundWorker
    Friend WithEvents DV As System.ComponentModel.BackgroundWorker
    Friend WithEvents h264_TBD As System.ComponentModel.BackgroundWorker
    Friend WithEvents h264_BD As System.ComponentModel.BackgroundWorker
    Friend WithEvents h264_DS As System.ComponentModel.BackgroundWorker
    Friend WithEvents h264_THD As System.ComponentModel.BackgroundWorker
    Friend WithEvents Loudness As System.ComponentModel.BackgroundWorker
    Friend WithEvents Vignettes As System.ComponentModel.BackgroundWorker
    Friend WithEvents settings As System.Windows.Forms.Button
    Friend WithEvents h264_parametrable As System.ComponentModel.BackgroundWorker
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents dest As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents demarrer As System.Windows.Forms.Button
    Friend WithEvents vider As System.Windows.Forms.Button
    Friend WithEvents cancel As System.Windows.Forms.Button
    Friend WithEvents parcourir As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents encodage As System.Windows.Forms.GroupBox
    Friend WithEvents choix As System.Windows.Forms.GroupBox
    Friend WithEvents destination As System.Windows.Forms.GroupBox
    Friend WithEvents ffmpeg As System.Windows.Forms.TextBox
    Friend WithEvents wave As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents fencode As System.Windows.Forms.Label
    Friend WithEvents Timelapse As System.ComponentModel.BackgroundWorker
    Friend WithEvents slash As System.Windows.Forms.Label
    Friend WithEvents proreshq As System.ComponentModel.BackgroundWorker
    Friend WithEvents prores As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents dvd As System.ComponentModel.BackgroundWorker
    Friend WithEvents progress As System.ComponentModel.BackgroundWorker
    Friend WithEvents boxencode As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents showffmpeg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DNxHD36 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ProgressBar1 As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents ToolStripStatusLabel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripSplitButton1 As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents ffmpegshow As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handler can update controls
    ''' directly, unlike code running inside a BackgroundWorker's DoWork.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents remaining As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tempsrestant As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents metadata As System.ComponentModel.BackgroundWorker
    Friend WithEvents framedata As System.ComponentModel.BackgroundWorker
    Friend WithEvents jpeg As System.ComponentModel.BackgroundWorker
    Friend WithEvents mp3 As System.ComponentModel.BackgroundWorker
    Friend WithEvents info As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mediainfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents rip As System.ComponentModel.BackgroundWorker
    Friend WithEvents youtube As System.ComponentModel.BackgroundWorker
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents filter As System.Windows.Forms.Label
    Friend WithEvents ripcd As System.ComponentModel.BackgroundWorker

    Dim cancelled As Boolean = False
    ''' <summary>
    ''' Each Process field is initialized as the form is constructed, before the constructor body
    ''' runs, so it already refers to an object when any handler first reads it.
    ''' </summary>
    Dim objdata As New Process
    Dim objProcess As New Process
    Dim objframe As New Process
    Dim objinfo As New Process
    Dim objinfo2 As New Process
    Dim objdvd As New Process
    Dim objburn As New Process
    Dim objrip As New Process
    Dim objripcd As New Process
    Dim objweb As New Process
    Dim entrelace As String
    Dim tff As String 'TFF or BFF
    Dim cropheight As String
    Dim cropwidth As String
    Dim croppixels As String
    Dim nom As String = "Shutter Encoder Minomex (Version 6)"
    ''' <summary>
    ''' Shared fields have one value for the whole application, reached as Form1.duree without an
    ''' instance, and that value persists across Form1 instances.
    ''' </summary>
    Public Shared duree As String
    ''' <summary>
    ''' Binds to the ANSI entry point of the Windows MCI API. The call sends the command text and
    ''' writes any reply into retour, which the caller must size to at least tailleretour
    ''' characters. It returns zero on success or an MCI error code otherwise, and fenetre is a
    ''' window handle for notify messages, 0 for none.
    ''' </summary>
    Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal commande As String, ByVal retour As String, ByVal tailleretour As Integer, ByVal fenetre As Integer) As Integer
    Public Shared tc As String
    Public Shared check As Boolean
    Dim disk As String
    Public Shared drive As String
    Dim webname As String
    Dim webnameext As String

    ''' <summary>
    ''' InitializeComponent must run first, because until it assigns the WithEvents fields they are
    ''' Nothing and no Handles-bound event is attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally ensures the base form releases its own resources even if disposing the container
        ' throws.
        Try
            ' disposing is False when the call comes from the finalizer, where other managed
            ' objects may already be finalized, so the container is disposed only on an explicit
            ' Dispose.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
