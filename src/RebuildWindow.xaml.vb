' Runs the database rebuild in a dialog. On load it reads the DaimonNo rows for NendoCode 2019
' from the master index. A BackgroundWorker then walks those rows and sets each row's document and
' answer existence flags from whether the matching files exist on disk. The master connection
' opened on the UI thread stays open for the worker, which closes it on each exit path. The worker
' also reuses it for a final update on a second database. The completion handler writes
' pb_nResultCode, which MainWindow reads after ShowDialog returns.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Namespace RebuildDB
Public Class RebuildWindow

    Const MSG_REBUILDDB_FINISH As String = "データベース再構築の最終処理を行っています…"
    Const MSG_REBUILDDB_DONE As String = "データベース再構築が終了しました"
    Const MSG_REBUILDDB_CANCEL As String = "データベース再構築がキャンセルされました"
    Const MSG_REBUILDDB_ERROR As String = "データベース再構築でエラーが発生しました"

    ''' <summary>
    ''' Opened in Rebuild and used from the worker thread. After the row loop its connection string
    ''' is replaced so it can reach the second database.
    ''' </summary>
    Private pv_oleCnMaster As OleDbConnection = New OleDbConnection
    ''' <summary>
    ''' Filled once in Rebuild. The worker reads rows by index up to pv_nRecordCount, so both must
    ''' be set before RunWorkerAsync.
    ''' </summary>
    Private pv_dsMainIndex As DataSet = New DataSet
    Private pv_nRecordCount As Integer = 0

    Private backgroundWorker As BackgroundWorker = New BackgroundWorker()

    Private Sub RebuildWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim myWindow As WindowNotClose = New WindowNotClose()
        myWindow.DisabledCloseButton(Me)

        Rebuild()
    End Sub

    ''' <summary>
    ''' Returns True once the worker has started, not when the rebuild finishes. An exception before
    ''' that point reports the error, sets result code 3 and turns the stop button into a close
    ''' button.
    ''' </summary>
    Private Function Rebuild() As Boolean

        Rebuild = False

        Dim sSQL As String
        sSQL = ""

        Try
            mdlCommon.pb_sIndexFilePath = Path.Combine(XamCommonSettings.Instance.databaseDir, "IndexTbl_" & mdlXamRegTool.MY_SUBJECT_CODE & ".mdb")
            pv_oleCnMaster.ConnectionString = CreateMasterDBConnStr()

            sSQL = "SELECT DaimonNo FROM MainIndex WHERE NendoCode = " & "2019"
            ' Fill opens and closes the connection itself when it starts closed, so the Close and
            ' Open that follow leave it open for the worker.
            Using oleDA As OleDbDataAdapter = New OleDbDataAdapter(sSQL, pv_oleCnMaster)
                oleDA.Fill(pv_dsMainIndex)
                pv_nRecordCount = pv_dsMainIndex.Tables(0).Rows.Count
            End Using
            pv_oleCnMaster.Close()

            pv_oleCnMaster.Open()

            With ProgressBar1
                .Minimum = 0.0
                ' Leaves about five percent of headroom for the final step. With 200 rows Maximum
                ' is 210, so reporting row 199 shows about 95 percent until completion sets the
                ' bar to Maximum.
                .Maximum = pv_nRecordCount * 1.05
            End With

            With backgroundWorker
                AddHandler .DoWork, AddressOf Me.backgroundWorker_DoWork
                AddHandler .ProgressChanged, AddressOf Me.backgroundWorker_ProgressChanged
                AddHandler .RunWorkerCompleted, AddressOf Me.backgroundWorker_RunWorkerCompleted

                .WorkerReportsProgress = True
                .WorkerSupportsCancellation = True

                .RunWorkerAsync()
            End With

            Rebuild = True

        Catch ex As Exception

            If backgroundWorker.IsBusy Then
                backgroundWorker.CancelAsync()
            End If

            If (pv_oleCnMaster.State <> ConnectionState.Closed) Then
                pv_oleCnMaster.Close()
            End If

            btnStop.Cursor = Nothing
            ProgressBar1.Cursor = Nothing
            Label1.Cursor = Nothing
            Me.Cursor = Nothing

            DoEvents()

            MessageBox.Show(Reflection.MethodBase.GetCurrentMethod().Name & "#" & Err.Number & vbNewLine & Err.Description, "エラー", MessageBoxButton.OK, MessageBoxImage.Error)
            pb_nResultCode = 3    'エラー終了
            Label1.Content = MSG_REBUILDDB_ERROR
            btnStop.Content = "閉じる"
        Finally
            btnStop.Cursor = Nothing
            ProgressBar1.Cursor = Nothing
            Label1.Cursor = Nothing
            Me.Cursor = Nothing

            ' Also runs on success, so the button can be used to cancel while the worker runs.
            btnStop.IsEnabled = True   'OK

            DoEvents()
        End Try

    End Function

    Private Sub btnStop_Click(sender As Object, e As RoutedEventArgs) Handles btnStop.Click

        ' The button only shows this text after the worker finishes or Rebuild fails, so the same
        ' button cancels while running and closes afterwards. Closing also removes the marker file
        ' under Update if it exists.
        If btnStop.Content = "閉じる" Then

            Dim sFilePath As String = IO.Path.Combine(XamCommonSettings.Instance.databaseDir, "Update", "___$$$BootRebuild$$$___.$$$")
            If My.Computer.FileSystem.FileExists(sFilePath) Then
                Call My.Computer.FileSystem.DeleteFile(sFilePath)
            End If

            Me.Close()
        Else
            ' Stays disabled against repeat clicks until RunWorkerCompleted enables it again.
            btnStop.IsEnabled = False   'いったんDisable

            backgroundWorker.CancelAsync()
        End If

    End Sub

    Private Sub backgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim bw = CType(sender, BackgroundWorker)

        Dim nCount As Integer
        Dim sSQL As String
        Dim strDaimonNo As String
        Dim sDocPath As String
        Dim sAnsPath As String

        sDocPath = ""
        sAnsPath = ""
        ' Each row is updated before the cancel check, so a cancel finishes the current row and
        ' leaves earlier rows updated. Any failure closes the connection and returns the error
        ' text as the result instead of throwing.
        For nCount = 0 To pv_nRecordCount - 1


            Try

                strDaimonNo = pv_dsMainIndex.Tables(0).Rows(nCount).Item("DaimonNo")
                ' The document-application setting picks the subfolder and the extension. Files
                ' sit under data folder index 19 (2019 - 2000), in a subfolder named by the first
                ' four characters of DaimonNo, and the answer file adds an "a". For example,
                ' 1234567 gives 1234\1234567.DOC and 1234\1234567a.DOC.
                If XamUserSettings.Instance.initDocApp.ToLower() = "word" Then
                    sDocPath = Path.Combine(XamCommonSettings.Instance.dataDir(2019 - 2000), "Word", strDaimonNo.Substring(0, 4), strDaimonNo & ".DOC")
                    sAnsPath = Path.Combine(XamCommonSettings.Instance.dataDir(2019 - 2000), "Word", strDaimonNo.Substring(0, 4), strDaimonNo & "a.DOC")
                Else
                    sDocPath = Path.Combine(XamCommonSettings.Instance.dataDir(2019 - 2000), "Ichitaro", strDaimonNo.Substring(0, 4), strDaimonNo & ".JTD")
                    sAnsPath = Path.Combine(XamCommonSettings.Instance.dataDir(2019 - 2000), "Ichitaro", strDaimonNo.Substring(0, 4), strDaimonNo & "a.JTD")
                End If

                ' The File.Exists results are concatenated into the SQL as True or False literals,
                ' while DaimonNo goes through the positional ? parameter.
                sSQL = "UPDATE MainIndex SET " &
                    "DocExistCode = " & File.Exists(sDocPath) & ", " &
                    "AnsExistCode = " & File.Exists(sAnsPath) & " " &
                    "WHERE DaimonNo = ?"

                Using oleCmdUPDATE As OleDbCommand = New OleDbCommand(sSQL, pv_oleCnMaster)
                    oleCmdUPDATE.Parameters.AddWithValue("@DaimonNo", strDaimonNo)
                    oleCmdUPDATE.ExecuteNonQuery()
                End Using

            Catch ex As Exception
                If (pv_oleCnMaster.State <> ConnectionState.Closed) Then
                    pv_oleCnMaster.Close()
                End If

                e.Result = MSG_REBUILDDB_ERROR
                Exit Sub
            End Try

            If bw.CancellationPending Then
                pv_oleCnMaster.Close()
                e.Cancel = True
                Exit Sub
            Else
                ' Passes the row index, not a percentage, and the progress handler uses it
                ' directly as the bar value.
                bw.ReportProgress(nCount)
            End If

        Next

        pv_oleCnMaster.Close()

        ' Reporting exactly pv_nRecordCount switches the label to the final-processing message.
        bw.ReportProgress(pv_nRecordCount)

        Try
            ' Points the same connection at the CreateDBConnStr database to clear the 2019 Select
            ' flag. It then calls CopyMDB_MasterToUser, whose False return is not checked.
            pv_oleCnMaster.ConnectionString = CreateDBConnStr()
            pv_oleCnMaster.Open()

            sSQL = "UPDATE YearSelect SET [Select] = False WHERE Year = 2019"
            Using oleCmdUPDATE As OleDbCommand = New OleDbCommand(sSQL, pv_oleCnMaster)
                oleCmdUPDATE.ExecuteNonQuery()
            End Using

            pv_oleCnMaster.Close()

            CopyMDB_MasterToUser(False)

        Catch ex As Exception
            If (pv_oleCnMaster.State <> ConnectionState.Closed) Then
                pv_oleCnMaster.Close()
            End If

            e.Result = MSG_REBUILDDB_ERROR
            Exit Sub
        End Try

        ' RunWorkerCompleted compares against this exact string to choose between result codes 1
        ' and 3.
        e.Result = MSG_REBUILDDB_DONE
    End Sub

    Private Sub backgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

        Me.Cursor = Cursors.Wait
        btnStop.Cursor = Cursors.AppStarting

        ProgressBar1.Value = e.ProgressPercentage

        ' With zero rows the loop never runs, so the report of 0 already matches and shows the
        ' final message.
        If (e.ProgressPercentage = pv_nRecordCount) Then
            Label1.Content = MSG_REBUILDDB_FINISH
        End If

    End Sub

    Private Sub backgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        btnStop.IsEnabled = True   'OK
        DoEvents()

        ' A cancel sets result code 2, which MainWindow handles by neither closing nor disabling
        ' its start button.
        If e.Cancelled = True Then
            pb_nResultCode = 2    'キャンセル終了
            ProgressBar1.Value = ProgressBar1.Minimum
            Label1.Content = MSG_REBUILDDB_CANCEL
        Else
            Label1.Content = e.Result.ToString()
            If (Label1.Content = MSG_REBUILDDB_DONE) Then
                pb_nResultCode = 1    '正常終了
                ProgressBar1.Value = ProgressBar1.Maximum
            Else
                pb_nResultCode = 3    'エラー終了
            End If
        End If

        btnStop.Content = "閉じる"

        btnStop.Cursor = Nothing
        ProgressBar1.Cursor = Nothing
        Label1.Cursor = Nothing
        Me.Cursor = Nothing

    End Sub


End Class
End Namespace
