Namespace RebuildDB
Partial Module mdlCommon2

    Public Const CHAR_CRLF As String = vbCrLf

    'Accessデータベース(ACE 12.0 OLE DB)の接続文字列の前半
    Private Const ACE_CONNSTR As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source="

    ''' <summary>
    ''' The master index file's name. Example: subject code AB gives IndexTbl_AB.mdb.
    ''' </summary>
    Public ReadOnly Property DBFILE_MASTER As String
        Get
            Return "IndexTbl_" & mdlXamRegTool.MY_SUBJECT_CODE & ".mdb"
        End Get
    End Property

    ''' <summary>
    ''' The user database's name. Example: subject code AB gives UserTbl_AB.mdb.
    ''' </summary>
    Public ReadOnly Property DBFILE_USER As String
        Get
            Return "UserTbl_" & mdlXamRegTool.MY_SUBJECT_CODE & ".mdb"
        End Get
    End Property

    ''' <summary>
    ''' Connects to the master index file at mdlCommon.pb_sIndexFilePath, which the caller sets first.
    ''' </summary>
    Public Function CreateMasterDBConnStr() As String
        Return ACE_CONNSTR & mdlCommon.pb_sIndexFilePath
    End Function

    ''' <summary>
    ''' Connects to the user database, DBFILE_USER in XamCommonSettings.databaseDir.
    ''' </summary>
    Public Function CreateDBConnStr() As String
        Return ACE_CONNSTR & IO.Path.Combine(XamCommonSettings.Instance.databaseDir, DBFILE_USER)
    End Function

    ''' <summary>
    ''' Copies sSourceFilePath to sTargetFilePath with the date and time put before the extension,
    ''' then deletes the oldest such copies in sBackupDir so that the larger of nLeftLimit and
    ''' nLeftMin stay. A missing source copies nothing and is no error.
    ''' Example: Backup\IndexTbl_AB.mdb is written as Backup\IndexTbl_AB_20191231235959.mdb.
    ''' </summary>
    Public Sub MaintenanceOldBackupFiles(ByVal sBackupDir As String, ByVal nLeftLimit As Integer, ByVal nLeftMin As Integer,
                                         ByVal sSourceFilePath As String, ByVal sTargetFilePath As String)

        Dim sName As String = IO.Path.GetFileNameWithoutExtension(sTargetFilePath) & "_"
        Dim sExt As String = IO.Path.GetExtension(sTargetFilePath)
        Dim sBackupFiles As String()
        Dim nCount As Integer

        If Not My.Computer.FileSystem.DirectoryExists(sBackupDir) Then
            Call My.Computer.FileSystem.CreateDirectory(sBackupDir)
        End If

        If My.Computer.FileSystem.FileExists(sSourceFilePath) Then
            Call My.Computer.FileSystem.CopyFile(sSourceFilePath, IO.Path.Combine(IO.Path.GetDirectoryName(sTargetFilePath),
                                                 sName & Now.ToString("yyyyMMddHHmmss") & sExt), True)
        End If

        ' The stamps sort by name in date order, so the first files are the oldest.
        sBackupFiles = IO.Directory.GetFiles(sBackupDir).Where(Function(s) IO.Path.GetFileName(s) Like sName & "##############" & sExt).ToArray()
        Array.Sort(sBackupFiles)
        For nCount = 0 To sBackupFiles.Length - Math.Max(nLeftLimit, nLeftMin) - 1
            Call My.Computer.FileSystem.DeleteFile(sBackupFiles(nCount))
        Next

    End Sub

    ''' <summary>
    ''' Saves a shortcut (.lnk) at sLinkPath to sTargetPath through the WScript.Shell object.
    ''' </summary>
    Public Sub CreateShortCut(ByVal sLinkPath As String, ByVal sTargetPath As String, ByVal sWorkingDir As String)
        Dim oShell As Object = CreateObject("WScript.Shell")
        Dim oShortCut As Object = oShell.CreateShortcut(sLinkPath)
        oShortCut.TargetPath = sTargetPath
        oShortCut.WorkingDirectory = sWorkingDir
        Call oShortCut.Save()
    End Sub

End Module
End Namespace
