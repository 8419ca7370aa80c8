' Counts the text of an Excel workbook that is opened through COM interop, passing each piece to
' addString from the JCount.Counter base. ExtractText first reads shape and chart titles from the
' live workbook. It then saves every worksheet as a Unicode tab-separated temp file, closes and
' releases the workbook, and rebuilds the cell strings from those files while reporting progress.
' Finally it deletes the temp files. ExtractTextFromOLEExcelSheet instead reads cells in place
' with Find and leaves the workbook open. Every method works on the shared xb, so ExtractText has
' to be the last call on an instance.
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.IO

Public Class XLSCounter
    Inherits JCount.Counter
    Private xb As Excel.Workbook

    Public Sub New(ByVal fileName As String)
        Try
            ''ファイルが他のプロセスで開かれている場合は下の行で例外を吐く
            File.Open(fileName, FileMode.Open, FileAccess.Read).Close()
        Catch e As Exception
            MsgBox("OKボタンを押すと次のファイルの未保存の部分が破棄され、カウントを続行します" & vbNewLine & _
                    "必要な場合は続行する前にExcelで保存操作を行ってください" & vbNewLine & vbNewLine & _
                    "ファイル名：" & Path.GetFileName(fileName) & vbNewLine & _
                    "フォルダ名：" & Path.GetDirectoryName(fileName), _
                MsgBoxStyle.OkOnly, "JCountは編集中のExcelファイルを検出しました")
        End Try
        xb = GetObject(fileName)
    End Sub

    ''' <summary>
    ''' Wraps a workbook that is already open and skips the file-lock check.
    ''' </summary>
    Public Sub New(ByVal SenderXb As Excel.Workbook)
        xb = SenderXb
    End Sub

    Public Overrides Sub ExtractText()
        ' Starts as Nothing so that the outer Finally deletes temp files only after saveAsText has
        ' returned them.
        Dim sheetFiles As Hashtable = Nothing
        Try
            Try
                'sheetごとにシェイプとチャートを適用
                For Each s As Excel.Worksheet In xb.Worksheets
                    For Each shp As Excel.Shape In s.Shapes
                        ExtractFrom(shp)
                    Next

                    For Each o As Excel.ChartObject In s.ChartObjects()
                        ExtractFrom(o.Chart)
                    Next
                Next
                'シートに属さないチャートもあるので、それにもセレクタをかける
                For Each c As Excel.Chart In xb.Charts
                    ExtractFrom(c)
                Next
                'のちに保存されたCSVからテキスト抽出を行うため
                sheetFiles = saveAsText()
            Catch e As OperationCanceledException
                Throw
            Finally
                ' Close and release run on every exit path, including cancellation; the CSV step
                ' that follows needs only the temp files.
                xb.Close()
                Marshal.ReleaseComObject(xb)
            End Try

            ''CSVファイルからテキスト抽出
            ExtractFromCSVFiles(sheetFiles)
        Catch e As OperationCanceledException
            Throw
        Finally
            '後処理
            If sheetFiles IsNot Nothing Then
                For Each f As String In sheetFiles.Values
                    My.Computer.FileSystem.DeleteFile(f)
                Next
            End If
        End Try
    End Sub

    Public Sub ExtractTextFromOLEExcelSheet()
        'sheetごとにシェイプとチャート、ファインドを適用
        For Each s As Excel.Worksheet In xb.Worksheets
            ExtractByFind(s)
            For Each shp As Excel.Shape In s.Shapes
                ExtractFrom(shp)
            Next

            For Each o As Excel.ChartObject In s.ChartObjects()
                ExtractFrom(o.Chart)
            Next
        Next

        'シートに属さないチャートもあるので、チャートについてもセレクタをかける
        For Each c As Excel.Chart In xb.Charts
            ExtractFrom(c)
        Next
    End Sub

    Protected Sub ExtractFrom(ByVal chart As Excel.Chart)
        ' Only chart titles and axis titles are counted.
        If chart.HasTitle Then
            addString(chart.ChartTitle.Text)
        End If

        For Each axis As Excel.Axis In chart.Axes()
            If axis.HasTitle Then
                addString(axis.AxisTitle.Text)
            End If
        Next
    End Sub

    Protected Sub ExtractFrom(ByVal shape As Excel.Shape)
        Dim ce As System.Runtime.InteropServices.COMException
        Dim cntCharacters As Integer = 0

        ' Groups recurse into their members, so nested text boxes are counted too.
        If shape.Type = Office.MsoShapeType.msoGroup Then
            For Each shp As Excel.Shape In shape.GroupItems
                ExtractFrom(shp)
            Next
        ElseIf shape.Type = Office.MsoShapeType.msoTextEffect Then
            addString(shape.TextEffect.Text)
        Else
            ''ありていに言えば．textframe.charactersメソッドを使うと
            ''長い文字列の場合'サーバーはビジーです'というエラーがなぜか出てくるので，
            ''それの回避のための割と汎用的な問題回避処理である．

            ''ちなみに，表題ないが図の場合には，値が返らないため
            ''cntCharactersは0のままである
            Try
                ' Shapes without a text frame throw a COMException here and are skipped.
                cntCharacters = shape.TextFrame.Characters().Count
            Catch ce
                Exit Sub
            End Try

            Dim text As String = ""
            ' Reads 255 characters at a time: for 600 characters, i takes the values 1, 256 and
            ' 511, giving three chunks, and the last call returns the remaining 90.
            For i As Integer = 1 To cntCharacters Step 255
                text &= shape.TextFrame.Characters(i, 255).Text
            Next
            If text <> "" Then
                addString(text)
            End If
        End If
    End Sub

    Private Sub ExtractFromCSVFiles(ByVal sheetFiles As Hashtable)
        Dim sheetCount As Integer
        ' Fields are runs of non-tab characters, so empty cells produce no match.
        Static dividePatern As New Regex("[^\t]+")
        Static capsulePatern As New Regex("""")

        For Each sheetName As String In sheetFiles.Keys
            addString(sheetName)
            Dim text() As String = File.ReadAllLines(sheetFiles(sheetName))
            Dim buf As String = Nothing
            Dim lineCount As Integer = 0

            ''全文と行数の多い少ないは相関しない。
            ''プログレスバーは大まかな目安であるが、
            ''最後まで動き続けるほうが、途中で止まるより望ましいであろう。
            For Each line As String In text
                Dim ms As MatchCollection = dividePatern.Matches(line)
                For i As Integer = 0 To ms.Count - 1
                    buf &= ms(i).Value
                    ' An odd number of quote marks means a quoted cell is still open. At the end
                    ' of a line, the cell continued past a line break, so CRLF is restored;
                    ' mid-line, a tab was inside it, so the tab is restored. For example, the
                    ' lines "x and y" join to x, CRLF, y.
                    If i = ms.Count - 1 AndAlso capsulePatern.Matches(buf).Count Mod 2 = 1 Then
                        buf &= vbCrLf
                    ElseIf capsulePatern.Matches(buf).Count Mod 2 = 1 Then
                        buf &= vbTab
                    Else
                        ' Once the quotes balance, the outer quotes are removed and doubled quotes
                        ' collapse, so "a""b" becomes a"b.
                        buf = Regex.Replace(buf, "^""(.+)""$", "$1", RegexOptions.Singleline)
                        buf = Regex.Replace(buf, """""", """")
                        addString(buf)
                        buf = Nothing
                    End If
                Next
                lineCount += 1
                worker.ReportProgress(CInt((lineCount / text.Length / sheetFiles.Count + sheetCount / sheetFiles.Count) * 100))
            Next
            sheetCount += 1
        Next
    End Sub

    Private Function saveAsText() As Hashtable
        ' GetTempFileName already creates each file, so alerts are turned off to let SaveAs
        ' overwrite it without a prompt.
        xb.Application.DisplayAlerts = False
        Dim sheetFiles As New Hashtable

        For Each s As Excel.Worksheet In xb.Worksheets
            Dim t As String = Path.GetTempFileName
            ' The key is the sheet name, which ExtractFromCSVFiles also counts as text.
            sheetFiles(s.Name) = t
            s.SaveAs(t, Excel.XlFileFormat.xlUnicodeText)
        Next

        Return sheetFiles
    End Function

    Private Sub ExtractByFind(ByVal sheet As Excel.Worksheet)
        'CAUTION(バグ？):リアルタイムでシート内の文字列を変更する事はできない。(そのRangeはリフレッシュされない)
        '.SpecialCellsについても同様なので文字列の検索には使えない模様
        Dim sheetCells = sheet.Cells

        ' Find("*") returns the first non-empty cell; FindNext wraps around the sheet, so the loop
        ' ends when it comes back to the first address.
        Dim curRange As Excel.Range = sheetCells.Find("*")
        If curRange IsNot Nothing Then
            Dim first As String = curRange.Address
            Do
                addString(curRange.Text)
                curRange = sheetCells.FindNext(curRange)
            Loop While curRange.Address <> first
        End If
    End Sub
End Class
