''' <summary>
''' Shows a caller-supplied title, message and three button captions, and reports the choice through
''' ButtonPressed and DialogResult. The first two buttons set OK with "Button1" or "Button2", while
''' the third is wired as the cancel button and returns Cancel.
''' </summary>
Public Class ExtendedMessageBoxDialog

    Public Sub New(ByVal Message As String, ByVal Button1Text As String, ByVal Button2Text As String, ByVal Button3Text As String, ByVal Title As String)
        MyBase.New()
        InitializeComponent()
        Me.Text = Title
        lblMessage.Text = Message
        btnButton1.Text = Button1Text
        btnButton2.Text = Button2Text
        btnButton3.Text = Button3Text
    End Sub

#Region "Properties"

    ''' <summary>
    ''' This stays empty when the dialog closes any other way than the first two buttons, such as
    ''' the third button, Escape or the window's close box.
    ''' </summary>
    Public ButtonPressed As String = ""

#End Region

#Region "Form Events"

    Private Sub ExtendedMessageBoxDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.CancelButton = btnButton3
        Me.CancelButton.DialogResult = DialogResult.Cancel
    End Sub

#End Region

#Region "EVent Handlers"

    Private Sub btnButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnButton1.Click
        ButtonPressed = "Button1"
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnButton2.Click
        ButtonPressed = "Button2"
        Me.DialogResult = DialogResult.OK
    End Sub

#End Region

End Class
