Namespace My
Module MyApplication

    ''' <summary>
    ''' The running RebuildDB.Application, so that My.Application.Shutdown() ends this program.
    ''' </summary>
    Friend ReadOnly Property Application As RebuildDB.Application
        Get
            Return CType(System.Windows.Application.Current, RebuildDB.Application)
        End Get
    End Property

End Module
End Namespace
