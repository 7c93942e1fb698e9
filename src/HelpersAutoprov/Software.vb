Namespace HelpersAutoprov
''' <summary>
''' Writes a scheme's APR (auto-provisioning file) as a UTF-8 parameter text, one "path=value" a
''' line, so that Params.GetParamValue reads each value back.
''' </summary>
Public Class Software

    ''' <summary>
    ''' The branded APR: the scheme's GUID and template version, then one line for each AprParam.
    ''' isTest is taken in the callers' form; the plain APR does not use it.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef errorMessage As String, templateVersion As Integer, isTest As Boolean, schemeGUID As String,
                                       aprParams As List(Of PhoneParams.AprParam), license As ObnorelPublic.XLicense.Lic) As Byte()
        Dim lines As List(Of String) = StartAPR(errorMessage, schemeGUID, templateVersion)
        If lines Is Nothing Then Return Nothing

        For Each aprParam As PhoneParams.AprParam In aprParams
            lines.Add(aprParam.Path & "=" & aprParam.Value)
        Next
        Return System.Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
    End Function

    ''' <summary>
    ''' The unbranded APR: the scheme's values, the ones read from its parameter text under the
    ''' paths they were read from, ACS, then the lines of moreParams.
    ''' </summary>
    Public Shared Function GenerateAPR(ByRef errorMessage As String, templateVersion As Integer, isTest As Boolean, schemeGUID As String,
                                       brandID As Integer, license As ObnorelPublic.XLicense.Lic, fetchUrlSequence As AutoprovConsts.fetchUrlSequence,
                                       checkExeName As String, licenseValidation As Boolean, paramSalt As String,
                                       skipSIPUserDatainFetchURL As Boolean, skipSIPUserPWDinFetchURL As Boolean,
                                       ACS As Boolean, ACSServer As String, ACSUser As String, isFromRequestURL As Boolean, moreParams As String) As Byte()
        Dim lines As List(Of String) = StartAPR(errorMessage, schemeGUID, templateVersion)
        If lines Is Nothing Then Return Nothing

        lines.Add("\Scheme\BrandID=" & brandID)
        lines.Add("\Scheme\FetchUrlSequence=" & CInt(fetchUrlSequence))
        lines.Add("\CompilerValue\CheckExeName=" & checkExeName)
        lines.Add("\CompilerValue\LicenseValidation\Enabled=" & Flag(licenseValidation))
        lines.Add("\WebApp\ParamSalt=" & paramSalt)
        lines.Add("\CompilerValue\SkipSIPUserDatainFetchURL=" & Flag(skipSIPUserDatainFetchURL))
        lines.Add("\CompilerValue\SkipSIPUserPWDinFetchURL=" & Flag(skipSIPUserPWDinFetchURL))
        lines.Add("\ACS\Active=" & Flag(ACS))
        lines.Add("\ACS\Server=" & ACSServer)
        lines.Add("\ACS\User=" & ACSUser)
        lines.Add("\WebApp\IsFromRequestURL=" & Flag(isFromRequestURL))
        If moreParams > "" Then lines.Add(moreParams)
        Return System.Text.Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
    End Function

    ''' <summary>
    ''' The first lines of every APR; Nothing, with errorMessage set, where the scheme has no GUID.
    ''' </summary>
    Private Shared Function StartAPR(ByRef errorMessage As String, schemeGUID As String, templateVersion As Integer) As List(Of String)
        If String.IsNullOrEmpty(schemeGUID) Then
            errorMessage = "The scheme has no GUID, so no APR is generated."
            Return Nothing
        End If
        Return New List(Of String) From {"\Scheme\GUID=" & schemeGUID, "\Scheme\TemplateVersion=" & templateVersion}
    End Function

    Private Shared Function Flag(value As Boolean) As String
        Return If(value, "1", "0")
    End Function
End Class
End Namespace
