' Takes spooled mail and forwards it to per-domain relays, and runs a TCP listener that gives each
' accepted connection its own processing thread. SMTPSender reads a spool file with a MAIL FROM
' line, then RCPT TO lines up to a "<!--MESSAGE-->" marker, then the body. It looks up an IP and
' Port for each recipient's domain in the registry and starts one SMTPDoSend per recipient. Server
' reads its listen address from the registry, resets a connection count in stats.dat to 0 when
' built, and raises that count on each accepted connection. StartServer creates the listener that
' StopServer later stops.
Imports System.IO
Imports System.Text
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32

Friend Class SMTPSender
    Dim FileName As String
    Private _socket As Socket
    Private _quitRequested As Boolean = False
    Private _dataPartStarted As Boolean = False
    Private _messageID As Guid = System.Guid.NewGuid()
    Private _outputStream As StreamWriter
    ''' <summary>
    ''' _From and MsgBody are filled by GetRecipients, and SendOut passes them to every SMTPDoSend,
    ''' so GetRecipients must run first.
    ''' </summary>
    Dim _From As String
    Dim MsgBody As String

    Public Sub SendOut()

        Dim WF As New WriteFiles
        ' A result code of 100 or 101 logs an error and ends the whole process with End, before
        ' the spool file is read or renamed.
        Dim Regv As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "PRODUCT_KEY_PLACEHOLDER", "SPF1", 0)
        If Regv.RC = 100 Or Regv.RC = 101 Then
            WF.WriteLog("[ERROR 100]")
            End
        End If

        Dim RecipList() As Object

        ' This runs before the rename because GetRecipients opens the file under its original
        ' name.
        RecipList = GetRecipients(FileName)
        File.Move(FileName, FileName & ".processing")

        Dim Domain
        Dim IP
        Dim Port
        Dim RI
        Dim Sends As New Dictionary(Of Thread, SMTPDoSend)

        For RI = 0 To UBound(RecipList)

            Domain = GetDomainPart(RecipList.GetValue(RI))
            IP = GetDomainIP(Domain)
            Port = GetDomainPort(Domain)

            ' Both values come from the same per-domain registry key. If that key is absent both
            ' are empty, the recipient gets no send, and it cannot stop the file from being
            ' deleted.
            If IP <> "" And Port <> "" Then
                Try
                    Dim sender As SMTPDoSend
                    sender = New SMTPDoSend(IP, Port, _From, RecipList.GetValue(RI), MsgBody)
                    ' Each recipient gets its own thread, and SendOut waits for all of them below.
                    Dim sendThread As New Thread(AddressOf sender.Send)
                    sendThread.Start()
                    Sends.Add(sendThread, sender)
                Catch exception As Exception
                    ' Exception occurred while trying to start thread
                    WF.WriteErrorLog("ERROR OCCURRED BEFORE STARTING THREAD: " + exception.Message + vbCrLf + "SOURCE: " + exception.Source + vbCrLf + "METHOD: " + CInt(exception.TargetSite.Attributes).ToString + vbCrLf + "OTHER INFO: " + exception.StackTrace)
                End Try
            End If

        Next

        ' The file is kept, as .processing, unless every send that was started got its mail taken.
        Dim Delivered As Boolean = True
        For Each S As KeyValuePair(Of Thread, SMTPDoSend) In Sends
            ' Join blocks until the send thread ends, so Sent is read only after it has finished.
            S.Key.Join()
            Delivered = Delivered And S.Value.Sent
        Next
        If Delivered Then File.Delete(FileName & ".processing")

    End Sub


    Public Function GetDomainPart(ByVal Address)
        Dim AtSign As Object
        AtSign = InStr(Address, "@")
        GetDomainPart = Replace(Mid(Address, AtSign + 1, Len(Address) - AtSign), ">", "")

    End Function

    ''' <summary>
    ''' Opens the subkey named after the domain under the product's Domains key and returns its IP
    ''' value. A missing subkey gives an empty string.
    ''' </summary>
    Public Function GetDomainIP(ByVal DomainName)

        Dim NetReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim OReg As Microsoft.Win32.RegistryKey = NetReg.OpenSubKey("Software\\Torrolio\\SMTPForward\\Domains\\" & DomainName)

        If OReg Is Nothing Then
            GetDomainIP = ""
        Else
            GetDomainIP = OReg.GetValue("IP")
        End If

    End Function
    ''' <summary>
    ''' Same lookup as GetDomainIP, but returns the Port value.
    ''' </summary>
    Public Function GetDomainPort(ByVal DomainName)

        Dim NetReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim OReg As Microsoft.Win32.RegistryKey = NetReg.OpenSubKey("Software\\Torrolio\\SMTPForward\\Domains\\" & DomainName)

        If OReg Is Nothing Then
            GetDomainPort = ""
        Else
            GetDomainPort = OReg.GetValue("Port")
        End If

    End Function

    ''' <summary>
    ''' ReturnArr starts with one slot, and each recipient adds a slot before filling index
    ''' RecipCount. Two RCPT lines therefore give an array of three, with entries at 0 and 1 and
    ''' index 2 left empty.
    ''' </summary>
    Public Function GetRecipients(ByVal MailFile)

        Dim ReturnArr(0)
        Dim NextLine
        Dim RecipChk As Object = True
        Dim FileRead As StreamReader
        FileRead = File.OpenText(MailFile)

        'NEXT LINE SHOULD BE FROM
        Dim RecipCount
        _From = FileRead.ReadLine
        _From = Replace(Replace(_From, "MAIL FROM:", ""), " ", "")
        RecipCount = 0
        Do While RecipChk = True
            NextLine = FileRead.ReadLine()
            If NextLine <> "<!--MESSAGE-->" Then
                ReDim Preserve ReturnArr(ReturnArr.GetUpperBound(0) + 1)
                ReturnArr(RecipCount) = Replace(Replace(NextLine, "RCPT TO:", ""), " ", "")
                RecipCount = RecipCount + 1
            Else
                RecipChk = False
            End If
        Loop

        ' Everything after the marker line, to the end of the file, becomes the message body.
        MsgBody = FileRead.ReadToEnd
        FileRead.Close()


        GetRecipients = ReturnArr

    End Function
    Public Sub New(ByVal _FileName)
        FileName = _FileName
    End Sub
    Public Sub New()
    End Sub
End Class

''' <remarks>Main server class.</remarks>
Public Class Server
    Private _port As Integer
    Private _serverAddress As System.Net.IPAddress
    Private _tcpListener As TcpListener
    Public Shared ThreadCount As Integer = 0
    ''' <summary>Held while stats.dat is read and written back, here and in SMTPProcessor.</summary>
    Public Shared StatsLock As New Object
    Dim UsersConnected As Integer
    Dim MaxThreads As Integer = 1
    ''' <summary>
    ''' The listener thread runs StartListen. It is started by StartServer and aborted by
    ''' StopServer.
    ''' </summary>
    Dim Thread As New System.Threading.Thread(AddressOf Me.StartListen)
    Dim Reg1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
    Dim Reg2 As Microsoft.Win32.RegistryKey = Reg1.OpenSubKey("Software\\Torrolio\\SMTPForward")
    ''' <summary>
    ''' AppLoc is joined straight to "stats.dat", so the stored value has to end with a path
    ''' separator.
    ''' </summary>
    Dim AppLoc As String = Reg2.GetValue("AppLoc")
    Public Sub New(ByVal serverAddress, _
       ByVal port)
        _port = port
        _serverAddress = serverAddress
        UsersConnected = 0
        Dim FS As FileStream
        Dim StatBytes() As Byte

        ' FileMode.Create truncates any earlier file, so the count restarts at "0" each time a
        ' Server is built.
        FS = New FileStream(AppLoc & "stats.dat", FileMode.Create)
        StatBytes = Encoding.ASCII.GetBytes(UsersConnected)
        FS.Write(StatBytes, 0, StatBytes.Length)
        FS.Close()

    End Sub
    Public Sub StartServer()
        Try

            Dim NetReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
            Dim OReg As Microsoft.Win32.RegistryKey = NetReg.OpenSubKey("Software\\Torrolio\\SMTPForward")

            ' Uses ListenIP "ANY" and ListenPort "25" when the values are absent. Any
            ' exception in this block is thrown on, so the service fails to start.
            Dim LIP As Object = OReg.GetValue("ListenIP", "ANY")
            Dim LPT As Object = OReg.GetValue("ListenPort", "25")

            ' Any value other than "ANY" must parse as an IP address, or Parse throws and
            ' StartServer rethrows.
            If LIP = "ANY" Then
                _tcpListener = New TcpListener(System.Net.IPAddress.Any, LPT)
            Else
                _serverAddress = System.Net.IPAddress.Parse(LIP)
                _tcpListener = New TcpListener(_serverAddress, LPT)
            End If

            _tcpListener.Start()

            Thread.Start()

        Catch exp As Exception
            Throw
        End Try

    End Sub
    Public Sub StopServer()
        ' The listener thread is aborted before the listener is stopped.
        Thread.Abort()
        _tcpListener.Stop()
    End Sub
    Public Sub StartListen()

        Dim alerted As Object = False
        Dim ThreadSocket
        Dim Sessions

        Try

            While 1 = 1
                ' AcceptSocket blocks until a client connects. A SocketException here ends the
                ' loop, and the catch below leaves it silent.
                ThreadSocket = _tcpListener.AcceptSocket()
                ThreadSocket.Blocking = True
                If ThreadSocket.Connected Then

                    Dim processor As New SMTPProcessor(ThreadSocket)
                    Dim processorThread As New System.Threading.Thread(AddressOf processor.Process)

                    UsersConnected = UsersConnected + 1
                    SyncLock StatsLock
                        Dim FS As FileStream
                        FS = New FileStream(AppLoc & "stats.dat", FileMode.Open)
                        ' The whole count is read. For example, a stored "9" is written back as "10".
                        Sessions = CInt(New StreamReader(FS).ReadToEnd) + 1
                        FS.Close()
                        FS = Nothing

                        FS = New FileStream(AppLoc & "stats.dat", FileMode.Create)
                        Dim StatBytes() As Byte = Encoding.ASCII.GetBytes(Sessions)
                        FS.Write(StatBytes, 0, StatBytes.Length)
                        FS.Close()
                    End SyncLock

                    ' UsersConnected takes the stored total, so it follows stats.dat rather than
                    ' only this instance's own increments.
                    UsersConnected = Sessions
                    processorThread.Start()
                    ThreadCount = ThreadCount + 1
                    alerted = True
                End If

                If ThreadSocket.Connected = False And alerted = True Then
                    Disconnected()
                End If
            End While

        Catch Socketex As System.Net.Sockets.SocketException

        End Try
    End Sub

    Protected Sub Disconnected()
        ' Disconnected only clamps a negative count to zero and changes nothing else.
        If UsersConnected < 0 Then
            UsersConnected = 0
        End If
    End Sub

End Class
