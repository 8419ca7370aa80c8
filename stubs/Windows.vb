' Stand-ins for the Windows parts that Mono lacks here: binding a file with GetObject, COM's
' ReleaseComObject, and the shell verbs registered for a file type.

''' <summary>The documents open in Office, by path name: GetObject binds to these first.</summary>
Public Module RunningObjectTable
    Public ReadOnly Objects As New Dictionary(Of String, Object)

    Public Function GetObject(ByVal pathName As String) As Object
        If Objects.ContainsKey(pathName) Then
            Return Objects(pathName)
        End If
        Select Case IO.Path.GetExtension(pathName).ToLower()
            Case ".xlsx"
                Return Excel.Workbook.Open(pathName)
            Case ".pptx"
                Return PowerPoint.Presentation.Open(pathName)
        End Select
        Throw New Exception("Cannot create ActiveX component.")
    End Function
End Module

Namespace Global.System.Runtime.InteropServices
    ''' <summary>The stand-in Office objects hold no COM reference; Mono throws for them.</summary>
    Friend Class Marshal
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            Return 0
        End Function
    End Class
End Namespace

Namespace Global.System.Diagnostics
    ''' <summary>Mono answers no verb for any file; this one for what the stand-in Office opens.</summary>
    Friend Class ProcessStartInfo
        Private fileName As String

        Public Sub New(ByVal fileName As String)
            Me.fileName = fileName
        End Sub

        Public ReadOnly Property Verbs As String()
            Get
                Return If({".docx", ".xlsx", ".pptx"}.Contains(IO.Path.GetExtension(fileName).ToLower()), {"open"}, {})
            End Get
        End Property
    End Class
End Namespace
