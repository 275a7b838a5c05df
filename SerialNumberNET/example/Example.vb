''' <summary>
''' Runs the licence check with the SMTPForward service's own arguments, but with 1 as the last
''' one, so that with no serial on file the activation dialog opens. Prints RC() when it closes.
''' </summary>
Module Example
    <STAThread()> Sub Main()
        Dim RegCheck As New SerialNumber.NET.RegChk("SOFTWARE\\Torrolio\\SMTPForward", "SMTP Port Forward", "LICENSE_KEY_PLACEHOLDER", "SPF1", 1)
        Console.WriteLine(RegCheck.RC())
    End Sub
End Module
