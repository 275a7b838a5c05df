Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SerialNumber.NET
Imports Xunit

''' <summary>
''' Each test has a key and a product id of its own, so that no check meets another's values.
''' None asserts a passing check.
''' </summary>
Public Class LicenceTests
    ''' <summary>
    ''' A fixed master key; each test uses its own registry key and product id with it.
    ''' </summary>
    Private Const MasterKey As String = "TEST_MASTER_KEY"

    ''' <summary>
    ''' Deletes the key tree, without failing if it is absent, and recreates it, so each run starts
    ''' from an empty key.
    ''' </summary>
    Private Function NewKey(ByVal Name As String) As RegistryKey
        Registry.LocalMachine.DeleteSubKeyTree(Name, False)
        Return Registry.LocalMachine.CreateSubKey(Name)
    End Function

    ''' <summary>The first-contact date as WriteSerial writes it.</summary>
    Private Function FirstContact(ByVal d As Date) As String
        ' Each part is multiplied and the parts are joined with dashes; day 2, for example, gives
        ' 62514894.
        Return d.Year * 3125 & "-" & d.Month * 31257447 & "-" & d.Day * 31257447
    End Function

    <Fact>
    Public Sub NoSerialOnFileGives100()
        NewKey("SOFTWARE\\Torrolio\\LicenceTest1")
        ' The empty key has no APPSN value, and RC reports 100.
        Assert.Equal(100, New RegChk("SOFTWARE\\Torrolio\\LicenceTest1", "Test", MasterKey, "TST1", 0).RC())
    End Sub

    <Fact>
    Public Sub EvaluationOlderThan30DaysGives101()
        Dim Key As RegistryKey = NewKey("SOFTWARE\\Torrolio\\LicenceTest2")
        ' DEMO serial and e-mail, with a first-contact date stored 31 days back under the product
        ' id's own key.
        Key.SetValue("APPSN", "DEMO")
        Key.SetValue("APPEM", "DEMO")
        NewKey("SOFTWARE\\Microsoft\\" + "TST2").SetValue("APPSD", FirstContact(Now.AddDays(-31)))
        Assert.Equal(101, New RegChk("SOFTWARE\\Torrolio\\LicenceTest2", "Test", MasterKey, "TST2", 0).RC())
    End Sub

    <Fact>
    Public Sub ValidateRefusesWrongEmptyAndOtherProductSerials()
        ' None of the serials below comes from the key: the first two fail, and so does one with
        ' another product prefix.
        Dim v As New Validate(MasterKey, "SOFTWARE\\Torrolio\\LicenceTest3", "TST3")
        Assert.False(v.validatesn("user@example.com", "TST3-1234-5678-9ABC-DEF0-1234-5678"))
        Assert.False(v.validatesn("", ""))
        Assert.False(v.validatesn("user@example.com", "XXX1-1234-5678-9ABC-DEF0-1234-5678"))
    End Sub

    <Fact>
    Public Sub WriteSerialStoresSerialEmailAndFirstContact()
        NewKey("SOFTWARE\\Torrolio\\LicenceTest4")
        NewKey("SOFTWARE\\Microsoft\\" + "TST4")
        ' The product id is stored upper-cased.
        Call New Validate(MasterKey, "SOFTWARE\\Torrolio\\LicenceTest4", "tst4").WriteSerial("user@example.com", "TST4-0000")
        Dim Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Torrolio\\LicenceTest4")
        Assert.Equal("TST4-0000", Key.GetValue("APPSN"))
        Assert.Equal("user@example.com", Key.GetValue("APPEM"))
        ' Compared with today's value, so this assumes the test runs within a single day.
        Assert.Equal(FirstContact(Now), Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\" + "TST4").GetValue("APPSD"))
    End Sub

    <Fact>
    Public Sub ActivationDialogRefusesAWrongSerialWithAMessage()
        NewKey("SOFTWARE\\Torrolio\\LicenceTest5")
        Dim Dialog As New Form2("Test", MasterKey, "SOFTWARE\\Torrolio\\LicenceTest5", "TST5")
        Dim Message As String = Nothing
        ' The message box runs a loop of its own; the timer ticks in it and closes the box.
        Dim Closer As New Timer()
        Closer.Interval = 200
        AddHandler Closer.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms
                                        If Box IsNot Dialog Then Message = Box.Text : Box.Close() : Closer.Stop() : Exit For
                                    Next
                                End Sub
        Closer.Start()
        Dialog.Show()
        Dialog.txtEmail.Text = "user@example.com"
        Dialog.txtSerial.Text = "TST5-1234-5678-9ABC-DEF0-1234-5678"
        Dialog.btnRegister.PerformClick()
        Assert.Equal("PRODUCT ACTIVATION - ERROR", Message)
        ' A refused serial leaves the dialog open and writes no APPSN.
        Assert.True(Dialog.Visible)
        Dialog.Close()
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\\Torrolio\\LicenceTest5").GetValue("APPSN"))
    End Sub
End Class
