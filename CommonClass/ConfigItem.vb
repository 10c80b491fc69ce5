''' <summary>One entry of the program's configuration-settings list (name, description and the data's type and length).</summary>
Public Class ConfigItem

#Region "Properties"
    Public Property ConfigName As String
    Public Property ConfigDescription As String
    Public Property ConfigDataType As String
    Public Property ConfigDataMinLength As Integer
    Public Property ConfigDataMaxLength As Integer
#End Region

End Class
