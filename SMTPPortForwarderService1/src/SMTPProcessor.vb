Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Handles one accepted client connection. Process logs the connection, sends the greeting and
''' passes each received line to EvaluateCommand. EvaluateCommand writes the envelope and body of
''' each message to &lt;id&gt;.tmp in the Outbox and renames it to .fm once the message ends. MAIL
''' FROM, RCPT TO, DATA and RSET write to _outputStream, which only HELO creates, so they rely on
''' HELO having come first in the session.
''' </summary>
Public Class SMTPProcessor
    Dim _socket As Socket
    ''' <summary>
    ''' Set by QUIT, which ends the read loop in Process after the 221 reply is sent.
    ''' </summary>
    Dim _quitRequested As Boolean = False
    ''' <summary>
    ''' True between DATA and the lone "." line; while it is set, every other line is copied into
    ''' the mail file and gets no reply.
    ''' </summary>
    Dim _dataPartStarted As Boolean = False
    ''' <summary>
    ''' Names the current .tmp file and the .fm it becomes; a new id is drawn after each finished
    ''' message, so every queued message has its own file.
    ''' </summary>
    Dim _messageID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Opened on the .tmp by HELO, reopened by RSET and after each message; Process closes it on
    ''' exit, if it was ever opened.
    ''' </summary>
    Dim _outputStream As StreamWriter
    Dim UsersConnected As Integer
    Dim _IPAddress As String
    Dim Reg1 As RegistryKey = Registry.LocalMachine
    ''' <summary>
    ''' AppLoc is read from the registry when the object is built, and paths are made by plain
    ''' concatenation, so the stored value must end with a path separator.
    ''' </summary>
    Dim Reg2 As RegistryKey = Reg1.OpenSubKey("Software\\Torrolio\\SMTPForward")
    Dim AppLoc As String = Reg2.GetValue("AppLoc")
    ''' <summary>
    ''' File.CreateText does not create folders, so this Outbox folder must already exist when HELO
    ''' arrives.
    ''' </summary>
    Dim _mailFolder As Object = AppLoc & "Outbox\"
    ''' <summary>Held while a session appends to LOGFILE.TXT, so sessions that log at once don't collide.</summary>
    Public Shared LogLock As New Object

    ''' <summary>
    ''' Reads the client address once, for every log line and the HELO reply; the socket must
    ''' already be connected.
    ''' </summary>
    Public Sub New(ByVal socket As Socket)
        _socket = socket
        _IPAddress = CType(_socket.RemoteEndPoint, IPEndPoint).Address.ToString
    End Sub

    Public Sub Process()
        'Main Processing function
        'Declarations
        Dim strLine As Object = String.Empty
        Dim SaveLocation As Object
        Dim FileWrite As FileStream
        Dim networkStream As NetworkStream
        Dim strResponseMessage As Object = String.Empty
        networkStream = New NetworkStream(_socket)
        Dim reader As StreamReader = New StreamReader(networkStream)
        Dim writer As StreamWriter = New StreamWriter(networkStream)
        Dim Message As Object

        'Connection Occured Log
        Message = "[" & Date.Now & "] - CONNECTION FROM " & _IPAddress & vbCrLf
        ' Set before the Try, so the Catch block can log to the same file.
        SaveLocation = AppLoc & "LOGFILE.TXT"
        Dim MyByte() As Byte = Encoding.ASCII.GetBytes(Message)
        ' Sessions run at once and share this file, so each append is made under the shared lock.
        SyncLock LogLock
            FileWrite = New FileStream(SaveLocation, FileMode.Append)
            FileWrite.Write(MyByte, 0, MyByte.Length)
            FileWrite.Close()
        End SyncLock

        Try
            'Welcome message
            writer.AutoFlush = True
            ' AutoFlush is set first, so this greeting and each reply reach the client at once,
            ' without waiting for the writer to fill its buffer.
            Dim WelcomeMessage As Object = "220 SMTP Port Forwarder 1.0.0  Copyright (c) 2005 Torrolio.  All Rights Reserved.  Ready."
            writer.WriteLine(WelcomeMessage)

            'Welcome message passed Log
            Message = "[" & Date.Now & "] - [" & _IPAddress & "] - " & "SENT WELCOME MSG" & vbCrLf
            SyncLock LogLock
                FileWrite = New FileStream(SaveLocation, FileMode.Append)
                Dim MyByte1() As Byte = Encoding.ASCII.GetBytes(Message)
                FileWrite.Write(MyByte1, 0, MyByte1.Length)
                FileWrite.Close()
            End SyncLock

            'PROCESS YA SHEIT
            While _quitRequested = False And _socket.Connected = True
                ' When the client closes without QUIT, ReadLine returns Nothing and
                ' EvaluateCommand's ToUpper call throws, so the session ends through the Catch and
                ' Finally blocks.
                strLine = reader.ReadLine
                strResponseMessage = EvaluateCommand(strLine)
                ' Only body lines inside DATA give an empty reply, so they are neither answered
                ' nor logged.
                If strResponseMessage <> "" Then
                    writer.WriteLine(strResponseMessage)
                    'Write to process log file
                    Message = "[" & Date.Now & "] - [" & _IPAddress & "] - " & "RECIEVED INPUT: " & strLine & vbCrLf & "[" & Date.Now & "] - " & "REPLIED: " & strResponseMessage & vbCrLf
                    SyncLock LogLock
                        FileWrite = New FileStream(SaveLocation, FileMode.Append)
                        Dim MyByte2() As Byte = Encoding.ASCII.GetBytes(Message)
                        FileWrite.Write(MyByte2, 0, MyByte2.Length)
                        FileWrite.Close()
                    End SyncLock
                End If
            End While
        Catch ex As Exception
            'Catch errors
            Message = "An Exception occured: " & ex.ToString
            ' Unlike the other log lines, this one has no time stamp and no trailing line break.
            SyncLock LogLock
                FileWrite = New FileStream(SaveLocation, FileMode.Append)
                MyByte = Encoding.ASCII.GetBytes(Message)
                FileWrite.Write(MyByte, 0, MyByte.Length)
                FileWrite.Close()
            End SyncLock
        Finally
            'Closing the connection and Deleting any incomplete mail files
            writer.Close()
            reader.Close()
            networkStream.Close()
            _socket.Close()
            ' Stays Nothing if the client never sent HELO.
            If Not (_outputStream Is Nothing) Then _outputStream.Close()
            ' Removes the current .tmp: a message left unfinished, or the empty file opened after
            ' the last completed one; File.Delete does nothing if the file is missing.
            IO.File.Delete(_mailFolder + _messageID.ToString + ".tmp")
            'Disconnecting 1 User, with the count locked as Server locks it
            SyncLock Server.StatsLock
                ' Read, decrement and rewrite happen under Server.StatsLock, so a session that is
                ' counted at the same moment cannot lose an update.
                FileWrite = New System.IO.FileStream(AppLoc & "stats.dat", IO.FileMode.Open)
                Dim strUsersConnected As String = New StreamReader(FileWrite).ReadToEnd
                FileWrite.Close()
                FileWrite = Nothing
                Dim intUsersConnected As Object
                ' CInt needs the file to hold only a whole number.
                intUsersConnected = CInt(strUsersConnected)
                intUsersConnected = intUsersConnected - 1
                Message = intUsersConnected
                SaveLocation = AppLoc & "stats.dat"
                ' FileMode.Create truncates the file, so going from "10" to "9" leaves no stale
                ' digit: the file then holds just "9".
                FileWrite = New FileStream(SaveLocation, FileMode.Create)
                Dim MyByte1() As Byte = Encoding.ASCII.GetBytes(Message)
                FileWrite.Write(MyByte1, 0, MyByte1.Length)
                FileWrite.Close()
            End SyncLock

            'SO Long and thanks for tha fish
            Finalize()
        End Try
    End Sub

    ''' <summary>
    ''' Maps one client line to its reply and keeps the mail file in step. The branches are tested
    ''' in order, so while _dataPartStarted is set, a line is copied only if it is neither DATA nor
    ''' a lone dot.
    ''' </summary>
    Public Function EvaluateCommand(ByVal clientMessage As String) As Object
        'Declarations & Assignments
        Dim strFrom As String
        Dim strTo As String
        Dim objResponse As String = String.Empty

        'Process Message
        If clientMessage.ToUpper = "DATA" Then
            _dataPartStarted = True
            objResponse = "354 Please start mail input; end with <CRLF>.<CRLF>"
            ' This marker separates the envelope lines from the body in the mail file.
            _outputStream.WriteLine("<!--MESSAGE-->")

        ElseIf _dataPartStarted And clientMessage = "." Then
            'This covers the end of data part and end of transactional commands process
            _dataPartStarted = False
            ' The reply carries the id that names the queued file, so "250 Mail queued ...
            ' MessageId: <id>" points to Outbox\<id>.fm.
            objResponse = "250 Mail queued for delivery. MessageId: " & _messageID.ToString()
            'Close data file
            _outputStream.Close()
            'Rename file to fm
            Dim fi As FileInfo = New FileInfo(_mailFolder + _messageID.ToString + ".tmp")
            ' The stream is closed just before this, so the rename can take place; only .fm files
            ' are complete messages.
            fi.MoveTo(_mailFolder + _messageID.ToString + ".fm")
            'A further message in this session goes to a new file
            _messageID = Guid.NewGuid()
            ' A fresh id and .tmp mean that a later RSET, message or final cleanup acts on the new
            ' file, never on the queued one.
            _outputStream = File.CreateText(_mailFolder + _messageID.ToString + ".tmp")

        ElseIf _dataPartStarted Then
            'This covers all the DATA part before transaction
            _outputStream.WriteLine(clientMessage)

        ElseIf clientMessage.ToUpper.StartsWith("HELO ") Or clientMessage.ToUpper = "HELO" Then
            Try
                ' Reverse DNS lookup of the client; a SocketException means there is no host name,
                ' and the shorter reply is used.
                objResponse = "250 HEY [" & _IPAddress & "] - " & System.Net.Dns.GetHostByAddress(_IPAddress).HostName
            Catch ex As SocketException
                'No reverse DNS entry for this client
                objResponse = "250 HEY [" & _IPAddress & "]"
            End Try
            _outputStream = File.CreateText(_mailFolder + _messageID.ToString + ".tmp")

        ElseIf clientMessage.ToUpper = "QUIT" Then
            'Gracefully ending this troubled connection when user fires QUIT command
            objResponse = "221 Hasta-La-Vista Baby!.. Closing connection."
            _quitRequested = True

        ElseIf clientMessage.ToUpper.StartsWith("MAIL FROM:") Then
            strFrom = clientMessage.Substring(clientMessage.IndexOf(":") + 1)
            _outputStream.WriteLine(clientMessage)
            objResponse = "250 2.1.0 " & strFrom & "....Sender OK"

        ElseIf clientMessage.ToUpper.StartsWith("RCPT TO:") Then
            strTo = clientMessage.Substring(clientMessage.IndexOf(":") + 1)
            _outputStream.WriteLine(clientMessage)
            objResponse = "250 2.1.5 " & strTo

        ElseIf clientMessage.ToUpper.StartsWith("RSET") Then
            'Reset
            _outputStream.Close()
            ' CreateText overwrites the .tmp under the same id, which drops the envelope lines
            ' written so far.
            _outputStream = File.CreateText(_mailFolder + _messageID.ToString + ".tmp")
            objResponse = "250 Yes Sir! Right Away Sir! All cleared now, for you sir!"

        Else
            'When the command upon being sent by the server is not implemented
            objResponse = "500 Drunken master... I do not understand your command!"

        End If

        Return objResponse

    End Function

    ''' <summary>
    ''' Leaves _socket and _IPAddress unset; Process needs the constructor that takes a socket.
    ''' </summary>
    Public Sub New()

    End Sub

End Class

''' <summary>
''' Appends text to three log files under AppLoc, opening and closing the file on every call, and
''' takes no lock.
''' </summary>
Public Class WriteFiles
    Dim Reg1 As RegistryKey = Registry.LocalMachine
    Dim Reg2 As RegistryKey = Reg1.OpenSubKey("Software\\Torrolio\\SMTPForward")
    Dim AppLoc As String = Reg2.GetValue("AppLoc")

    ''' <summary>
    ''' Adds no line ending, so the caller supplies it; the other two writers append CRLF
    ''' themselves.
    ''' </summary>
    Public Sub WriteLog(ByVal Message As String)
        Dim SaveLocation As Object = AppLoc & "LOGFILE.TXT"
        Dim FileWrite As New FileStream(SaveLocation, FileMode.Append)
        Dim MyByte() As Byte = Encoding.ASCII.GetBytes(Message)
        FileWrite.Write(MyByte, 0, MyByte.Length)
        FileWrite.Close()
    End Sub

    Public Sub WriteProcessLog(ByVal Message As String)
        Dim SaveLocation As Object = AppLoc & "PROCESSLOG.TXT"
        Dim FileWrite As New FileStream(SaveLocation, FileMode.Append)
        Dim MyByte() As Byte = Encoding.ASCII.GetBytes(Message & vbCrLf)
        FileWrite.Write(MyByte, 0, MyByte.Length)
        FileWrite.Close()
    End Sub

    Public Sub WriteErrorLog(ByVal Message As String)
        Dim SaveLocation As Object = AppLoc & "ERRORS.LOG"
        Dim FileWrite As New FileStream(SaveLocation, FileMode.Append)
        Dim MyByte() As Byte = Encoding.ASCII.GetBytes(Message & vbCrLf)
        FileWrite.Write(MyByte, 0, MyByte.Length)
        FileWrite.Close()
    End Sub

    Public Sub New()

    End Sub

End Class
