' Stand-in for Office's shared library (Microsoft.Office.Core), with the parts that the stand-in
' Word, Excel and PowerPoint share and the reading of their files.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports <xmlns:rel="http://schemas.openxmlformats.org/package/2006/relationships">

Namespace Global.Microsoft.Office.Core

    Public Enum MsoShapeType
        msoAutoShape
        msoGroup
        msoCanvas
        msoTextEffect
        msoTextBox
        msoPicture
        msoPlaceholder
        msoOLEObject
    End Enum

    ''' <summary>Text that was never set (a picture's) fails to be read, as in Office.</summary>
    Public Class TextRange
        Friend Value As String

        Public Property Text As String
            Get
                If Value Is Nothing Then
                    Throw New COMException("This shape has no text.")
                End If
                Return Value
            End Get
            Set(ByVal text As String)
                Value = text
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Text.Length
            End Get
        End Property
    End Class

    Public Class TextFrame
        Public Property TextRange As New TextRange

        Public ReadOnly Property HasText As Boolean
            Get
                Return TextRange.Value <> ""
            End Get
        End Property

        Public Function Characters(Optional ByVal start As Integer = 1, Optional ByVal length As Integer = Integer.MaxValue) As TextRange
            Return New TextRange With {.Text = Mid(TextRange.Text, start, Math.Min(length, TextRange.Text.Length))}
        End Function
    End Class

    Public Class Shape
        Public Property Type As MsoShapeType
        Public Property GroupItems As New List(Of Shape)
        Public Property TextEffect As New TextRange
        Public Property TextFrame As New TextFrame
    End Class

    ''' <summary>The parts of a .docx, .xlsx or .pptx file.</summary>
    Friend Module OpenXml
        Function Load(ByVal zip As ZipArchive, ByVal part As String) As XDocument
            Dim entry = zip.GetEntry(part)
            If entry Is Nothing Then
                Return Nothing
            End If
            Using s = entry.Open()
                Return XDocument.Load(s)
            End Using
        End Function

        ''' <summary>The part that a relationship of part points at, by its Id or the end of its Type.</summary>
        Function Target(ByVal zip As ZipArchive, ByVal part As String, ByVal idOrType As String) As String
            Dim rels = Load(zip, IO.Path.GetDirectoryName(part) & "/_rels/" & IO.Path.GetFileName(part) & ".rels")
            For Each r In rels...<rel:Relationship>
                If r.@Id = idOrType OrElse r.@Type.EndsWith("/" & idOrType) Then
                    Return New Uri(New Uri("file:///" & part), r.@Target).AbsolutePath.Substring(1)
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The text of each paragraph but its nested ones, ended by vbCr.</summary>
        Function Paragraphs(ByVal ps As IEnumerable(Of XElement)) As String
            Return String.Concat(ps.Select(Function(p) String.Concat(p.Descendants(p.Name.Namespace + "t").Where(Function(t) t.Ancestors(p.Name).First() Is p).Select(Function(t) t.Value)) & vbCr))
        End Function
    End Module

End Namespace
