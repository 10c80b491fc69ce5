''' <summary>
''' Asks for the product login. OK with both fields filled stores the user name and the encrypted
''' password in the settings and returns OK; a field left empty returns Retry, so the caller shows
''' the form again; Cancel (or closing the window) returns Cancel.
''' </summary>
Partial Public Class ProductLogin

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Fills the user name saved last and clears the password, before the first ShowDialog.
    ''' </summary>
    Public Sub LoadProductLogin()
        txtUserName.Text = My.Settings.ZALROVIOUserName
        txtPassword.Text = ""
        lblMessage.Text = ""
    End Sub

    Private Sub ProductLogin_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The cursor goes to the first empty field.
        If String.IsNullOrEmpty(txtUserName.Text) Then txtUserName.Focus() Else txtPassword.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If String.IsNullOrWhiteSpace(txtUserName.Text) Or String.IsNullOrEmpty(txtPassword.Text) Then
            ' The message stays on the form when the caller shows it again.
            lblMessage.Text = "Enter both the User Name and the Password."
            Me.DialogResult = DialogResult.Retry
        Else
            ' The password is stored only in its encrypted form.
            My.Settings.ZALROVIOUserName = txtUserName.Text.Trim
            My.Settings.ZALROVIOEncryptedPassword = ZALROVIOEncryption.Encryption.Encrypt(txtPassword.Text, ApplicationEncryptKey)
            My.Settings.Save()
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
