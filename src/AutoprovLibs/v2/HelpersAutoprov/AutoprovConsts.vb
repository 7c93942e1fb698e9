Namespace AutoprovLibs.v2.HelpersAutoprov
Public Class AutoprovConsts

    ''' <summary>
    ''' The order in which a phone fetches its URLs, stored as a number in a scheme's row.
    ''' </summary>
    Public Enum fetchUrlSequence
        [Default] = 0
    End Enum
End Class
End Namespace
