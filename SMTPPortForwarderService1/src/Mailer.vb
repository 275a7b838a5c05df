Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Public Class Mailer
    Dim Thread As New Thread(AddressOf StartMailing)
    Dim fs As File
    Dim ds As Directory
    Dim Reg1 As RegistryKey = Registry.LocalMachine
    ''' <summary>
    ''' The key must exist when this object is built. If OpenSubKey returns Nothing, the next line
    ''' throws and construction fails.
    ''' </summary>
    Dim Reg2 As RegistryKey = Reg1.OpenSubKey("Software\\Torrolio\\SMTPForward")
    Dim AppLoc As String = Reg2.GetValue("AppLoc")
    ''' <summary>
    ''' AppLoc is joined without a separator, so it must end in a backslash. For example,
    ''' "C:\Relay\" gives "C:\Relay\Queue".
    ''' </summary>
    Dim QueueFolder As String = AppLoc & "Queue"
    Dim files, queuedFiles, queuedFile As Object
    Dim _file As String
    Dim wr As New WriteFiles
    Private watcher As FileSystemWatcher
    Public Sub StartServer()
        Thread.Start()
    End Sub
    Public Sub StopServer()
        Thread.Abort()
        If Not (watcher Is Nothing) Then watcher.EnableRaisingEvents = False
    End Sub
    Public Sub StartMailing()
        Dim RegCheck As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "LICENSE_KEY_PLACEHOLDER", "SPF1", 0)

        ' RC results 100 and 101 log the error and end the whole process through End.
        If RegCheck.RC() = 100 Or RegCheck.RC() = 101 Then wr.WriteLog("[ERROR 100]") : End
        watcher = New System.IO.FileSystemWatcher()
        watcher.Path = AppLoc & "OutBox"
        watcher.NotifyFilter = (System.IO.NotifyFilters.LastAccess Or System.IO.NotifyFilters.LastWrite Or System.IO.NotifyFilters.FileName Or System.IO.NotifyFilters.Attributes Or System.IO.NotifyFilters.Size Or System.IO.NotifyFilters.CreationTime)
        watcher.Filter = "*.fm"
        AddHandler watcher.Created, AddressOf FileAdded
        ' A file that raises both Created and Changed reaches FileAdded twice. The second Move
        ' finds no source file, throws, and is only logged.
        AddHandler watcher.Changed, AddressOf FileAdded
        ' SMTPProcessor gives each mail its .fm name by renaming its .tmp, which raises Renamed.
        AddHandler watcher.Renamed, AddressOf FileAdded
        ' Events are enabled before existing files are moved, so files that arrive during the scan
        ' are still picked up. FileAdded waits for the scan to end, so the two never take one file.
        SyncLock Me
            watcher.EnableRaisingEvents = True
            ' MOVE EXISTING FILES TO QUEUE
            files = Directory.GetFiles(AppLoc & "OutBox", "*.fm")
            For Each _file In files
                ' The last piece of the split is the bare file name. For example,
                ' "C:\Relay\OutBox\a.fm" gives "a.fm".
                Dim PathParts As Object = Split(_file, "\")
                Try
                    File.Move(_file, QueueFolder & "\" & PathParts(UBound(PathParts)))
                Catch ex As Exception
                    wr.WriteProcessLog("Exception Occured Moving " & _file & ": " & ex.Message & vbCrLf)
                End Try
            Next

            ' SEND ALL EMAILS IN QUEUE
            queuedFiles = Directory.GetFiles(AppLoc & "Queue", "*.fm")
            For Each queuedFile In queuedFiles
                StartNewSender(queuedFile)
            Next
        End SyncLock

    End Sub
    Public Sub FileAdded(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
        'this function will detect new files in the folder and starts a seperate thread for each unique file
        SyncLock Me
            Try
                Dim PathParts As Object = Split(e.FullPath, "\")
                File.Move(e.FullPath, QueueFolder & "\" & PathParts(UBound(PathParts)))
                File.Delete(e.FullPath)
                StartNewSender(QueueFolder & "\" & PathParts(UBound(PathParts)))
            Catch ex As Exception
                wr.WriteProcessLog("Exception Occured In File Added: " & ex.Message & vbCrLf)
            End Try
        End SyncLock
    End Sub

    Public Sub StartNewSender(ByVal FileName As String)
        Dim RegCheck As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "LICENSE_KEY_PLACEHOLDER", "SPF1", 0)
        If RegCheck.RC() = 100 Or RegCheck.RC() = 101 Then wr.WriteLog("[ERROR 100]") : End
        Dim Sender As New SMTPSender(FileName)
        Dim SenderThread As New System.Threading.Thread(AddressOf Sender.SendOut)

        ' Each file gets its own thread, with no limit on how many run at once.
        SenderThread.Start()

    End Sub

End Class
