' Stand-in for PowerPoint's object model (Microsoft.Office.Interop.PowerPoint). Presentation.Open
' reads a .pptx.
Imports System.IO.Compression
Imports Microsoft.Office.Core
Imports Microsoft.Office.Core.MsoShapeType
Imports <xmlns:p="http://schemas.openxmlformats.org/presentationml/2006/main">
Imports <xmlns:a="http://schemas.openxmlformats.org/drawingml/2006/main">
Imports <xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships">

Namespace Global.Microsoft.Office.Interop.PowerPoint

    Public Class Presentation
        Public Property Saved As Boolean
        Public Property Slides As New List(Of Slide)

        ''' <summary>
        ''' An empty body in this stub, unlike PowerPoint, where Presentation.Close closes the
        ''' presentation.
        ''' </summary>
        Public Sub Close()
        End Sub

        Friend Shared Function Open(ByVal fileName As String) As Presentation
            Dim pres As New Presentation With {.Saved = True}
            Using zip As New ZipArchive(IO.File.OpenRead(fileName))
                For Each id In OpenXml.Load(zip, "ppt/presentation.xml")...<p:sldId>
                    Dim part = OpenXml.Target(zip, "ppt/presentation.xml", id.@r:id)
                    Dim slide As New Slide With {.Shapes = ReadShapes(OpenXml.Load(zip, part)...<p:spTree>(0))}
                    Dim notes = OpenXml.Target(zip, part, "notesSlide")
                    If notes IsNot Nothing Then
                        slide.NotesPage.Shapes.Placeholders.AddRange(ReadShapes(OpenXml.Load(zip, notes)...<p:spTree>(0)).Where(Function(s) s.Type = msoPlaceholder))
                    End If
                    pres.Slides.Add(slide)
                Next
            End Using
            Return pres
        End Function

        Private Shared Function ReadShapes(ByVal tree As XElement) As List(Of Shape)
            Dim shapes As New List(Of Shape)
            For Each e In tree.Elements()
                Dim shape As New Shape
                Select Case e.Name.LocalName
                    Case "sp"
                        shape.Type = If(e...<p:ph>.Any(), msoPlaceholder, msoAutoShape)
                        shape.HasTextFrame = e.<p:txBody>.Any()
                        shape.TextFrame.TextRange.Text = OpenXml.Paragraphs(e.<p:txBody>.<a:p>)
                    Case "grpSp"
                        shape.Type = msoGroup
                        shape.GroupItems.AddRange(ReadShapes(e))
                    Case "graphicFrame"
                        shape.HasTable = e...<a:tbl>.Any()
                        For Each tr In e...<a:tr>
                            Dim row As New Row
                            For Each tc In tr.<a:tc>
                                ' A merged cell is the cell it is merged into, with its position and text.
                                Dim cell As Cell
                                If tc.@hMerge = "1" Then
                                    cell = row.Cells(row.Cells.Count - 1)
                                ElseIf tc.@vMerge = "1" Then
                                    cell = shape.Table.Rows(shape.Table.Rows.Count - 1).Cells(row.Cells.Count)
                                Else
                                    cell = New Cell
                                    cell.Shape.Left = row.Cells.Count
                                    cell.Shape.Top = shape.Table.Rows.Count
                                    cell.Shape.TextFrame.TextRange.Text = OpenXml.Paragraphs(tc.<a:txBody>.<a:p>)
                                End If
                                row.Cells.Add(cell)
                            Next
                            shape.Table.Rows.Add(row)
                        Next
                    ' Pictures, connectors and any other element except sp, grpSp and graphicFrame
                    ' are left out of the list, unlike PowerPoint, whose Shapes holds every shape
                    ' on the slide.
                    Case Else
                        Continue For
                End Select
                shapes.Add(shape)
            Next
            Return shapes
        End Function
    End Class

    Public Class Slide
        Public Property Shapes As New List(Of Shape)
        Public Property NotesPage As New SlideRange
    End Class

    Public Class SlideRange
        Public Property Shapes As New Shapes
    End Class

    Public Class Shapes
        Public Property Placeholders As New Placeholders
    End Class

    Public Class Placeholders
        Inherits List(Of Shape)

        ''' <summary>Counted from 1, as PowerPoint's.</summary>
        Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Shape
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

    Public Class Shape
        Inherits Core.Shape
        Public Property OLEFormat As OLEFormat
        Public Property HasTextFrame As Boolean
        Public Property HasTable As Boolean
        Public Property Table As New Table
        Public Property Left As Single
        Public Property Top As Single
    End Class

    Public Class Table
        Public Property Rows As New List(Of Row)
    End Class

    Public Class Row
        Public Property Cells As New List(Of Cell)
    End Class

    Public Class Cell
        Public Property Shape As New Shape
    End Class

    Public Class OLEFormat
        Public Property ProgID As String
        Public Property [Object] As Object
    End Class

End Namespace
