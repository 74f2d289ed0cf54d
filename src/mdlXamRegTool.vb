' Holds the subject code and the rebuild result code shared across windows.
Namespace RebuildDB
Module mdlXamRegTool

    Public MY_SUBJECT_CODE As String = ""
    Public pb_nResultCode As Integer = 0

End Module
End Namespace
