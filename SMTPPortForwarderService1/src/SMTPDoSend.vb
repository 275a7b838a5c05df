' Sends one message to one recipient by running a plain SMTP conversation with the given host and
' port. The constructor only stores the endpoint, the envelope addresses and the body. Send
' connects and steps through HELO, MAIL FROM, RCPT TO, DATA, the body and QUIT, using SendCommand
' for each step. Any unexpected reply code closes the socket and returns with Sent still False,
' and exceptions are logged instead of raised.
Imports System.Net.Sockets
Imports System.IO
Public Class SMTPDoSend
    Dim DomainIP : Dim DomainPort : Dim From : Dim Rcpt : Dim Msg
    Dim _socket As TcpClient
    Dim networkstream As NetworkStream
    Dim _in As StreamReader
    Dim _out As StreamWriter
    ''' <summary>True once the relay host has taken the message.</summary>
    Public Sent As Boolean = False
    Sub New(ByVal _DomainIP, ByVal _DomainPort, ByVal _From, ByVal _Rcpt, ByVal _Msg)
        DomainIP = _DomainIP
        DomainPort = _DomainPort
        From = _From
        Rcpt = _Rcpt
        Msg = _Msg
    End Sub

    Public Sub Send()
        Dim wr As New WriteFiles
        Dim RegCheck As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "LICENSE_KEY_PLACEHOLDER", "SPF1", 0)
        If RegCheck.RC() = 100 Or RegCheck.RC() = 101 Then wr.WriteLog("[ERROR 100]") : End

        Try
            _socket = New TcpClient(DomainIP, DomainPort)

            _out = New StreamWriter(_socket.GetStream)
            _in = New StreamReader(_socket.GetStream)

            _out.AutoFlush = True ' VERY IMPORTANT (otherwise, we'd have to flush the buffer manually)

            Dim line As String = _in.ReadLine  ' wait for response; ignore it if necessary

            line = SendCommand("HELO " & System.Net.Dns.GetHostName())
            If line <> "250" Then
                _socket.Close()
                Exit Sub
            End If
            line = SendCommand("MAIL FROM:" & From)
            If line <> "250" Then
                _socket.Close()
                Exit Sub
            End If
            line = SendCommand("RCPT TO:" & Rcpt)
            If line <> "250" Then
                _socket.Close()
                Exit Sub
            End If
            line = SendCommand("DATA")
            If line <> "354" Then
                _socket.Close()
                Exit Sub
            End If
            ' WriteLine adds CRLF, so a body "Hi" goes out as "Hi", CRLF, ".", CRLF; the lone dot
            ' ends DATA, and 250 means the host took the message.
            line = SendCommand(Msg & vbCrLf & ".")
            If line <> "250" Then
                _socket.Close()
                Exit Sub
            End If
            ' Sent is set before QUIT, so a bad reply to QUIT cannot undo a delivery that already
            ' succeeded.
            Sent = True
            line = SendCommand("quit")
            _socket.Close()
            Exit Sub
        Catch ex As Exception
            If Not (_socket Is Nothing) Then _socket.Close()
            wr.WriteErrorLog("Could not connect to: " & DomainIP & ":" & DomainPort & vbCrLf & "   Exception occured: " & ex.Message & vbCrLf & "SOURCE: " & ex.Source & vbCrLf & "METHOD: " & ex.TargetSite.Attributes & vbCrLf & "OTHER INFO: " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Skips empty reply lines and returns the first three characters of the first non-empty one,
    ''' e.g. "250 OK" gives "250"; at end of stream Left returns "", which fails every code check in
    ''' Send.
    ''' </summary>
    Function SendCommand(ByVal cmd As String)
        Dim Line = ""
        _out.WriteLine(cmd)
        While Line = ""
            Line = _in.ReadLine
            If Line Is Nothing Then Exit While
        End While
        SendCommand = Left(Line, 3)
    End Function

End Class
