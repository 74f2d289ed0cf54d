' Shared module holding application-wide state fields (formatting, colors, database paths) and
' helpers for folders, all-users Start menu and desktop shortcuts, cursor reset and a dispatcher
' pump. The windows call DoEvents so pending rendering and input run before a blocking or long
' step. AppExit relies on it before ending the process.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Media
Imports System.Windows.Threading


Namespace RebuildDB
Module mdlCommon

    '　起動モード定数
    Public Const MODE_QUESTION As Integer = 1
    Public Const MODE_ANSWER As Integer = 2

    'フォルダ定数
    Public Const FOLDER_DATA As Integer = 1
    Public Const FOLDER_JOB As Integer = 2

    '書式保存用変数
    Public pb_bolBold As Boolean
    Public pb_bolItalic As Boolean
    Public pb_bolUnderline As Boolean
    Public pb_bolStrikethrough As Boolean
    Public pb_bolSuperscript As Boolean
    Public pb_bolSubscript As Boolean
    Public pb_FontName As String
    Public pb_FontSize As Byte
    Public pb_FontColor As Windows.Media.Color
    Public pb_BackColor As Windows.Media.Color

    '各部品の色変数
    Public pb_lngForeColorWb As Windows.Media.Color
    Public pb_lngBackColorWb As Windows.Media.Color

    '資料コード
    Public pb_intSiryoCode As Integer

    '教材ディレクトリ名（内部）
    Public pb_strKyozaiDirNameIn As String

    '元号区分（１：西暦／２：和暦）
    Public pb_strGengouKubun As String


    '使用中のデータベースマスターファイルがあるディレクトリへのパス
    Public pb_sIndexDir As String
    '使用中のデータベースマスターファイルへのフルパス
    Public pb_sIndexFilePath As String
    '使用中のデータベースユーザーファイルへのフルパス
    Public pb_sDataFilePath As String


    '学校名の設定が必要かどうかを表すフラグ
    Public pb_nNeedSchoolName As Integer


    'マウスアイコン設定
    <Flags()>
    Private Enum SetSystemCursors As UInt32
        ''' <summary>
        ''' Win32 OCR_ system cursor identifiers, passed to SetSystemCursor.
        ''' </summary>
        OCR_APPSTARTING = 32650     '後ろで作業中
        OCR_NORMAL = 32512          '通常
    End Enum
    <DllImport("user32.dll")>
    Private Function SetSystemCursor(hcur As IntPtr, id As SetSystemCursors) As Boolean
    End Function


    ''' <summary>
    ''' Sets the working folder, closes the progress windows and pumps once so they actually close.
    ''' End then stops the process at once.
    ''' </summary>
    Public Sub AppExit()

        My.Computer.FileSystem.CurrentDirectory = XamUserSettings.Instance.initBuyukDir
        Call CloseGrepPrgWindow()

        Call DoEvents()

        End

    End Sub


    ''' <summary>
    ''' Closes each open ProgressWindow of this application, the companion progress window.
    ''' </summary>
    Public Sub CloseGrepPrgWindow()
        ' ToList takes a snapshot, because closing a window removes it from
        ' Application.Current.Windows during the loop.
        For Each oWindow As ProgressWindow In Application.Current.Windows.OfType(Of ProgressWindow)().ToList()
            Call oWindow.Close()
        Next
    End Sub

    'ウェイトカーソルを解除する
    Public Sub RestoreCursor()
        '後ろで作業中-キャンセル
        Call SetSystemCursor(Nothing, SetSystemCursors.OCR_APPSTARTING)
        'ウェイト-キャンセル
        Call SetSystemCursor(Nothing, SetSystemCursors.OCR_NORMAL)
    End Sub

    'フォルダが存在しなければ作る
    '（フォルダが存在した場合はそのまま）
    Public Sub Mkdir(ByVal strFullPath As String)
        ' My.Computer.FileSystem.CreateDirectory also creates any missing parent folders.
        If Not My.Computer.FileSystem.DirectoryExists(strFullPath) Then
            Call My.Computer.FileSystem.CreateDirectory(strFullPath)
        End If
    End Sub

    'スタートメニュー(AllUsers)のフォルダ名を返す
    Public Function GetStartMenuProgramFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms)
    End Function

    'スタートメニューに登録する(AllUsers)
    Public Sub RegisteToStartMenu(ByVal strItem As String)
        ' Overwrites any file with the same name already in the all-users Programs folder.
        Call My.Computer.FileSystem.CopyFile(strItem, IO.Path.Combine(GetStartMenuProgramFolder(), IO.Path.GetFileName(strItem)), True)
    End Sub

    'スタートメニューから削除する(AllUsers)
    Public Sub UnregisteFromStartMenu(ByVal strItem As String)
        If My.Computer.FileSystem.FileExists(IO.Path.Combine(GetStartMenuProgramFolder(), IO.Path.GetFileName(strItem))) Then
            Call My.Computer.FileSystem.DeleteFile(IO.Path.Combine(GetStartMenuProgramFolder(), IO.Path.GetFileName(strItem)))
        End If
    End Sub

    'デスクトップに作成されるフォルダ名を返す(AllUsers)
    Public Function GetDesktopFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
    End Function

    'デスクトップにショートカットを作成する(AllUsers)
    Public Sub CreateDektopShortCut(ByVal strShortName As String, ByVal strItem As String,
                                    ByVal strWorkingDir As String)
        Dim sLinkPath As String
        Call My.Computer.FileSystem.WriteAllText(IO.Path.Combine(GetDesktopFolder(), strShortName & ".url"),
                         "[InternetShortcut]" & mdlCommon2.CHAR_CRLF &
                         "URL=file:///" & Replace(strItem, "\", "/"), False,
                         Encoding.GetEncoding("Shift_JIS"))
        sLinkPath = IO.Path.Combine(GetDesktopFolder(), strShortName & ".lnk")
        Call mdlCommon2.CreateShortCut(sLinkPath, strItem, strWorkingDir)
        sLinkPath = IO.Path.Combine(GetStartMenuProgramFolder(), strShortName & ".lnk")
        Call mdlCommon2.CreateShortCut(sLinkPath, strItem, strWorkingDir)
    End Sub

    'デスクトップからショートカットを削除する(AllUsers)
    Public Sub ClearDesktopShortCut(ByVal strShortName As String)
        ' Each of the three shortcut files is deleted only if it exists, so a missing one is not
        ' an error.
        If My.Computer.FileSystem.FileExists(IO.Path.Combine(GetDesktopFolder(), strShortName & ".url")) Then
            Call My.Computer.FileSystem.DeleteFile(IO.Path.Combine(GetDesktopFolder(), strShortName & ".url"))
        End If

        If My.Computer.FileSystem.FileExists(IO.Path.Combine(GetDesktopFolder(), strShortName & ".lnk")) Then
            Call My.Computer.FileSystem.DeleteFile(IO.Path.Combine(GetDesktopFolder(), strShortName & ".lnk"))
        End If

        If My.Computer.FileSystem.FileExists(IO.Path.Combine(GetStartMenuProgramFolder(), strShortName & ".lnk")) Then
            Call My.Computer.FileSystem.DeleteFile(IO.Path.Combine(GetStartMenuProgramFolder(), strShortName & ".lnk"))
        End If
    End Sub

    '現在のディレクトリからドライブ部分を除く相対パスを返す
    Public Function GetXamMasterDBFileSubPath() As String
        ' Cuts off the root by its length. For C:\Tools\Db the root C:\ has length 3, so Mid from
        ' position 4 returns Tools\Db.
        Return Mid(My.Computer.FileSystem.CurrentDirectory,
                   Len(Directory.GetDirectoryRoot(My.Computer.FileSystem.CurrentDirectory)) + 1)
    End Function

    ''' <summary>
    ''' Queues ExitFrame at Background priority and runs a nested dispatcher loop. Work of higher
    ''' priority, such as layout, rendering and input, is processed before ExitFrame stops the loop.
    ''' Must run on the UI thread, because CurrentDispatcher on another thread belongs to that
    ''' thread.
    ''' </summary>
    Public Sub DoEvents()
        Dim frame As DispatcherFrame = New DispatcherFrame()
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background,
                                                 New DispatcherOperationCallback(AddressOf ExitFrame), frame)
        Dispatcher.PushFrame(frame)
    End Sub

    ''' <summary>
    ''' Setting Continue to False ends the PushFrame loop that DoEvents started.
    ''' </summary>
    Private Function ExitFrame(ByVal f As Object) As Object
        CType(f, DispatcherFrame).Continue = False
        Return Nothing
    End Function


End Module
End Namespace
