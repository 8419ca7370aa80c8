Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The base of every counter. The worker, the log writer and the result are shared, so a counter
''' made for an embedded document adds to the count of the file being counted.
''' </summary>
Public MustInherit Class Counter
    Protected Shared worker As BackgroundWorker
    Protected Shared sw As StreamWriter
    Protected Shared result As CountResult

    Public MustOverride Sub ExtractText()

    ''' <summary>Counts a file with the counter for its extension; sw is Nothing when TextLog is off.</summary>
    Public Shared Function CountFile(ByVal fileName As String, ByVal worker As BackgroundWorker, ByVal sw As StreamWriter) As CountResult
        Counter.worker = worker
        Counter.sw = sw
        result = New CountResult With {.FileName = fileName}

        Dim ct As Counter
        Select Case Path.GetExtension(fileName).ToLower()
            Case ".xls", ".xlsx"
                ct = New XLSCounter(fileName)
            Case ".ppt", ".pptx"
                ct = New PPTCounter(fileName)
            Case ".pdf"
                ct = New PDFCounter(fileName)
            Case Else
                ct = New DOCCounter(fileName)
        End Select
        ct.ExtractText()

        Return result
    End Function

    ''' <summary>
    ''' Counts the characters of text that are not white space, as Word's "characters (no spaces)".
    ''' </summary>
    Protected Sub addString(ByVal text As String)
        If worker.CancellationPending Then
            Throw New OperationCanceledException
        End If

        If My.Settings.TextLog Then
            sw.WriteLine(text)
        End If

        result.Count += text.Count(Function(c) Not Char.IsWhiteSpace(c))
    End Sub

    Protected Sub countByWordStat(ByVal wd As Word.Document)
        result.Count += wd.ComputeStatistics(Word.WdStatistic.wdStatisticCharacters)
    End Sub

End Class
