' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel). Workbook.Open reads a .xlsx.
Imports System.IO.Compression
Imports Microsoft.Office.Core
Imports <xmlns:x="http://schemas.openxmlformats.org/spreadsheetml/2006/main">
Imports <xmlns:r="http://schemas.openxmlformats.org/officeDocument/2006/relationships">

Namespace Global.Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlUnicodeText
    End Enum

    Public Class Application
        Public Property DisplayAlerts As Boolean
    End Class

    Public Class Workbook
        Public Property Application As New Application
        Public Property Worksheets As New List(Of Worksheet)
        Public Property Charts As New List(Of Chart)

        ''' <summary>
        ''' An empty body in this stub, unlike Excel, where Workbook.Close closes the workbook.
        ''' </summary>
        Public Sub Close()
        End Sub

        Friend Shared Function Open(ByVal fileName As String) As Workbook
            Dim book As New Workbook
            Using zip As New ZipArchive(IO.File.OpenRead(fileName))
                Dim sst = OpenXml.Load(zip, "xl/sharedStrings.xml")
                Dim strings = If(sst Is Nothing, New List(Of String), sst...<x:si>.Select(AddressOf Text).ToList())
                For Each s In OpenXml.Load(zip, "xl/workbook.xml")...<x:sheet>
                    Dim sheet As New Worksheet With {.Name = s.@name}
                    For Each c In OpenXml.Load(zip, OpenXml.Target(zip, "xl/workbook.xml", s.@r:id))...<x:c>
                        Dim row = CInt(c.Parent.@r) - 1
                        Dim column = c.@r.TakeWhile(AddressOf Char.IsLetter).Aggregate(0, Function(n, l) n * 26 + AscW(l) - 64) - 1
                        Do While sheet.Rows.Count <= row
                            sheet.Rows.Add(New List(Of String))
                        Loop
                        Do While sheet.Rows(row).Count <= column
                            sheet.Rows(row).Add("")
                        Loop
                        sheet.Rows(row)(column) = If(c.@t = "s", strings(CInt(c.<x:v>.Value)), If(c.@t = "inlineStr", Text(c.<x:is>(0)), c.<x:v>.Value))
                    Next
                    book.Worksheets.Add(sheet)
                Next
            End Using
            Return book
        End Function

        ''' <summary>A string's text, its phonetic reading left out.</summary>
        Private Shared Function Text(ByVal s As XElement) As String
            Return String.Concat(s.<x:t>.Concat(s.<x:r>.<x:t>).Select(Function(t) t.Value))
        End Function
    End Class

    Public Class Worksheet
        Public Property Name As String
        ''' <summary>The text of the cells, a list a row.</summary>
        Public Property Rows As New List(Of List(Of String))
        Public Property Shapes As New List(Of Shape)
        Public Property ChartObjects As New List(Of ChartObject)

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 0, -1)
            End Get
        End Property

        ''' <summary>Excel's Unicode text: UTF-16, a line a row, cells quoted as in CSV.</summary>
        Public Sub SaveAs(ByVal fileName As String, ByVal fileFormat As XlFileFormat)
            Dim lines = Rows.Select(Function(r) String.Join(vbTab, r.Select(Function(c) If(c.IndexOfAny({ChrW(9), ChrW(10), ChrW(13), """"c}) < 0, c, """" & c.Replace("""", """""") & """"))))
            IO.File.WriteAllText(fileName, String.Join(vbCrLf, lines) & vbCrLf, System.Text.Encoding.Unicode)
        End Sub
    End Class

    Public Class Range
        Private sheet As Worksheet
        Private row, column As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer)
            Me.sheet = sheet
            Me.row = row
            Me.column = column
        End Sub

        ''' <summary>
        ''' This stub gives the R1C1 form, such as R2C3, unlike Excel, whose Address defaults to the
        ''' absolute A1 form, such as $C$2.
        ''' </summary>
        Public ReadOnly Property Address As String
            Get
                Return "R" & (row + 1) & "C" & (column + 1)
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return sheet.Rows(row)(column)
            End Get
        End Property

        ''' <summary>
        ''' The argument what is ignored in this stub, so Find returns the first non-empty cell
        ''' after this range, unlike Excel, which searches for what.
        ''' </summary>
        Public Function Find(ByVal what As Object) As Range
            Return FindNext(Me)
        End Function

        ''' <summary>The next cell that holds text, in row order, wrapping round.</summary>
        Public Function FindNext(ByVal after As Range) As Range
            Dim found = sheet.Rows.SelectMany(Function(r, i) r.Select(Function(t, j) New Range(sheet, i, j))).Where(Function(c) c.Text <> "").ToList()
            Return If(found.FirstOrDefault(Function(c) c.row > after.row OrElse c.row = after.row AndAlso c.column > after.column), found.FirstOrDefault())
        End Function
    End Class

    Public Class Shape
        Inherits Core.Shape
    End Class

    Public Class ChartObject
        Public Property Chart As New Chart
    End Class

    Public Class Chart
        Public Property HasTitle As Boolean
        Public Property ChartTitle As New Core.TextRange
        Public Property Axes As New List(Of Axis)
    End Class

    Public Class Axis
        Public Property HasTitle As Boolean
        Public Property AxisTitle As New Core.TextRange
    End Class

End Namespace
