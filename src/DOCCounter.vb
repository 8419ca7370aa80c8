' Counts a Word document's text: its body, floating shapes (walked recursively through groups and
' canvases), WordArt text, pictures that carry text effects, and embedded Word or Excel objects,
' all passed to the inherited addString. The document comes either from a file, opened in a new
' Word instance, or from an existing document object; embedded documents use the second route
' through a nested DOCCounter. ExtractText reports 50 after the body text. It closes the document,
' and quits any Word instance this class started, only if the document had no unsaved changes at
' construction.
Imports System.Windows.Forms

Public Class DOCCounter
    Inherits Counter

    Private wa As Word.Application
    Private wd As Word.Document
    Private wdSaved As Boolean

    Public Sub New(ByVal fileName As String)
        ' Verbs lists the shell verbs registered for the file's extension; an empty list means no
        ' application is associated, so construction fails before Word is ever started.
        Dim oInfo As New System.Diagnostics.ProcessStartInfo(fileName)

        If oInfo.Verbs.Length = 0 Then
            Throw New Exception
        End If

        wa = New Word.ApplicationClass
        Try
            Me.wd = Me.wa.Documents.Open(fileName, False)
        Catch
            Me.wa.Quit()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.wa)
            Throw
        End Try
        ' Records whether the document had unsaved changes, so cleanup in ExtractText leaves
        ' edited documents open.
        Me.wdSaved = Me.wd.Saved

    End Sub

    ''' <summary>
    ''' Leaves wa as Nothing, so ExtractText's cleanup closes this document but never quits a Word
    ''' application it did not start.
    ''' </summary>
    Public Sub New(ByVal senderWd As Word.Document)
        Me.wd = senderWd
        Me.wdSaved = Me.wd.Saved

    End Sub

    Public Overrides Sub ExtractText()
        Me.countByWordStat(Me.wd)

        If My.Settings.TextLog Then
            sw.WriteLine(Me.wd.Range.Text)
        End If

        worker.ReportProgress(50)

        Try
            For Each wShape As Word.Shape In Me.wd.Shapes
                Me.ExtractFrom(wShape)

            Next

            For Each wInlineShape As Word.InlineShape In Me.wd.InlineShapes
                If wInlineShape.Type = Word.WdInlineShapeType.wdInlineShapeEmbeddedOLEObject Then
                    Me.ExtractFrom(wInlineShape.OLEFormat)

                ElseIf wInlineShape.Type = Word.WdInlineShapeType.wdInlineShapePicture Then
                    ' Reading TextEffect.Text throws for pictures without a text effect; this
                    ' probe skips those pictures before the value is read again below.
                    Try
                        Dim t As String = wInlineShape.TextEffect.Text

                    Catch ex As Exception
                        Continue For
                    End Try

                    Me.addString(wInlineShape.TextEffect.Text)

                End If

            Next

        Catch cancelEx As OperationCanceledException
            Throw

        Finally
            ' Saved is set back to its recorded value before closing without saving, so Select or
            ' extraction cannot cause a save prompt.
            If Me.wdSaved Then
                Me.wd.Select()
                Me.wd.Saved = Me.wdSaved

                Me.wd.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.wd)
                If Me.wa IsNot Nothing Then
                    Me.wa.Quit()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(Me.wa)
                End If
            End If

        End Try

    End Sub

    Protected Sub ExtractFrom(ByVal ole As Word.OLEFormat)
        ' Embedded Word content goes through a nested DOCCounter, whose own ExtractText closes the
        ' embedded document when it was unmodified.
        If ole.ClassType = "Word.Picture.8" Or ole.ClassType = "Word.Document.8" Or ole.ClassType = "Word.Document.12" Then
            Dim wd As Word.Document = CType(ole.Object, Word.Document)
            Dim ct As New DOCCounter(wd)

            ct.ExtractText()

        ElseIf ole.ClassType = "Excel.Sheet.8" Or ole.ClassType = "Excel.Sheet.12" Then
            ' The object is activated first so that ole.Object can be cast to a Workbook.
            ole.DoVerb(Word.WdOLEVerb.wdOLEVerbDiscardUndoState)
            Dim sheets As Excel.Workbook = CType(ole.Object(), Excel.Workbook)
            Dim xlsCnt As New XLSCounter(sheets)

            xlsCnt.ExtractTextFromOLEExcelSheet()

            sheets.Close()

        End If

    End Sub

    Protected Sub ExtractFrom(ByVal shape As Word.Shape)
        ' Drawing canvases hold shapes like groups and are walked the same way, through CanvasItems.
        If shape.Type = Office.MsoShapeType.msoGroup Or shape.Type = Office.MsoShapeType.msoCanvas Then
            For Each wGItem As Word.Shape In If(shape.Type = Office.MsoShapeType.msoCanvas, shape.CanvasItems, shape.GroupItems)
                Me.ExtractFrom(wGItem)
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

        ' Reached only by shapes that are not groups, canvases, WordArt or OLE objects.
        If shape.TextFrame.HasText Then
            Me.addString(shape.TextFrame.TextRange.Text)

        End If

    End Sub

End Class
