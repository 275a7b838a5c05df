''' <summary>
''' The activation dialog that RegChk shows: the user types the e-mail address and the serial
''' number, and a pair that Validate accepts is stored with WriteSerial.
''' </summary>
Public Class Form2
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' These three values are kept only to build a Validate when Register is pressed.
    ''' </summary>
    Private MasterKey As String
    Private RegKey As String
    Private ProductID As String

    ''' <summary>
    ''' SoftwareName becomes the window title; the other three arguments are passed on to Validate.
    ''' </summary>
    Public Sub New(ByVal SoftwareName As String, ByVal Key As String, ByVal RegKey1 As String, ByVal ProdID As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Text = SoftwareName
        MasterKey = Key
        RegKey = RegKey1
        ProductID = ProdID
    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents txtSerial As System.Windows.Forms.TextBox
    Friend WithEvents btnRegister As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtEmail = New System.Windows.Forms.TextBox
        Me.txtSerial = New System.Windows.Forms.TextBox
        Me.btnRegister = New System.Windows.Forms.Button
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Size = New System.Drawing.Size(90, 20)
        Me.Label1.Text = "E-mail:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 45)
        Me.Label2.Size = New System.Drawing.Size(90, 20)
        Me.Label2.Text = "Serial Number:"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(105, 12)
        Me.txtEmail.Size = New System.Drawing.Size(260, 20)
        '
        'txtSerial
        '
        Me.txtSerial.Location = New System.Drawing.Point(105, 42)
        Me.txtSerial.Size = New System.Drawing.Size(260, 20)
        '
        'btnRegister
        '
        Me.btnRegister.Location = New System.Drawing.Point(290, 75)
        Me.btnRegister.Size = New System.Drawing.Size(75, 25)
        Me.btnRegister.Text = "Register"
        '
        'Form2
        '
        Me.AcceptButton = Me.btnRegister
        Me.ClientSize = New System.Drawing.Size(380, 112)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Label2, Me.txtEmail, Me.txtSerial, Me.btnRegister})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen

    End Sub

    Private Sub btnRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        ' A new Validate is built on every click from the values given to the constructor.
        Dim v As New Validate(MasterKey, RegKey, ProductID)
        ' A wrong or empty pair is refused and the dialog stays open for another try.
        If v.validatesn(txtEmail.Text, txtSerial.Text) = False Then
            MsgBox("Sorry.. The Serial Number you have entered is not correct.", 16, "PRODUCT ACTIVATION - ERROR")
        Else
            ' Only a pair that passed validatesn is stored, and closing the dialog then returns
            ' control to the code that showed it.
            v.WriteSerial(txtEmail.Text, txtSerial.Text)
            Me.Close()
        End If
    End Sub
End Class
