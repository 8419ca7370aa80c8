' Counts a PowerPoint presentation bound through GetObject. For each slide it adds the second
' notes-page placeholder's text and the text of every shape, recursing into groups and reading
' text effects, table cells and embedded Word or Excel objects. Progress is the percentage of
' slides finished. A COM error becomes an ApplicationException naming the failing slide, which is
' first reported through worker and then thrown. The presentation is closed only if it had no
' unsaved changes at construction, and it is released in every case.
Imports System.Windows.Forms

Public Class PPTCounter
    Inherits Counter

    Private pp As PowerPoint.Presentation
    Private ppSaved As Boolean

    Public Sub New(ByVal fileName As String)

        Me.pp = GetObject(fileName)
        Me.ppSaved = Me.pp.Saved

    End Sub

    Public Overrides Sub ExtractText()
        Dim slideCount As Integer
        Try
            For Each ppSlide As PowerPoint.Slide In Me.pp.Slides
                ' Index 2 is read only when the notes page has at least two placeholders; other
                ' slides add no notes text.
                If ppSlide.NotesPage.Shapes.Placeholders.Count > 1 Then
                    addString(ppSlide.NotesPage.Shapes.Placeholders.Item(2).TextFrame.TextRange.Text)
                End If

                For Each ppShape As PowerPoint.Shape In ppSlide.Shapes
                    Me.ExtractFrom(ppShape)
                Next

                slideCount = slideCount + 1

                ' The Double result is converted to Integer with banker's rounding. For example,
                ' slide 3 of 8 gives 37.5, which rounds to 38.
                worker.ReportProgress(slideCount / Me.pp.Slides.Count * 100)

            Next

        Catch cancelEx As OperationCanceledException
            Throw
        Catch comEx As System.Runtime.InteropServices.COMException
            ' slideCount holds the number of finished slides, so adding 1 gives the one-based
            ' number of the slide that failed.
            Dim ppEx As New ApplicationException((slideCount + 1) & "番目のスライドの読み取り中にエラーが発生しました。")
            ' The longer message adds the file name and asks the user to check that the slide's
            ' text is editable.
            ppEx.Data("MoreMessage") = result.FileName & "の" & vbCrLf & (slideCount + 1) & "番目のスライドの読み取り中にエラーが発生しました。" & vbCrLf & _
                "該当するページを開いて全ての文字列部分が編集可能であるか御確認下さい。" & vbCrLf & _
                "カウントを中断します。"
            worker.ReportProgress(0, ppEx)

            Throw ppEx

        Finally
            If ppSaved Then
                pp.Close()
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(pp)

        End Try

    End Sub

    Protected Sub ExtractFrom(ByVal shape As PowerPoint.Shape)
        If shape.Type = Office.MsoShapeType.msoGroup Then
            For Each ppGItem As PowerPoint.Shape In shape.GroupItems
                Me.ExtractFrom(ppGItem)
            Next

            Return
        End If

        If shape.Type = Office.MsoShapeType.msoTextEffect Then
            Me.addString(shape.TextEffect.Text)

            Return
        End If

        If shape.Type = Office.MsoShapeType.msoOLEObject Then
            Me.ExtractFrom(shape.OLEFormat)
            Return
        End If

        If shape.HasTable Then
            Dim linkedCells As New Hashtable()
            For Each r As PowerPoint.Row In shape.Table.Rows
                For Each c As PowerPoint.Cell In r.Cells
                    ' Merged cells report the same shape position, so keying by Left and Top adds
                    ' merged text only once. A missing key reads as not yet seen.
                    Dim key As String = c.Shape.Left & "," & c.Shape.Top
                    If Not linkedCells(key) Then
                        Me.addString(c.Shape.TextFrame.TextRange.Text)
                        linkedCells(key) = True
                    End If
                Next
            Next

        ElseIf shape.HasTextFrame Then
            Me.addString(shape.TextFrame.TextRange.Text)

        End If

    End Sub

    Protected Sub ExtractFrom(ByVal ole As PowerPoint.OLEFormat)
        If ole.ProgID = "Word.Picture.8" Or ole.ProgID = "Word.Document.8" Or ole.ProgID = "Word.Document.12" Then
            Dim wd As Word.Document = CType(ole.Object, Word.Document)
            Dim ct As New DOCCounter(wd)

            ct.ExtractText()

        ElseIf ole.ProgID = "Excel.Sheet.8" Or ole.ProgID = "Excel.Sheet.12" Then
            Dim sheets As Excel.Workbook = CType(ole.Object, Excel.Workbook)
            Dim xlsCnt As New XLSCounter(sheets)

            xlsCnt.ExtractTextFromOLEExcelSheet()

            sheets.Close()

        End If

    End Sub

End Class
