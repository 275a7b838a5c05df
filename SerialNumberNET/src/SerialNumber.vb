Imports Microsoft.Win32
''' <summary>
''' Runs the whole registration check in its constructor and leaves the outcome in RetCode, so
''' callers construct it and then read RC; nothing can be re-run on an existing instance.
''' </summary>
Public Class RegChk
    Private RegKey As String
    Private SoftwareName As String
    Private ProductID As String
    ''' <summary>
    ''' Set to 100 when there is no usable serial and sw is not 1, 101 when the evaluation has
    ''' expired, and 0 inside the evaluation period; a valid serial leaves the default of 0.
    ''' </summary>
    Private RetCode As Integer
    Private MasterKey As String

    ''' <summary>
    ''' sw = 1 shows dialogs and message boxes to the user, while any other value only sets RetCode.
    ''' </summary>
    Public Sub New(ByVal RegKey As String, ByVal SoftwareName As String, ByVal Key As String, ByVal ProdID As String, ByVal sw As Integer)
        Dim RegChk As RegistryKey = Registry.LocalMachine
        Dim RegChk1 As RegistryKey = RegChk.OpenSubKey(RegKey, True)
        Dim Form2 As Form2
        Dim Email As String
        Dim Serial As String
        Dim v As Validate
' Target of the retry after a bad serial is cleared: APPSN is then empty, so the second pass opens
' Form2 for a new registration.
BeginTest:
        ProductID = ProdID
        MasterKey = Key
        If RegChk1.GetValue("APPSN") = "" Then
            Form2 = New Form2(SoftwareName, MasterKey, RegKey, ProdID)
            If sw = 1 Then
                Form2.ShowDialog()
            Else
                RetCode = 100
            End If
        Else
            Email = RegChk1.GetValue("APPEM")
            Serial = RegChk1.GetValue("APPSN")
            ' A "DEMO" value in either the email or the serial sends the check down the evaluation
            ' path instead of serial validation.
            If Email <> "DEMO" And Serial <> "DEMO" Then
                v = New Validate(MasterKey, RegKey, ProdID)
                If v.validatesn(Email, Serial) = False Then
                    MsgBox("Sorry.. The Serial Number you have on file is not correct.", 16, "PRODUCT ACTIVATION - ERROR")
                    RegChk1.SetValue("APPSN", "")
                    RegChk1.SetValue("APPEM", "")
                    If sw = 1 Then
                        GoTo BeginTest
                    Else
                        RetCode = 100
                    End If
                End If
            Else
                ' The start date is kept under a separate key, SOFTWARE\Microsoft\ plus ProductID,
                ' which is where WriteSerial stamps APPSD.
                RegChk1 = RegChk.OpenSubKey("SOFTWARE\\Microsoft\\" + ProductID, True)
                Dim szFirstContact As Object
                szFirstContact = RegChk1.GetValue("APPSD")
                szFirstContact = Split(szFirstContact, "-")
                Dim iMoCon As Object
                Dim iDyCon As Object
                Dim iYrCon As Object
                Dim dFirstContact As Date
                Dim dContact As Date
                Dim dToday As Date
                Dim Form3 As Form2

                ' WriteSerial writes the parts as year, month, day, so iMoCon holds the year and
                ' iDyCon the month, whatever their names say.
                iMoCon = szFirstContact(0)
                iDyCon = szFirstContact(1)
                iYrCon = szFirstContact(2)

                ' Dividing undoes the multipliers used by WriteSerial, e.g. 6325000 / 3125 gives
                ' year 2024 and 93772341 / 31257447 gives month 3.
                iMoCon = iMoCon / 3125
                iDyCon = iDyCon / 31257447
                iYrCon = iYrCon / 31257447

                dFirstContact = New Date(iMoCon, iDyCon, iYrCon)

                dContact = dFirstContact
                dToday = Now

                ' A gap of exactly 30 days is still accepted; only 31 or more days set 101.
                If DateDiff(DateInterval.Day, dContact, dToday) > 30 Then
                    RetCode = 101
                    If sw = 1 Then
                        MsgBox("We're sorry... Your 30 day evaluation has ended.  Please purchase a license to continue to use this software.", 48, "EVALUTATION ENDED")
                        Form3 = New Form2(SoftwareName, MasterKey, RegKey, ProdID)
                        Form3.ShowDialog()
                    End If
                Else
                    RetCode = 0

                End If

            End If

        End If

    End Sub
    Public Function RC()
        RC = RetCode
    End Function

End Class

''' <summary>
''' Checks a serial against the master key and product code, and stores accepted registrations in
''' the registry.
''' </summary>
Public Class Validate
    Private MasterKey As String
    Private RegKey, ProductID As String


    Public Sub New(ByVal Key As String, ByVal RegKey1 As String, ByVal ProdID As String)
        MasterKey = Key
        RegKey = RegKey1
        ' Uppercased so it can be compared with the uppercased four-character prefix of the
        ' serial.
        ProductID = UCase(ProdID)

    End Sub

    ''' <summary>
    ''' The first four characters must equal ProductID; the rest is read two characters at a time as
    ''' hex bytes, and each byte minus the matching email character's code gives one character of a
    ''' string that must equal MasterKey.
    ''' </summary>
    Public Function validatesn(ByVal Email, ByVal sn) As Object
        ' Any runtime error inside the decoding loop skips to the next statement instead of being
        ' raised.
        On Error Resume Next
        Dim SubSN As String
        Dim cntmsg, ChckeMgs, loop1 As Object
        Dim b1, b2, chrval
        If sn = "" Then sn = "1111-1111-1111-1111-1111-1111-1111"
        If Email = "" Then Email = "none@someone.com"
        ChckeMgs = UCase(Left(sn, 4))
        ' Drops the four-character prefix and its hyphen, e.g. "ABCD-1111-…" leaves "1111…".
        sn = UCase(Right(sn, Len(sn) - 5))
        sn = Replace(sn, "-", "")
        SubSN = ""

        For loop1 = 1 To Len(sn) Step 2
            b1 = Mid(sn, loop1, 1)
            b2 = ""
            Select Case b1
                Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                    b2 = b2 & b1
                Case Else
                    chrval = Asc(b1) - 65
                    Select Case chrval
                        Case 10
                            b2 = b2 & "A"
                        Case 11
                            b2 = b2 & "B"
                        Case 12
                            b2 = b2 & "C"
                        Case 13
                            b2 = b2 & "D"
                        Case 14
                            b2 = b2 & "E"
                        Case 16
                            b2 = b2 & "F"
                    End Select
            End Select


            b1 = Mid(sn, loop1 + 1, 1)
            Select Case b1
                Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                    b2 = b2 & b1
                Case Else
                    chrval = Asc(b1) - 65
                    Select Case chrval
                        Case 10
                            b2 = b2 & "A"
                        Case 11
                            b2 = b2 & "B"
                        Case 12
                            b2 = b2 & "C"
                        Case 13
                            b2 = b2 & "D"
                        Case 14
                            b2 = b2 & "E"
                        Case 16
                            b2 = b2 & "F"
                    End Select
            End Select
            cntmsg = cntmsg + 1
            ' cntmsg pairs the nth hex pair with the nth email character: pair "99" is 153, and
            ' 153 minus "a" (97) gives 56, the character "8".
            SubSN = SubSN & Chr(Asc(Chr("&h" & b2)) - Asc(Mid(Email, cntmsg, 1)))
        Next
        If (SubSN = MasterKey) And (ChckeMgs = ProductID) Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Sub WriteSerial(ByVal e As String, ByVal s As String)
        Dim RegChk As RegistryKey = Registry.LocalMachine
        Dim RegChk1 As RegistryKey = RegChk.OpenSubKey(RegKey, True)
        RegChk1.SetValue("APPSN", s)
        RegChk1.SetValue("APPEM", e)
        RegChk1 = RegChk.OpenSubKey("SOFTWARE\\Microsoft\\" + ProductID, True)
        ' Each date part is multiplied before being stored, e.g. day 15 becomes 468861705, and
        ' RegChk divides it back when it reads the date.
        RegChk1.SetValue("APPSD", Year(Now) * 3125 & "-" & Month(Now) * 31257447 & "-" & Day(Now) * 31257447)
        RegChk1.Close()

    End Sub
End Class
