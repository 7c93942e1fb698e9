' Turns a provisioning scheme row plus line-delimited parameter text into an APR byte payload, and
' encodes dotted version strings as integers for a minimum-version check. GenerateAPR reads the
' scheme row and calls SetValues to fill the name and validation outputs through ByRef. It then
' chooses one of two Software.GenerateAPR overloads depending on whether branding applies. The
' version helpers are independent of that path.
Imports ObnorelPublic
Imports ObnorelPublic.XIO.File
Imports ObnorelPublic.Lib
Imports ObnorelPublic.Security.Cryptography
Imports CBasic = ObnorelPublic.Lib.CBaseConvert
Imports Chilkat
Imports System.Xml.XPath

Namespace HelpersAutoprov
Public Class SoftwareNEW

    ''' <summary>
    ''' Brands(0) is read unconditionally, so the license must carry at least one brand.
    ''' </summary>
    Public Shared Sub SetValues(license As XLicense.Lic, isBrand As Boolean, brandID As Integer, paramsText As String,
                                ByRef brandFileName As String, ByRef archiveName As String, ByRef checkExeName As String,
                                ByRef licenseValidation As Boolean)
        ' Testing brand branch
        If isBrand Then
            brandFileName = Params.GetParamValue(paramsText, "\Brand\CheckExeName", Params.paramsListDelimiter.LineBreak)

            'Process checkExeName    
            If brandFileName > "" AndAlso brandFileName.IndexOf(".") > -1 Then
                ' Testing checkExeName to find and remove extension
                Dim sExtension As String = Right(brandFileName, brandFileName.Length - brandFileName.LastIndexOf("."))

                ' Only an extension of exactly four characters including the dot is stripped. For
                ' example, "Phone.exe" gives ".exe" and becomes "Phone", while "a.json" keeps
                ' ".json" and stays unchanged.
                If sExtension > "" AndAlso sExtension.Length = 4 Then
                    brandFileName = Left(brandFileName, brandFileName.LastIndexOf("."))
                End If
            End If

            ' In the brand branch checkExeName is not assigned, so it keeps whatever value the
            ' caller passed in.
            licenseValidation = ("1" = Params.GetParamValue(paramsText, "\CompilerValue\LicenseValidation\Enabled", Params.paramsListDelimiter.LineBreak))
        Else
            ' In the non-brand branch, the exe name is built by appending ".exe" to BrandFileName.
            ' License validation is forced off here.
            brandFileName = Params.GetParamValue(paramsText, "\CompilerValue\BrandFileName", Params.paramsListDelimiter.LineBreak)
            If brandFileName > "" Then
                checkExeName = String.Format("{0}.exe", brandFileName)
            End If

            licenseValidation = False
        End If

        archiveName = Params.GetParamValue(paramsText, "\CompilerValue\ArchiveName", Params.paramsListDelimiter.LineBreak)

        Dim requestedBrandName As String = ""
        ' Brand 0 matches without checking Enabled, but brand 1 must be enabled. If neither
        ' matches, the fallback name stays empty.
        If brandID = license.Brands(0).BrandID Then
            requestedBrandName = license.Brands(0).BrandName
        ElseIf license.Brands.Count > 1 AndAlso license.Brands(1).Enabled AndAlso brandID = license.Brands(1).BrandID Then
            requestedBrandName = license.Brands(1).BrandName
        End If

        ' The fallbacks apply only to values still empty after the parameter lookups above.
        If brandFileName = "" Then
            brandFileName = requestedBrandName
        End If

        If archiveName = "" Then
            archiveName = requestedBrandName
        End If
    End Sub

    Public Shared Function GenerateAPR(license As XLicense.Lic, templateVersion As Integer, drScheme As DataRow, paramsE As String, paramsG As String, moreParams As String, isFromRequestURL As Boolean) As Byte()
        Dim GUID As String = drScheme("GUID")
        Dim brandID As Integer = drScheme("brandID")
        ' ACS needs both the scheme flag and the licensed ACS provisioning module.
        Dim ACS As Boolean = drScheme("ACSActive") And XLicense.ModuleIsenabled(license, XLicense.Enums.Modules.ACS_Provisioning)
        Dim fetchUrlSequence As AutoprovConsts.fetchUrlSequence = drScheme("fetchUrlSequence")
        Dim isBrand As Boolean = CBool(drScheme("isBrand")) And license.enableBranding

        Dim brandFileName As String = ""
        Dim archiveName As String = ""
        Dim checkExeName As String = ""
        Dim licenseValidation As Boolean = False

        SetValues(license, isBrand, brandID, paramsE, brandFileName, archiveName, checkExeName, licenseValidation)

        Dim errorMessage As String = ""
        Dim result() As Byte = Nothing
        If license.enableBranding And isBrand Then
            ' The branded overload takes a combined parameter list built from all three parameter
            ' texts, whereas SetValues and the flags below read only paramsE.
            Dim aprParams As List(Of PhoneParams.AprParam) = PhoneParams.GetDbAprParams(paramsE, paramsG, moreParams)
            result = Software.GenerateAPR(errorMessage, templateVersion, False, GUID, aprParams, license)
        Else
            Dim skipSIPUserDatainFetchURL As Boolean
            Dim skipSIPUserPWDinFetchURL As Boolean
            Dim paramSalt As String

            ' Each flag is true only when its parameter value is exactly "1".
            skipSIPUserDatainFetchURL = ("1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserDatainFetchURL", Params.paramsListDelimiter.LineBreak))
            skipSIPUserPWDinFetchURL = ("1" = Params.GetParamValue(paramsE, "\CompilerValue\SkipSIPUserPWDinFetchURL", Params.paramsListDelimiter.LineBreak))
            paramSalt = Params.GetParamValue(paramsE, "\WebApp\ParamSalt", Params.paramsListDelimiter.LineBreak)

            result = Software.GenerateAPR(errorMessage, templateVersion, False, GUID, brandID, license, fetchUrlSequence, checkExeName, licenseValidation, paramSalt, skipSIPUserDatainFetchURL, skipSIPUserPWDinFetchURL, ACS, "", "", isFromRequestURL, moreParams)
        End If

        Return result
    End Function

    Public Shared Function SoftwareVersionToInteger(versionInfo As System.Diagnostics.FileVersionInfo) As Integer
        ' Packs version parts as major*100 + minor*10 + build, so 6.5.3 becomes 653.
        Return ((versionInfo.FileMajorPart * 100) + (versionInfo.FileMinorPart * 10) + versionInfo.FileBuildPart)
    End Function

    ''' <summary>
    ''' Missing or non-numeric parts contribute zero, so "6.x.3" gives 603 and "6" gives 600.
    ''' </summary>
    Public Shared Function SoftwareVersionToInteger(version As String) As Integer
        Dim ver = Split(version, ".")
        Dim versionToInteger As Integer = 0

        If ver.Length > 0 AndAlso IsNumeric(ver(0)) Then versionToInteger += CInt(ver(0)) * 100
        If ver.Length > 1 AndAlso IsNumeric(ver(1)) Then versionToInteger += CInt(ver(1)) * 10
        If ver.Length > 2 AndAlso IsNumeric(ver(2)) Then versionToInteger += CInt(ver(2))

        Return versionToInteger
    End Function

    Public Shared Function EnableThisVersionToBeCompiled(version As String) As Boolean
        Return EnableThisVersionToBeCompiled(SoftwareVersionToInteger(version))
    End Function

    Public Shared Function EnableThisVersionToBeCompiled(version As Integer) As Boolean
        ' The threshold is 653, and versions at or above it pass.
        Dim minVersion As Integer = SoftwareVersionToInteger("6.5.3")
        Return version >= minVersion

    End Function
End Class
End Namespace
