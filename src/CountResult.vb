''' <summary>The character count of one file.</summary>
Public Class CountResult
    Public FileName As String
    Public Count As Integer
End Class
