' Stand-in for Word's object model (Microsoft.Office.Interop.Word). Documents.Open reads a .docx.
Imports System.IO.Compression
Imports Microsoft.Office.Core
Imports Microsoft.Office.Core.MsoShapeType
Imports <xmlns:w="http://schemas.openxmlformats.org/wordprocessingml/2006/main">
Imports <xmlns:wps="http://schemas.microsoft.com/office/word/2010/wordprocessingShape">

Namespace Global.Microsoft.Office.Interop.Word

    Public Enum WdStatistic
        wdStatisticCharacters
    End Enum

    Public Enum WdSaveOptions
        wdDoNotSaveChanges
    End Enum

    Public Enum WdOLEVerb
        wdOLEVerbDiscardUndoState
    End Enum

    Public Enum WdInlineShapeType
        wdInlineShapePicture
        wdInlineShapeEmbeddedOLEObject
    End Enum

    Public Class Application
        Public Property Documents As New Documents

        ''' <summary>
        ''' An empty body in this stub, unlike Word, where Quit closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Documents
        ''' <summary>The body's paragraphs are the main text, its text boxes the shapes.</summary>
        Public Function Open(ByVal fileName As Object, Optional ByVal confirmConversions As Object = Nothing) As Document
            Dim doc As New Document With {.Saved = True}
            Using zip As New ZipArchive(IO.File.OpenRead(fileName))
                Dim body = OpenXml.Load(zip, "word/document.xml")
                doc.Range.Text = OpenXml.Paragraphs(body...<w:p>.Where(Function(p) Not p.Ancestors(GetXmlNamespace(w) + "txbxContent").Any()))
                For Each box In body...<wps:txbx>
                    Dim shape As New Shape With {.Type = msoTextBox}
                    shape.TextFrame.TextRange.Text = OpenXml.Paragraphs(box...<w:p>)
                    doc.Shapes.Add(shape)
                Next
            End Using
            Return doc
        End Function
    End Class

    Public Class Document
        Public Property Saved As Boolean
        Public Property Closed As Boolean
        Public Property Range As New Core.TextRange With {.Text = ""}
        Public Property Shapes As New List(Of Shape)
        Public Property InlineShapes As New List(Of InlineShape)

        Public Sub [Select]()
        End Sub

        ''' <summary>
        ''' In this stub saveChanges is ignored and the call only sets Closed, which the tests read;
        ''' it is not a property of Word's Document.
        ''' </summary>
        Public Sub Close(Optional ByVal saveChanges As Object = Nothing)
            Closed = True
        End Sub

        ''' <summary>wdStatisticCharacters: the characters of the main text, white space left out.</summary>
        Public Function ComputeStatistics(ByVal statistic As WdStatistic) As Integer
            Return Range.Text.Count(Function(c) Not Char.IsWhiteSpace(c))
        End Function
    End Class

    Public Class Shape
        Inherits Core.Shape
        Public Property OLEFormat As OLEFormat
        Public Property CanvasItems As New List(Of Shape)
    End Class

    Public Class InlineShape
        Public Property Type As WdInlineShapeType
        Public Property TextEffect As New Core.TextRange
        Public Property OLEFormat As OLEFormat
    End Class

    Public Class OLEFormat
        Public Property ClassType As String
        Public Property [Object] As Object

        ''' <summary>
        ''' An empty body in this stub, unlike Word, where DoVerb activates the embedded object.
        ''' </summary>
        Public Sub DoVerb(Optional ByVal verbIndex As Object = Nothing)
        End Sub
    End Class

End Namespace
