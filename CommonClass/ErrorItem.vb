''' <summary>An entry of the program's error list. The program keeps the list but reads no member of it.</summary>
Public Class ErrorItem

End Class
