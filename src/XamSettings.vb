Imports System.IO
Imports System.Xml.Serialization

Namespace RebuildDB
''' <summary>
''' The main program's folders and backup rule, read once from XamCommonSettings.xml in this
''' program's folder.
''' </summary>
Public Class XamCommonSettings

    Public Shared ReadOnly Instance As XamCommonSettings = mdlXamSettings.LoadSettings(Of XamCommonSettings)("XamCommonSettings.xml")

    'メインプログラムのインストール先フォルダ
    Public initInstallDir As String
    '使用中のデータベースがあるフォルダ
    Public databaseDir As String
    ''' <summary>
    ''' Callers join file names to it with &amp;, so it ends with a path separator.
    ''' </summary>
    Public databaseBackupDir As String
    '1つのファイルについて残すバックアップの数
    Public backup_leftLimit As Integer
    ''' <summary>
    ''' Data folders indexed by school year - 2000. Example: dataDir(19) holds Word\ and Ichitaro\ of
    ''' 2019.
    ''' </summary>
    Public dataDir As String()

End Class

''' <summary>
''' This user's choices, read once from XamUserSettings.xml in this program's folder.
''' </summary>
Public Class XamUserSettings

    Public Shared ReadOnly Instance As XamUserSettings = mdlXamSettings.LoadSettings(Of XamUserSettings)("XamUserSettings.xml")

    '"Word"、それ以外は一太郎
    Public initDocApp As String
    'AppExitでカレントにするフォルダ
    Public initBuyukDir As String

End Class

''' <summary>
''' The folders that the main program installs, derived on each read from
''' XamCommonSettings.initInstallDir. Example: C:\Prog gives C:\Prog\Database\ and
''' C:\Prog\Database\Backup\; both end with a separator, as callers join them with &amp;.
''' </summary>
Public Class XamSpecialDirectories

    Public Shared ReadOnly Instance As XamSpecialDirectories = New XamSpecialDirectories()

    Public ReadOnly Property databaseDir As String
        Get
            Return Path.Combine(XamCommonSettings.Instance.initInstallDir, "Database") & Path.DirectorySeparatorChar
        End Get
    End Property

    Public ReadOnly Property databaseBackupDir As String
        Get
            Return Path.Combine(databaseDir, "Backup") & Path.DirectorySeparatorChar
        End Get
    End Property

End Class

Module mdlXamSettings

    ''' <summary>
    ''' Reads a settings class with XmlSerializer from the file of that name in this program's folder.
    ''' </summary>
    Public Function LoadSettings(Of T)(ByVal sFileName As String) As T
        Using oReader As StreamReader = New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFileName))
            Return CType(New XmlSerializer(GetType(T)).Deserialize(oReader), T)
        End Using
    End Function

End Module
End Namespace
