Imports System.IO
Imports Xunit

Namespace RebuildDB
''' <summary>
''' The settings are one instance per process, so every test that changes them stays in this class.
''' Each test works on files it makes in a temp folder of its own.
''' </summary>
Public Class RebuildTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh random folder under the temp path, so files from one test
    ''' never reach another, and Dispose removes the folder.
    ''' </summary>
    Private ReadOnly sTempDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ''' <summary>
    ''' xUnit builds a new instance for every test, so this runs before each one. It points the
    ''' shared settings into the temp folder and sets subject code AB, which gives IndexTbl_AB.mdb
    ''' and UserTbl_AB.mdb. initInstallDir is a separate folder, so XamSpecialDirectories resolves
    ''' to Install\Database\, apart from databaseDir.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(sTempDir)
        mdlXamRegTool.MY_SUBJECT_CODE = "AB"
        With XamCommonSettings.Instance
            .initInstallDir = Path.Combine(sTempDir, "Install")
            .databaseDir = Path.Combine(sTempDir, "Database")
            ' The separator must be there because callers join file names to databaseBackupDir
            ' with &.
            .databaseBackupDir = Path.Combine(sTempDir, "Backup") & Path.DirectorySeparatorChar
            .backup_leftLimit = 3
        End With
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A recursive delete, so files in subfolders, backups included, go too.
        Directory.Delete(sTempDir, True)
    End Sub

    ''' <summary>
    ''' Parent folders are created first, so tests can write nested paths in one call, and the path
    ''' is returned so the caller can keep it.
    ''' </summary>
    Private Shared Function WriteFile(ByVal sFilePath As String, ByVal sText As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sFilePath))
        File.WriteAllText(sFilePath, sText)
        Return sFilePath
    End Function

    <Fact>
    Public Sub CopyMDB_MasterToUser_BacksUpTheMasterAndCreatesTheUserDatabaseOnce()
        Call WriteFile(Path.Combine(XamCommonSettings.Instance.databaseDir, "IndexTbl_AB.mdb"), "rebuilt master")
        Call WriteFile(XamSpecialDirectories.Instance.databaseDir & "IndexTbl_AB.mdb", "installed master")
        Dim sUser As String = Path.Combine(XamCommonSettings.Instance.databaseDir, "UserTbl_AB.mdb")

        ' The first call must back up the rebuilt master once under a 14-digit stamp and copy the
        ' installed master to the user database.
        Assert.True(mdlCommon2.CopyMDB_MasterToUser(False))
        Dim sBackup As String = Assert.Single(Directory.GetFiles(XamCommonSettings.Instance.databaseBackupDir))
        Assert.Matches("IndexTbl_AB_\d{14}\.mdb$", sBackup)
        Assert.Equal("rebuilt master", File.ReadAllText(sBackup))
        Assert.Equal("installed master", File.ReadAllText(sUser))

        File.WriteAllText(sUser, "user's answers")
        ' Now that the user database exists, a second call must leave the user's edits alone.
        Assert.True(mdlCommon2.CopyMDB_MasterToUser(False))
        Assert.Equal("user's answers", File.ReadAllText(sUser))
    End Sub

    <Fact>
    Public Sub CopyMDB_MasterToUser_FromCheckDBUpdateDeletesTheMasterAndBacksUpTheFixedFile()
        Dim sMaster As String = WriteFile(Path.Combine(XamCommonSettings.Instance.databaseDir, "IndexTbl_AB.mdb"), "live master")
        Call WriteFile(Path.Combine(XamCommonSettings.Instance.databaseDir, "Backup", "TVXam2019-03(2016-12-02)", "IndexTbl_AB.mdb"), "fixed backup")
        Call WriteFile(Path.Combine(XamCommonSettings.Instance.databaseDir, "UserTbl_AB.mdb"), "user's answers")

        ' With True, the live master must be gone, and the file from the dated folder under Backup
        ' must be the one copied into the installed Backup folder.
        Assert.True(mdlCommon2.CopyMDB_MasterToUser(True))
        Assert.False(File.Exists(sMaster))
        Dim sBackup As String = Assert.Single(Directory.GetFiles(XamSpecialDirectories.Instance.databaseBackupDir, "IndexTbl_AB_*.mdb"))
        Assert.Equal("fixed backup", File.ReadAllText(sBackup))
    End Sub

    <Fact>
    Public Sub MaintenanceOldBackupFiles_DeletesTheOldestCopiesOfThatFileDownToTheMinimum()
        Dim sBackupDir As String = Path.Combine(sTempDir, "Backup")
        Dim sTarget As String = Path.Combine(sBackupDir, "IndexTbl_AB.mdb")
        For Each sStamp As String In {"20170101000000", "20180101000000", "20190101000000"}
            Call WriteFile(Path.Combine(sBackupDir, "IndexTbl_AB_" & sStamp & ".mdb"), sStamp)
        Next
        Call WriteFile(Path.Combine(sBackupDir, "UserTbl_AB_20100101000000.mdb"), "user")
        Dim sSource As String = WriteFile(Path.Combine(sTempDir, "IndexTbl_AB.mdb"), "now")
        ' Contents are read back in ordinal order, so the checks depend neither on directory order
        ' nor on file names.
        Dim LeftInBackupDir = Function() Directory.GetFiles(sBackupDir).Select(AddressOf File.ReadAllText).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()

        ' A missing source copies nothing, and three copies are within the limit.
        Call mdlCommon2.MaintenanceOldBackupFiles(sBackupDir, 3, 2, sSource & ".missing", sTarget)
        Assert.Equal({"20170101000000", "20180101000000", "20190101000000", "user"}, LeftInBackupDir())

        Call mdlCommon2.MaintenanceOldBackupFiles(sBackupDir, 3, 2, sSource, sTarget)
        ' The new copy makes four matching files, and Max(3, 2) = 3 keeps three, so the oldest
        ' goes. The UserTbl file fails the IndexTbl_AB_ pattern and stays, although its name sorts
        ' first.
        Assert.Equal({"20180101000000", "20190101000000", "now", "user"}, LeftInBackupDir())

        ' A limit below the minimum keeps the minimum.
        Call mdlCommon2.MaintenanceOldBackupFiles(sBackupDir, 0, 2, sSource & ".missing", sTarget)
        ' Max(0, 2) = 2, so one of the three copies is deleted.
        Assert.Equal({"20190101000000", "now", "user"}, LeftInBackupDir())
    End Sub

    <Fact>
    Public Sub ShippedSettingsFilesLoad()
        ' The constructor changes the folders, but not these.
        Assert.Equal("C:\ProgramData\MainProgram\Data2019", XamCommonSettings.Instance.dataDir(2019 - 2000))
        ' Index 19 is 2019 - 2000. These values come from the XML files copied beside the test
        ' binary.
        Assert.Equal("Word", XamUserSettings.Instance.initDocApp)
    End Sub

End Class
End Namespace
