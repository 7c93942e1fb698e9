' Stand-in for the maker's general library (ObnorelPublic.Lib.Params), which no registry serves.
' Only the members that this project calls: a parameter text holds one "path=value" a line.
Namespace ObnorelPublic.Lib
Public Class Params

    Public Enum paramsListDelimiter
        LineBreak
    End Enum

    ''' <summary>
    ''' The value of the line whose path is the given one; "" where there is none.
    ''' </summary>
    Public Shared Function GetParamValue(paramsText As String, path As String, delimiter As paramsListDelimiter) As String
        If String.IsNullOrEmpty(paramsText) Then Return ""
        For Each line As String In paramsText.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            If line.StartsWith(path & "=", StringComparison.Ordinal) Then Return line.Substring(path.Length + 1)
        Next
        Return ""
    End Function
End Class
End Namespace
