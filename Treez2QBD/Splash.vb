''' <summary>
''' The application's splash screen (MyApplication.SplashScreen): product name and version while the
''' main form loads. Main_Load hides it when loading ends.
''' </summary>
Public NotInheritable Class Splash

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Splash_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblProductName.Text = My.Application.Info.ProductName
        lblVersion.Text = "Version " & My.Application.Info.Version.ToString
        lblCopyright.Text = My.Application.Info.Copyright
    End Sub

End Class
