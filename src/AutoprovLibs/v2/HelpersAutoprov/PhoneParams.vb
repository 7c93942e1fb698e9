Namespace AutoprovLibs.v2.HelpersAutoprov
Public Class PhoneParams

    ''' <summary>
    ''' One APR parameter: its path and its value.
    ''' </summary>
    Public Class AprParam
        Public Path As String
        Public Value As String
    End Class

    ''' <summary>
    ''' One AprParam for each "path=value" line of the three texts, in that order.
    ''' </summary>
    Public Shared Function GetDbAprParams(paramsE As String, paramsG As String, moreParams As String) As List(Of AprParam)
        Dim result As New List(Of AprParam)
        For Each paramsText As String In {paramsE, paramsG, moreParams}
            If String.IsNullOrEmpty(paramsText) Then Continue For
            For Each line As String In paramsText.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = line.IndexOf("=")
                If i > 0 Then result.Add(New AprParam With {.Path = line.Substring(0, i), .Value = line.Substring(i + 1)})
            Next
        Next
        Return result
    End Function
End Class
End Namespace
