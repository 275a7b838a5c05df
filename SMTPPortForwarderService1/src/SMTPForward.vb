Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.Win32
Public Class SMTPForward
    Inherits System.ServiceProcess.ServiceBase
    Friend WithEvents CheckTimer As System.Timers.Timer
#Region " Windows Service Fields "
    Private Shared usersconnected As Integer = 0
    Private Const portnumber = 25
    Dim a As Object = 0
    Dim Reg1 As RegistryKey = Registry.LocalMachine
    Dim Reg2 As RegistryKey = Reg1.OpenSubKey("Software\\Torrolio\\SMTPForward")
    ''' <summary>
    ''' The key must exist when the service object is built, and AppLoc must end in a backslash,
    ''' because paths below are joined without one.
    ''' </summary>
    Dim AppLoc As String = Reg2.GetValue("AppLoc")
    Dim RecDataC(0) As String 'stores all data recieved
    Dim currusers As Integer ' stores total connected users
    Dim sendBytes(0) As Byte 'stores bytes to send from server ->client
    Dim RecData(0) As Byte ' stores raw bytes from the recieved data
    Dim TCPData(0) As String 'stores the actual tcp raw data in string format
    Dim MailFrom(0) As String
    Dim RcptTo(0) As String
    Dim MailData(0) As String
    Dim RecievingData(0) As Boolean
    Const vbcr As Char = Chr(13)
    Const vblf As Char = Chr(10)
    Const vbcrlf As String = vbCr & vbLf
    Private i As Integer
    Private iz As Integer
    Dim foundOpen As Integer = 0
    Dim _Conn = 0
    Dim zz = 0
    Dim x As Object
    'initialize server listening variable to true
    Dim Listening As Boolean
    'initialize showing to false because we aren't showing anything
    Dim showing As Boolean = False

    ''' <summary>
    ''' This listens on every local address on port 25, the standard SMTP port.
    ''' </summary>
    Private Server1 As New Server(System.Net.IPAddress.Any, portnumber)
    Dim Mailer As New Mailer
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Service Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        ' ServiceBase.Run blocks until every service in this list has stopped.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SMTPForward}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

#Region " Component Designer generated code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'SMTPForward
        '
        Me.ServiceName = "SMTPForward"

    End Sub

#End Region

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Clean up any resources being used.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' OnStart:  Put startup code here
    '  - Start threads, get inital data, etc.

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim frwrd As String
        Dim LogCreate, LogPath As Object, bytlogcreate() As Byte
        Dim dirlog As DirectoryInfo
        Dim LogAppend As IO.FileStream
        Dim RegCheck As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "LICENSE_KEY_PLACEHOLDER", "SPF1", 0)


        ' RC results 100 and 101 write a log line and end the process through End, before any
        ' folder, stats file or listener is set up.
        If RegCheck.RC() = 100 Or RegCheck.RC() = 101 Then
            frwrd = "[" & Date.Now & "] - SERVICE STARTED" & vbCrLf

            LogCreate = AppLoc & "LOGFILE.TXT"

            ' FileMode.Append creates the log file if it is missing.
            LogAppend = New IO.FileStream(LogCreate, FileMode.Append)
            ' ASCII encoding turns any non-ASCII character in the timestamp into "?".
            bytlogcreate = System.Text.Encoding.ASCII.GetBytes(frwrd)
            LogAppend.Write(bytlogcreate, 0, bytlogcreate.Length)
            LogAppend.Close()
            End
        End If

        Listening = True
        showing = False
        '-------------- create a file to hold stats -------------------------
        frwrd = "0"
        LogCreate = AppLoc & "stats.dat"
        ' FileMode.Create truncates, so the stats file is reset to "0" on every start.
        LogAppend = New IO.FileStream(LogCreate, FileMode.Create)
        bytlogcreate = System.Text.Encoding.ASCII.GetBytes(frwrd)
        LogAppend.Write(bytlogcreate, 0, bytlogcreate.Length)
        LogAppend.Close()
        '--------------------------------------------------------------------

        'Set up QUEUE AND OUTBOX DIRECTORIES
        If Not System.IO.Directory.Exists(AppLoc & "OUTBOX") Then
            ' Windows paths ignore case, so this is the same OutBox folder the Mailer watches. It
            ' must exist before Mailer.StartServer, because the watcher rejects a missing path.
            dirlog = System.IO.Directory.CreateDirectory(AppLoc & "OUTBOX")
        End If

        ' The Mailer moves files into this folder, so it must also exist before the Mailer starts.
        If Not System.IO.Directory.Exists(AppLoc & "QUEUE") Then
            dirlog = System.IO.Directory.CreateDirectory(AppLoc & "QUEUE")
        End If

        ''------------------------------------------------------------------
        frwrd = "[" & Date.Now & "] - SERVICE STARTED" & vbCrLf

        LogCreate = AppLoc & "LOGFILE.TXT"

        LogAppend = New IO.FileStream(LogCreate, FileMode.Append)
        bytlogcreate = System.Text.Encoding.ASCII.GetBytes(frwrd)
        LogAppend.Write(bytlogcreate, 0, bytlogcreate.Length)
        LogAppend.Close()
        Server1.StartServer()
        Mailer.StartServer()

    End Sub

    Protected Overrides Sub OnStop()
        Dim LogCreate, LogPath As Object, bytlogcreate() As Byte
        Dim frwrd As Object
        '------------------------------------------------------------------
        frwrd = "[" & Date.Now & "] - SERVICE STOPPED" & vbCrLf

        LogCreate = AppLoc & "LOGFILE.TXT"

        ' The stop is logged before the listener and the mailer are stopped.
        Dim LogAppend As New IO.FileStream(LogCreate, FileMode.Append)
        bytlogcreate = System.Text.Encoding.ASCII.GetBytes(frwrd)
        LogAppend.Write(bytlogcreate, 0, bytlogcreate.Length)
        LogAppend.Close()
        Server1.StopServer()
        Mailer.StopServer()
    End Sub


End Class
