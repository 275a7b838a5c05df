Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32
Imports SMTP_Port_Forwarder_Service_1
Imports Xunit

' The classes share one registry key and the licence tests show forms, so nothing runs at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Settings
    ''' <summary>Points the service's AppLoc at a new empty folder and returns it.</summary>
    Public Function NewAppLoc() As String
        Dim AppLoc As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "/"
        Directory.CreateDirectory(AppLoc)
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\Torrolio\\SMTPForward")
        Key.SetValue("AppLoc", AppLoc)
        ' A child process reads the registry from disk.
        Key.Flush()
        Return AppLoc
    End Function

    ''' <summary>Points ListenIP and ListenPort at a free port on 127.0.0.1 and returns the port.</summary>
    Public Function NewListenPort() As Integer
        Dim Free As New TcpListener(IPAddress.Loopback, 0)
        Free.Start()
        Dim Port As Integer = CType(Free.LocalEndpoint, IPEndPoint).Port
        Free.Stop()
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\Torrolio\\SMTPForward")
        Key.SetValue("ListenIP", "127.0.0.1")
        Key.SetValue("ListenPort", Port.ToString())
        Return Port
    End Function

    ''' <summary>Waits until each session has taken itself off the count in stats.dat, and returns the count.</summary>
    Public Function StatsOnceEnded(ByVal AppLoc As String) As String
        Dim Stats As String = ""
        Dim Waited As Integer
        Do
            Threading.Thread.Sleep(100)
            Waited += 1
            Try
                Stats = File.ReadAllText(AppLoc & "stats.dat")
            Catch ex As IOException
            End Try
        Loop Until Stats = "0" Or Waited = 100
        Return Stats
    End Function

    ''' <summary>Runs a program from the test's output folder and returns it once it has ended.</summary>
    Public Function RunHere(ByVal Program As String, ByVal Args As String) As Process
        Dim Info As New ProcessStartInfo(Program, Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Info.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim Run As Process = Process.Start(Info)
        If Not Run.WaitForExit(60000) Then Run.Kill() : Run.WaitForExit()
        Return Run
    End Function
End Module

''' <summary>
''' One SMTP session with a Server that is built and started as SMTPForward does, on the
''' ListenIP and ListenPort from the registry. The out box is made here: on Linux the service's
''' OUTBOX is another folder than SMTPProcessor's Outbox.
''' </summary>
Public Class MailSession
    Public AppLoc As String
    Public Replies As New List(Of String)
    Public StatsDuring As String
    Public StatsAfter As String

    Public Sub New()
        AppLoc = NewAppLoc()
        Directory.CreateDirectory(AppLoc & "Outbox")
        Dim Port As Integer = NewListenPort()
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\Torrolio\\SMTPForward\\Domains\\example.com")
        Key.SetValue("IP", "127.0.0.1")
        Key.SetValue("Port", "2526")

        Dim Server1 As New Server(IPAddress.Any, 25)
        Server1.StartServer()
        Using Client As New TcpClient("127.0.0.1", Port)
            Dim Reader As New StreamReader(Client.GetStream())
            Dim Writer As New StreamWriter(Client.GetStream())
            Writer.AutoFlush = True
            Writer.NewLine = vbCrLf
            Replies.Add(Reader.ReadLine())
            StatsDuring = File.ReadAllText(AppLoc & "stats.dat")
            For Each Line As String In New String() {"HELO client", "MAIL FROM:<old@sender.com>", "RSET", "MAIL FROM:<me@sender.com>", "RCPT TO:<you@example.com>", "RCPT TO: <them@nowhere.org>", "DATA", "Hello there" & vbCrLf & "Second line" & vbCrLf & ".", "MAIL FROM:<me@sender.com>", "RCPT TO:<them@example.com>", "DATA", "Again" & vbCrLf & ".", "VRFY you", "QUIT"}
                Writer.WriteLine(Line)
                Replies.Add(Reader.ReadLine())
            Next
        End Using
        StatsAfter = StatsOnceEnded(AppLoc)
        Server1.StopServer()
    End Sub

    ''' <summary>The queued file of the message whose end drew the given reply.</summary>
    Public Function Queued(Optional ByVal Reply As Integer = 8) As String
        Return AppLoc & "Outbox/" & Replies(Reply).Split(" "c).Last() & ".fm"
    End Function
End Class

Public Class MailTests
    Implements IClassFixture(Of MailSession)
    Private Session As MailSession

    Public Sub New(ByVal Session As MailSession)
        Me.Session = Session
    End Sub

    <Fact>
    Public Sub TakesMailAndWritesItToTheOutBox()
        Dim Codes = Session.Replies.Select(Function(R) Left(R, 3)).ToArray()
        Assert.Equal(New String() {"220", "250", "250", "250", "250", "250", "250", "354", "250", "250", "250", "354", "250", "500", "221"}, Codes)
        Assert.Equal("1", Session.StatsDuring)
        Assert.Equal("0", Session.StatsAfter)
        ' RSET dropped the first sender; the .tmp was renamed when the data ended.
        Assert.Equal(New String() {"MAIL FROM:<me@sender.com>", "RCPT TO:<you@example.com>", "RCPT TO: <them@nowhere.org>", "<!--MESSAGE-->", "Hello there", "Second line"}, File.ReadAllLines(Session.Queued()))
        ' A second message in the same session gets a file of its own.
        Assert.Equal(New String() {"MAIL FROM:<me@sender.com>", "RCPT TO:<them@example.com>", "<!--MESSAGE-->", "Again"}, File.ReadAllLines(Session.Queued(12)))
        Assert.Empty(Directory.GetFiles(Session.AppLoc & "Outbox", "*.tmp"))
        Dim Log As String = File.ReadAllText(Session.AppLoc & "LOGFILE.TXT")
        Assert.Contains("] - CONNECTION FROM 127.0.0.1", Log)
        Assert.Contains("] - [127.0.0.1] - SENT WELCOME MSG", Log)
        Assert.Contains("] - [127.0.0.1] - RECIEVED INPUT: VRFY you" & vbCrLf, Log)
        Assert.Contains("] - REPLIED: 221 ", Log)
    End Sub

    <Fact>
    Public Sub RoutesEachRecipientOfTheQueuedFile()
        Dim FileName As String = Session.Queued()
        Dim Sender As New SMTPSender(FileName)
        Dim Recipients() As Object = Sender.GetRecipients(FileName)
        Assert.Equal("<you@example.com>", Recipients(0))
        Assert.Equal("<them@nowhere.org>", Recipients(1))
        Assert.Equal("<me@sender.com>", Field(Sender, "_From"))
        Assert.Equal("Hello there" & Environment.NewLine & "Second line" & Environment.NewLine, Field(Sender, "MsgBody"))
        Assert.Equal("example.com", Sender.GetDomainPart(Recipients(0)))
        Assert.Equal("127.0.0.1", Sender.GetDomainIP("example.com"))
        Assert.Equal("2526", Sender.GetDomainPort("example.com"))
        Assert.Equal("", Sender.GetDomainIP(Sender.GetDomainPart(Recipients(1))))
        Assert.Equal("", Sender.GetDomainPort("nowhere.org"))
    End Sub

    Private Function Field(ByVal Sender As SMTPSender, ByVal Name As String) As Object
        Return GetType(SMTPSender).GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Sender)
    End Function
End Class

Public Class ServiceTests
    <Fact>
    Public Sub InstallutilRunsProjectInstaller()
        Dim Run As Process = RunHere("mono", "/usr/lib/mono/4.5/installutil.exe SMTPPortForwarderService1.exe")
        Assert.Contains("OnAfterInstall", Run.StandardOutput.ReadToEnd())
        Assert.Equal(0, Run.ExitCode)
        Run = RunHere("mono", "/usr/lib/mono/4.5/installutil.exe /u SMTPPortForwarderService1.exe")
        Assert.Contains("OnAfterUninstall", Run.StandardOutput.ReadToEnd())
        Assert.Equal(0, Run.ExitCode)
    End Sub

    <Fact>
    Public Sub StartWithoutLicenceLogsAndEnds()
        Dim AppLoc As String = NewAppLoc()
        Dim Service As Process = RunHere("mono-service", "--debug -l:" & AppLoc & "service.lock SMTPPortForwarderService1.exe")
        ' End makes it exit 0; a kill after the wait would not.
        Assert.Equal(0, Service.ExitCode)
        Assert.Matches("^\[.*\] - SERVICE STARTED\r\n$", File.ReadAllText(AppLoc & "LOGFILE.TXT"))
        Assert.False(Directory.Exists(AppLoc & "OUTBOX"))
    End Sub
End Class

Public Class ServerTests
    <Fact>
    Public Sub CountsSessionsPastNineThatOpenAndCloseAtOnce()
        Dim AppLoc As String = NewAppLoc()
        Directory.CreateDirectory(AppLoc & "Outbox")
        Dim Port As Integer = NewListenPort()
        Dim Server1 As New Server(IPAddress.Any, 25)
        Server1.StartServer()
        Dim Clients As New List(Of TcpClient)
        For I As Integer = 1 To 11
            Clients.Add(New TcpClient("127.0.0.1", Port))
        Next
        ' A greeting comes once its session is counted. The sessions log at once.
        For Each Client As TcpClient In Clients
            Client.ReceiveTimeout = 10000
            Assert.StartsWith("220 ", New StreamReader(Client.GetStream()).ReadLine())
        Next
        Assert.Equal("11", File.ReadAllText(AppLoc & "stats.dat"))
        For Each Client As TcpClient In Clients
            Client.Close()
        Next
        Assert.Equal("0", StatsOnceEnded(AppLoc))
        Server1.StopServer()
    End Sub

    <Fact>
    Public Sub StartServerFailsWhenThePortIsTaken()
        NewAppLoc()
        Dim Taken As New TcpListener(IPAddress.Loopback, 0)
        Taken.Start()
        Registry.LocalMachine.CreateSubKey("Software\\Torrolio\\SMTPForward").SetValue("ListenPort", CType(Taken.LocalEndpoint, IPEndPoint).Port.ToString())
        Dim Server1 As New Server(IPAddress.Any, 25)
        Assert.ThrowsAny(Of SocketException)(Sub() Server1.StartServer())
        Taken.Stop()
    End Sub
End Class
