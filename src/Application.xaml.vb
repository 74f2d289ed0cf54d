Namespace RebuildDB
Class Application

    ''' <summary>
    ''' The main program starts this one with its subject code as the first argument, which sets
    ''' MY_SUBJECT_CODE. Example: App.exe AB gives IndexTbl_AB.mdb and restarts Xam19AB_S.exe.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        If e.Args.Length > 0 Then
            mdlXamRegTool.MY_SUBJECT_CODE = e.Args(0)
        End If
    End Sub

End Class
End Namespace
