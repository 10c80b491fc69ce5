''' <summary>
''' Help › About: the program's title, version, company, copyright and description, all from
''' My.Application.Info (the assembly attributes).
''' </summary>
Public NotInheritable Class AboutBox1

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AboutBox1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' An empty title falls back to the assembly name.
        Dim applicationTitle As String = My.Application.Info.Title
        If String.IsNullOrEmpty(applicationTitle) Then applicationTitle = My.Application.Info.AssemblyName
        Me.Text = "About " & applicationTitle
        lblProductName.Text = My.Application.Info.ProductName
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString
        lblCopyright.Text = My.Application.Info.Copyright
        lblCompanyName.Text = My.Application.Info.CompanyName
        txtDescription.Text = My.Application.Info.Description
    End Sub

End Class
