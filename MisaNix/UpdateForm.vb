''' <summary>
''' Dialog that shows the given update message and lets the user accept, cancel or open the change
''' log; the button pressed is reported through DialogResult.
''' </summary>
Public Class UpdateForm

    Const changeLogURL As String = "http://docs-site.example/documentation/versions-and-change-log/"
    Public Sub New(updateText As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtMessage.Text = updateText
    End Sub

    ''' <summary>
    ''' OK reports Yes rather than OK, so callers must test for DialogResult.Yes.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.Yes
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub btnChangeLog_Click(sender As Object, e As EventArgs) Handles btnChangeLog.Click
        ' Opens the change log address with the system's default handler.
        Diagnostics.Process.Start(changeLogURL)
    End Sub

    Private Sub UpdateForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

End Class
