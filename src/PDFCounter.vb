''' <summary>
''' Gets a PDF's text by running xdoc2txt.exe on the quoted file path and passing its whole standard
''' output to addString. The process is closed and disposed even when reading fails.
''' </summary>
Public Class PDFCounter
    Inherits Counter

    Private PDFFileName As String

    Public Sub New(ByVal fileName As String)
        PDFFileName = fileName

    End Sub

    Public Overrides Sub ExtractText()
        Dim p As New Process()

        Try
            p.StartInfo.FileName = "xdoc2txt.exe"
            p.StartInfo.Arguments = "-o=0 """ & PDFFileName & """"
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.StartInfo.CreateNoWindow = True

            p.Start()
            addString(p.StandardOutput.ReadToEnd())

            p.WaitForExit()

        Catch cancelEx As OperationCanceledException
            Throw

        Finally
            p.Close()
            p.Dispose()

        End Try

    End Sub

End Class
