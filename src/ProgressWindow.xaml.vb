' Window with a progress bar. The bar steps by LargeChange, jumps to Maximum on completion and
' takes its Maximum from a write-only property.
Namespace RebuildDB
Public Class ProgressWindow

    '　メソッド名	：PerformStep
    '　機能　　　　：プログレスバーの値を LargeChange 分増加する
    Public Sub PerformStep()
        ProgressBar1.Value = ProgressBar1.Value + ProgressBar1.LargeChange
    End Sub

    Public Sub Complete()
        ProgressBar1.Value = ProgressBar1.Maximum '完了表示
    End Sub

    Public WriteOnly Property SetMaximum() As Integer
        Set(ByVal intValue As Integer)
            ProgressBar1.Maximum = intValue
        End Set
    End Property

End Class
End Namespace
