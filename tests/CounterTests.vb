Imports System.ComponentModel
Imports System.IO
Imports Xunit
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core
Imports Microsoft.Office.Core.MsoShapeType

''' <summary>One class, as the counters share their worker and result; it hands them to built documents.</summary>
Public Class CounterTests
    Inherits Counter

    ''' <summary>
    ''' Holds every ProgressChanged argument that a worker made by NewWorker raises, so a test can
    ''' check what a counter reported.
    ''' </summary>
    Private ReadOnly reported As New List(Of ProgressChangedEventArgs)

    ''' <summary>
    ''' This class inherits Counter only to reach the shared worker, the result and the protected
    ''' members, and is never counted itself.
    ''' </summary>
    Public Overrides Sub ExtractText()
    End Sub

    ''' <summary>
    ''' Sets the shared worker and a fresh result, so a test that calls ExtractText directly adds to
    ''' a count that starts at zero; CountFile replaces both on its own.
    ''' </summary>
    Private Function NewWorker() As BackgroundWorker
        Dim w As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
        AddHandler w.ProgressChanged, Sub(s, e) reported.Add(e)
        worker = w
        result = New CountResult
        Return w
    End Function

    ''' <summary>
    ''' Paths are resolved against a data folder under the working directory, and a new worker is
    ''' made unless one is passed.
    ''' </summary>
    Private Function Count(ByVal name As String, Optional ByVal w As BackgroundWorker = Nothing, Optional ByVal log As StreamWriter = Nothing) As Integer
        Return CountFile(Path.Combine("data", name), If(w, NewWorker()), log).Count
    End Function

    ''' <summary>
    ''' Text goes to TextEffect for msoTextEffect and to TextFrame otherwise; passing Nothing leaves
    ''' the text unset, so reading it throws COMException, as it does for a picture.
    ''' </summary>
    Private Shared Function NewShape(Of T As {Shape, New})(ByVal type As MsoShapeType, ByVal text As String, ParamArray items() As Shape) As T
        Dim s As New T With {.Type = type}
        If type = msoTextEffect Then
            s.TextEffect.Text = text
        Else
            s.TextFrame.TextRange.Text = text
        End If
        s.GroupItems.AddRange(items)
        Return s
    End Function

    <Fact>
    Public Sub WordFileCountsMainTextAndTextBox()
        Assert.Equal(30, Count("sample.docx"))
    End Sub

    <Fact>
    Public Sub ExcelFileCountsCellsAndSheetNamesAndLeavesNoTextFile()
        ' The snapshot of the temp folder's .tmp files must match after counting, so counting
        ' leaves no new .tmp file behind.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "*.tmp")
        Assert.Equal(30, Count("sample.xlsx"))
        Assert.Equal(before, Directory.GetFiles(Path.GetTempPath(), "*.tmp"))
    End Sub

    <Fact>
    Public Sub PowerPointFileCountsShapesMergedCellOnceAndNotes()
        Assert.Equal(35, Count("sample.pptx"))
    End Sub

    <Fact>
    Public Sub PdfFileWithSpaceInNameIsCounted()
        ' The space in the file name is part of what is tested.
        Assert.Equal(53, Count("sample text.pdf"))
    End Sub

    <Fact>
    Public Sub CancelledCountEndsInOperationCanceled()
        Dim w = NewWorker()
        ' Cancelling before the count starts makes CancellationPending true already, so the first
        ' addString call throws.
        w.CancelAsync()
        Assert.Throws(Of OperationCanceledException)(Sub() Count("sample.docx", w))
    End Sub

    <Fact>
    Public Sub TextLogHoldsCountedText()
        Dim log As New MemoryStream
        ' TextLog is global, so it is reset in Finally; the other tests pass no writer, and with
        ' the setting on, addString would write to Nothing.
        JCount.My.MySettings.Default.TextLog = True
        Try
            Using sw As New StreamWriter(log)
                Count("sample.docx", log:=sw)
            End Using
        Finally
            JCount.My.MySettings.Default.TextLog = False
        End Try
        ' MemoryStream.ToArray still works after disposing the StreamWriter has closed the stream.
        Dim text = System.Text.Encoding.UTF8.GetString(log.ToArray())
        Assert.Contains("本文の一行目です。", text)
        Assert.Contains("箱の中の文字", text)
    End Sub

    <Fact>
    Public Sub WordDocumentWalksShapesAndCountsEmbeddedDocuments()
        NewWorker()
        Dim embedded As New Word.Document With {.Saved = True}
        embedded.Range.Text = "埋め込み" & vbCr
        Dim book As New Excel.Workbook
        book.Worksheets.Add(New Excel.Worksheet)
        book.Worksheets(0).Rows.Add(New List(Of String) From {"表"})
        Dim doc As New Word.Document
        doc.Range.Text = "本文 です" & vbCr
        doc.Shapes.Add(NewShape(Of Word.Shape)(msoGroup, Nothing,
            New Word.Shape With {.Type = msoCanvas, .CanvasItems = New List(Of Word.Shape) From {NewShape(Of Word.Shape)(msoTextBox, "キャンバス")}},
            NewShape(Of Word.Shape)(msoTextEffect, "ワードアート")))
        doc.Shapes.Add(NewShape(Of Word.Shape)(msoPicture, Nothing))
        doc.Shapes.Add(New Word.Shape With {.Type = msoOLEObject, .OLEFormat = New Word.OLEFormat With {.ClassType = "Word.Document.12", .Object = embedded}})
        doc.InlineShapes.Add(New Word.InlineShape)
        doc.InlineShapes.Add(New Word.InlineShape)
        doc.InlineShapes(1).TextEffect.Text = "絵文字"
        doc.InlineShapes.Add(New Word.InlineShape With {.Type = Word.WdInlineShapeType.wdInlineShapeEmbeddedOLEObject, .OLEFormat = New Word.OLEFormat With {.ClassType = "Excel.Sheet.12", .Object = book}})

        Call New DOCCounter(doc).ExtractText()

        ' 本文です is 4 once the space is left out, キャンバス 5, ワードアート 6, the embedded 埋め込み 4, the inline
        ' 絵文字 3 and the embedded sheet's 表 1; the picture and the first inline shape have no text.
        Assert.Equal(4 + 5 + 6 + 4 + 3 + 1, result.Count)
        ' The document handed in stays open, while the embedded one that was opened for counting
        ' is closed.
        Assert.False(doc.Closed)
        Assert.True(embedded.Closed)
    End Sub

    <Fact>
    Public Sub EmbeddedExcelSheetCountsCellsShapesAndChartTitles()
        NewWorker()
        Dim sheet As New Excel.Worksheet
        sheet.Rows.Add(New List(Of String) From {"一", "", "二"})
        sheet.Rows.Add(New List(Of String) From {"", "三"})
        sheet.Shapes.Add(NewShape(Of Excel.Shape)(msoTextBox, New String("長"c, 600)))
        sheet.Shapes.Add(NewShape(Of Excel.Shape)(msoPicture, Nothing))
        sheet.Shapes.Add(NewShape(Of Excel.Shape)(msoGroup, Nothing, NewShape(Of Excel.Shape)(msoTextEffect, "ワード")))
        Dim chart As New Excel.Chart With {.HasTitle = True}
        chart.ChartTitle.Text = "グラフ"
        chart.Axes.AddRange({New Excel.Axis With {.HasTitle = True}, New Excel.Axis})
        chart.Axes(0).AxisTitle.Text = "横軸"
        chart.Axes(1).AxisTitle.Text = "無題"
        sheet.ChartObjects.Add(New Excel.ChartObject With {.Chart = chart})
        Dim book As New Excel.Workbook
        book.Worksheets.Add(sheet)
        book.Charts.Add(New Excel.Chart With {.HasTitle = True})
        book.Charts(0).ChartTitle.Text = "別シート"

        Call New XLSCounter(book).ExtractTextFromOLEExcelSheet()

        ' Cells 一, 二 and 三 make 3, the text box 600, ワード 3, グラフ 3, 横軸 2 and the chart sheet's 別シート
        ' 4; 無題 is left out because its axis has HasTitle False.
        Assert.Equal(3 + 600 + 3 + 3 + 2 + 4, result.Count)
    End Sub

    <Fact>
    Public Sub SlideErrorIsReportedThenThrownNamingTheSlide()
        Dim pres As New PowerPoint.Presentation With {.Saved = True}
        pres.Slides.AddRange({New PowerPoint.Slide, New PowerPoint.Slide})
        ' Slide 1's notes page has one placeholder, so its text is not read.
        pres.Slides(0).NotesPage.Shapes.Placeholders.Add(NewShape(Of PowerPoint.Shape)(msoPlaceholder, "読まない"))
        pres.Slides(0).Shapes.Add(NewShape(Of PowerPoint.Shape)(msoTextEffect, "一枚目"))
        pres.Slides(1).NotesPage.Shapes.Placeholders.AddRange({New PowerPoint.Shape, NewShape(Of PowerPoint.Shape)(msoPlaceholder, "ノート")})
        pres.Slides(1).Shapes.Add(New PowerPoint.Shape With {.HasTextFrame = True})
        ' GetObject looks up this table by path name first, so the built presentation is counted
        ' without any file being read.
        RunningObjectTable.Objects("built.pptx") = pres

        Dim ex = Assert.Throws(Of ApplicationException)(Sub() CountFile("built.pptx", NewWorker(), Nothing))

        Assert.StartsWith("2番目のスライド", ex.Message)
        ' The thrown exception is the same object as the last progress report's UserState, which
        ' MainForm shows through its MoreMessage.
        Assert.Same(ex, reported.Last().UserState)
        Assert.StartsWith("built.pptxの", ex.Data("MoreMessage"))
        ' 6 is 一枚目's 3 plus ノート's 3: 読まない is skipped, and slide 2's notes were counted before its
        ' shape failed.
        Assert.Equal(6, result.Count)
    End Sub

    <Fact>
    Public Sub FileTypeWithNoVerbIsRejectedBeforeOpening()
        ' A .txt file falls to DOCCounter in CountFile's Case Else; the file need not exist for
        ' the expected Exception.
        Assert.Throws(Of Exception)(Sub() Count("missing.txt"))
    End Sub

End Class
