Namespace AutoprovLibs.v2
Public Class Enums

    Public Class Sync
        ''' <summary>
        ''' What a SyncRequest asks the target server for.
        ''' </summary>
        Public Enum RequestType
            PhoneLicences
        End Enum
    End Class
End Class
End Namespace
