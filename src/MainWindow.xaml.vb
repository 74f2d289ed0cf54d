' Start window for the rebuild. It shows a confirmation hint, opens RebuildWindow modally when Go
' is clicked, and acts on the pb_nResultCode that window leaves. Closing it by any route launches
' the main executable and shuts the application down.
Imports System.IO
Imports System.Windows

Namespace RebuildDB
Public Class MainWindow

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Dim myWindow As WindowNotClose = New WindowNotClose()
        myWindow.DisabledCloseButton(Me)

        lblHint.Content = "データベースの再構築を行います。" & vbCrLf &
                          "この操作には時間がかかり、その間はXamを起動することができません。" & vbCrLf &
                          "途中で中止した場合、データベースの内容と問題/解答データの状態が一致しなくなります。" & vbCrLf &
                          vbCrLf &
                          "データベースの再構築を開始しますか？"
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        Try
            ' The executable name joins a prefix, the last two digits of "2019" ("19"),
            ' MY_SUBJECT_CODE and "_S.exe". The Finally block shuts the application down whether
            ' or not the launch worked.
            Process.Start(Path.Combine(XamCommonSettings.Instance.initInstallDir, "Xam" & "2019".Substring(2) & mdlXamRegTool.MY_SUBJECT_CODE & "_S.exe"), "noupdate")
        Catch ex As Exception
            MessageBox.Show("Xam2019を起動できません。", "エラー", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Finally
            My.Application.Shutdown()
        End Try

    End Sub

    Private Sub btnGo_Click(sender As Object, e As RoutedEventArgs) Handles btnGo.Click

        Me.Visibility = Visibility.Hidden
        ' Pumps the dispatcher so the window is hidden on screen before ShowDialog blocks.
        DoEvents()

        Dim myRebuild As RebuildWindow = New RebuildWindow()
        myRebuild.ShowDialog()

        Me.Visibility = Visibility.Visible
        DoEvents()

        Select Case pb_nResultCode
            Case 1    '正常終了
                Me.Close()
            Case 3    'エラー終了
                btnGo.IsEnabled = False
        End Select

    End Sub

    Private Sub btnExit_Click(sender As Object, e As RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

End Class
End Namespace
