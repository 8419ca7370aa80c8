Imports System.ComponentModel
Imports System.IO

''' <summary>
''' The main window: the files to count, each with its count, and the total.
''' </summary>
Public Class MainForm
    Inherits Form

    Private fileList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details}
    Private WithEvents addButton As New Button With {.Text = "ファイルを追加", .AutoSize = True}
    Private WithEvents countButton As New Button With {.Text = "カウント"}
    Private WithEvents stopButton As New Button With {.Text = "中止"}
    Private textLogCheck As New CheckBox With {.Text = "テキストログ"}
    Private progress As New ProgressBar
    Private totalLabel As New Label With {.Dock = DockStyle.Bottom}
    Private WithEvents worker As New BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
    ''' <summary>
    ''' Filled on the worker thread, one entry per counted file in list order, so entry i belongs to
    ''' list item i; after an error or a cancel it is shorter than the list.
    ''' </summary>
    Private results As New List(Of CountResult)
    ''' <summary>
    ''' Written on the worker thread before each file, then read in RunWorkerCompleted to name the
    ''' file that was being counted when an error ended the run.
    ''' </summary>
    Private countingFile As String

    Public Sub New()
        Me.Text = "JCount"
        Me.Width = 640
        fileList.Columns.Add("ファイル", 460)
        fileList.Columns.Add("文字数", 120, HorizontalAlignment.Right)
        ' Binding the box to My.Settings.TextLog lets DoWork and Counter.addString read the user's
        ' choice without touching the form from the worker thread.
        textLogCheck.DataBindings.Add("Checked", My.Settings, "TextLog")

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        bar.Controls.AddRange({addButton, countButton, stopButton, textLogCheck, progress})
        Me.Controls.AddRange({fileList, bar, totalLabel})
    End Sub

    Private Sub addButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles addButton.Click
        Dim dialog As New OpenFileDialog With {.Multiselect = True,
            .Filter = "Word・Excel・PowerPoint・PDF|*.doc;*.docx;*.xls;*.xlsx;*.ppt;*.pptx;*.pdf|すべてのファイル|*.*"}
        If dialog.ShowDialog() = DialogResult.OK Then
            For Each f As String In dialog.FileNames
                ' The empty second sub-item makes SubItems(1) exist, so RunWorkerCompleted can
                ' write the count into it.
                fileList.Items.Add(f).SubItems.Add("")
            Next
        End If
    End Sub

    Private Sub countButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles countButton.Click
        ' A second click during a run is ignored, since RunWorkerAsync throws while the worker is
        ' busy.
        If Not worker.IsBusy Then
            results.Clear()
            totalLabel.Text = "カウント中…"
            ' The paths are copied into a list on the UI thread, because DoWork must not read the
            ' ListView.
            worker.RunWorkerAsync(fileList.Items.Cast(Of ListViewItem).Select(Function(item) item.Text).ToList())
        End If
    End Sub

    Private Sub stopButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles stopButton.Click
        ' This only sets CancellationPending; the next Counter.addString call sees it and throws
        ' OperationCanceledException, which ends DoWork and arrives in RunWorkerCompleted as
        ' e.Error.
        worker.CancelAsync()
    End Sub

    Private Sub worker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles worker.DoWork
        Dim sw As StreamWriter = Nothing
        If My.Settings.TextLog Then
            ' One log per run is overwritten, not appended, in the Documents folder as UTF-8, and
            ' every file of the run writes into it.
            sw = New StreamWriter(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "TextLog.txt"), False, System.Text.Encoding.UTF8)
        End If

        Try
            For Each f As String In e.Argument
                countingFile = f
                results.Add(Counter.CountFile(f, worker, sw))
            Next
        Finally
            ' Runs on error and on cancel too, so the log is closed before the exception reaches
            ' RunWorkerCompleted as e.Error.
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    Private Sub worker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles worker.ProgressChanged
        progress.Value = e.ProgressPercentage

        ' A counter hands its error over as the user state before it throws.
        If TypeOf e.UserState Is Exception Then
            ' The text under the Data key "MoreMessage" is shown while the run is still going,
            ' before the thrown exception ends it.
            MsgBox(e.UserState.Data("MoreMessage"), MsgBoxStyle.Exclamation)
        End If
    End Sub

    Private Sub worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles worker.RunWorkerCompleted
        For i As Integer = 0 To fileList.Items.Count - 1
            ' With three files and an error in the third, results holds two entries, so the third
            ' cell is left blank; "#,0" shows 12345 as "12,345".
            fileList.Items(i).SubItems(1).Text = If(i < results.Count, results(i).Count.ToString("#,0"), "")
        Next
        ' The total covers only the files counted before a cancel or an error.
        totalLabel.Text = "合計：" & results.Sum(Function(r) r.Count).ToString("#,0") & " 文字"

        If TypeOf e.Error Is OperationCanceledException Then
            totalLabel.Text &= "（カウントを中止しました）"
        ElseIf e.Error IsNot Nothing Then
            ' Any error other than a cancel is shown with the path of the file that was being
            ' counted.
            MsgBox(countingFile & vbCrLf & e.Error.Message, MsgBoxStyle.Critical)
        End If
    End Sub

End Class
