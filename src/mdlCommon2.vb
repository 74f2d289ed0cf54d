' Database file maintenance and page-title updates. CopyMDB_MasterToUser backs up the master
' database and, when the user database is missing, creates it from a master copy. UpdateTestDate
' opens the CreateDBConnStr database and writes a new page title into the question and answer
' listing tables through two single-statement helpers. CopyMDB_MasterToUser and UpdateTestDate
' catch their own errors and return False.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows

Namespace RebuildDB
Partial Module mdlCommon2

    ''' <summary>
    ''' Rows changed by the latest Conv_ update. After UpdateTBL_PrjKeisaiTitle it holds the answer
    ''' table's count.
    ''' </summary>
    Public pb_nAdoRecordsAffected As Integer

    Public Sub CallDispFile()

    End Sub


    '戻り値　True：作成OK／False：作成できなかった
    Public Function CopyMDB_MasterToUser(ByVal bolFromCheckDBUpdate As Boolean) As Boolean

        ' With bolFromCheckDBUpdate True, the backup comes from a fixed folder under Backup and
        ' goes into the special backup folder, and the current master file is deleted first. With
        ' False, the live master file is backed up into the common backup folder. Any exception
        ' returns False.
        Const CODE_SUCCESS As Integer = 0

        Dim FILE_MASTER As String = IO.Path.Combine(XamCommonSettings.Instance.databaseDir, DBFILE_MASTER)
        Dim FILE_USER As String = IO.Path.Combine(XamCommonSettings.Instance.databaseDir, mdlCommon2.DBFILE_USER)
        Dim TEMP_FILE_USER As String = IO.Path.Combine(XamCommonSettings.Instance.databaseDir, "Temp_" & DBFILE_USER)

        Dim sBackupSourceFilePath As String
        Dim sDatabaseBackupDir As String
        Dim sBackupTargetFilePath As String
        Dim nResultCode As Integer

        Try

            nResultCode = CODE_SUCCESS

            If bolFromCheckDBUpdate Then
                '★★★固定化！！！
                sBackupSourceFilePath = IO.Path.Combine(XamCommonSettings.Instance.databaseDir, "Backup",
                                                    "TVXam2019-03(2016-12-02)", DBFILE_MASTER)
                sDatabaseBackupDir = XamSpecialDirectories.Instance.databaseBackupDir

                '上書きコピーのためマスタファイルが存在したら削除しておく
                If My.Computer.FileSystem.FileExists(FILE_MASTER) Then
                    Call My.Computer.FileSystem.DeleteFile(FILE_MASTER)
                End If

            Else
                sBackupSourceFilePath = FILE_MASTER
                sDatabaseBackupDir = XamCommonSettings.Instance.databaseBackupDir
            End If

            '上書きコピーのため一時テーブルが存在していたら削除しておく
            If My.Computer.FileSystem.FileExists(TEMP_FILE_USER) Then
                Call My.Computer.FileSystem.DeleteFile(TEMP_FILE_USER)
            End If

            ' Built by plain concatenation, so the backup folder path must end with a separator.
            sBackupTargetFilePath = sDatabaseBackupDir & DBFILE_MASTER

            '古いファイルの掃除とバックアップファイルのコピー
            Call MaintenanceOldBackupFiles(sDatabaseBackupDir, XamCommonSettings.Instance.backup_leftLimit, 2, sBackupSourceFilePath, sBackupTargetFilePath)

            ' Only when the user database is missing: MaintenanceOldBackupFiles is called for it,
            ' and then the master from the special database folder is copied over as the new user
            ' file, overwriting.
            If Not My.Computer.FileSystem.FileExists(FILE_USER) Then

                'ユーザーDBのバックアップファイルのコピー
                sBackupTargetFilePath = sDatabaseBackupDir & DBFILE_USER
                Call MaintenanceOldBackupFiles(sDatabaseBackupDir, XamCommonSettings.Instance.backup_leftLimit, 2,
                                                   FILE_USER, sBackupTargetFilePath)

                Call My.Computer.FileSystem.CopyFile(XamSpecialDirectories.Instance.databaseDir & DBFILE_MASTER, FILE_USER, True)


            End If

            '戻り値　True：作成OK／False：作成できなかった
            CopyMDB_MasterToUser = True

        Catch ex As Exception

            '戻り値　True：作成OK／False：作成できなかった
            CopyMDB_MasterToUser = False

        End Try

    End Function


    '最新試験日を更新する(フォームをまたがない場合はコモンダイアログに移す)
    Public Function UpdateTestDate(ByVal newTestDate As String) As Boolean

        ' Returns True after both table updates. On any error it closes the connection, shows the
        ' message with this method's name and returns the default False.
        Dim sConnStr As String
        sConnStr = CreateDBConnStr()

        Dim oleCn As OleDbConnection = New OleDbConnection
        oleCn.ConnectionString = sConnStr

        Try

            oleCn.Open()

            'プロジェクトファイルを更新していく
            '掲載試験の＜表題＞を更新する(最新試験日)
            Call UpdateTBL_PrjKeisaiTitle(oleCn, newTestDate)


            oleCn.Close()

            UpdateTestDate = True

            Exit Function

        Catch ex As Exception

            If Not (oleCn Is Nothing) Then
                If oleCn.State <> ConnectionState.Closed Then
                    oleCn.Close()
                End If
            End If

            MessageBox.Show(ex.Message & "#" & Reflection.MethodBase.GetCurrentMethod().Name, "プロシージャでエラー", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' The command variable is never assigned here. Each Conv_ helper gets it ByVal and builds its
    ''' own command on the open connection, so nothing comes back through it.
    ''' </summary>
    Public Sub UpdateTBL_PrjKeisaiTitle(ByVal oleCn As OleDbConnection, ByVal newTestDate As String)

        Dim oleCmdUPDATE As OleDbCommand


        '問題掲載   --- PrjQuestionKeisai
        Call Conv_PrjQuestionKeisai(oleCmdUPDATE, oleCn, newTestDate)

        '解答掲載   --- PrjAnswerKeisai
        Call Conv_PrjAnswerKeisai(oleCmdUPDATE, oleCn, newTestDate)


    End Sub


    Private Sub Conv_PrjQuestionKeisai(ByVal oleCmdUPDATE As OleDbCommand, ByVal oleCn As OleDbConnection, ByVal PageTitle As String)

        Dim sSQL As String

        '掲載中フラグが「True」のレコードがひとつあることが前提

        sSQL = ""

        ' There is no WHERE clause, so PageTitle is set on every row of PrjQuestionKeisai. A
        ' Nothing title is stored as an empty string.
        sSQL = sSQL & "UPDATE "
        sSQL = sSQL & "     PrjQuestionKeisai "
        sSQL = sSQL & " SET "
        sSQL = sSQL & "     PageTitle = ? "

        oleCmdUPDATE = New OleDbCommand(sSQL, oleCn)
        oleCmdUPDATE.Parameters.AddWithValue("@PageTitle", If(PageTitle, ""))
        pb_nAdoRecordsAffected = oleCmdUPDATE.ExecuteNonQuery()

    End Sub


    Private Sub Conv_PrjAnswerKeisai(ByVal oleCmdUPDATE As OleDbCommand, ByVal oleCn As OleDbConnection, ByVal PageTitle As String)

        Dim sSQL As String

        '掲載中フラグが「True」のレコードがひとつあることが前提

        sSQL = ""

        ' Same statement for PrjAnswerKeisai: every row gets the title, and Nothing becomes an
        ' empty string.
        sSQL = sSQL & "UPDATE "
        sSQL = sSQL & "     PrjAnswerKeisai "
        sSQL = sSQL & " SET "
        sSQL = sSQL & "     PageTitle = ? "

        oleCmdUPDATE = New OleDbCommand(sSQL, oleCn)
        oleCmdUPDATE.Parameters.AddWithValue("@PageTitle", If(PageTitle, ""))
        pb_nAdoRecordsAffected = oleCmdUPDATE.ExecuteNonQuery()

    End Sub

End Module
End Namespace
