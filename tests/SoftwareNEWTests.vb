''' <summary>
''' Builds scheme rows and licences and checks SoftwareNEW against them. SchemeRow gives a DataRow
''' with all nineteen scheme columns, or with one left out, and NewLicense gives a licence with two
''' disabled brands and no modules. The tests call SetValues, both kinds of GenerateAPR and the
''' version helpers. They read each APR back through Value, which looks a path up in the decoded
''' UTF-8 text. As the GenerateAPR tests expect, branding needs both the row's isBrand and the
''' licence's enableBranding, and the ACS value needs the licence's ACS_Provisioning module.
''' </summary>
Friend Module SchemeRows
    Public ReadOnly Columns As String() = {"GUID", "Description", "active", "isBrand", "fetchUrlSequence", "phoneId", "disablePoll", "priorPoll", "pollTimer", "pollIndex",
                                           "brandId", "ACSActive", "ACSServer", "maxLicences", "validUntil", "forceDisplayName", "forceUsername", "forceAuthUsername", "forcePassword"}

    ''' <summary>A scheme row with every column that Structures.Scheme and SoftwareNEW read.</summary>
    Public Function SchemeRow(Optional guid As String = "scheme-1", Optional isBrand As Boolean = False, Optional acsActive As Boolean = True,
                              Optional leaveOut As String = "") As DataRow
        ' The values follow the order of Columns, and index i pairs each value with its column.
        Dim values As Object() = {guid, "Scheme one", True, isBrand, 0, "PHONE-7", True, False, 30, 2, 1, acsActive, "acs.test", 12, New Date(2027, 6, 30), True, False, True, False}
        Dim table As New DataTable()
        For i As Integer = 0 To Columns.Length - 1
            ' The default leaveOut of "" matches no column name, so all nineteen columns are kept.
            If Columns(i) <> leaveOut Then table.Columns.Add(Columns(i), values(i).GetType())
        Next
        ' Where with an index drops the value at the same position as the dropped column, so the
        ' values still line up with the columns that remain.
        Return table.Rows.Add(values.Where(Function(v, i) Columns(i) <> leaveOut).ToArray())
    End Function

    Public Function NewLicense() As XLicense.Lic
        Dim license As New XLicense.Lic()
        ' Both brands start disabled; the fallback test enables the second one itself.
        license.Brands.Add(New XLicense.Brand With {.BrandID = 1, .BrandName = "First", .Enabled = False})
        license.Brands.Add(New XLicense.Brand With {.BrandID = 2, .BrandName = "Second", .Enabled = False})
        Return license
    End Function
End Module

Public Class SoftwareNEWTests

    ''' <summary>
    ''' An absent path and an empty value both come back as "", so the assertions can't tell the two
    ''' apart.
    ''' </summary>
    Private Shared Function Value(apr As Byte(), path As String) As String
        Return ObnorelPublic.Lib.Params.GetParamValue(System.Text.Encoding.UTF8.GetString(apr), path, ObnorelPublic.Lib.Params.paramsListDelimiter.LineBreak)
    End Function

    <Theory>
    <InlineData("App.exe", "1", "App", True)>
    <InlineData("App.config", "true", "App.config", False)>
    Public Sub SetValues_Branded_StripsOnlyThreeLetterExtensions_ValidatesOnlyOne(checkExe As String, validation As String, expectedName As String, expectedValidation As Boolean)
        ' In the first case "App.exe" loses its three-letter extension and becomes "App"; in the
        ' second, "App.config" keeps its name, and "true" doesn't count as enabled.
        Dim paramsText = $"\Brand\CheckExeName={checkExe}{vbCrLf}\CompilerValue\LicenseValidation\Enabled={validation}{vbCrLf}\CompilerValue\ArchiveName=Archive1"
        ' licenseValidation starts as the opposite of the expected value, so the assertion passes
        ' only if SetValues writes it. checkExeName must come back as "as passed".
        Dim brandFileName = "", archiveName = "", checkExeName = "as passed", licenseValidation = Not expectedValidation
        SoftwareNEW.SetValues(NewLicense(), True, 1, paramsText, brandFileName, archiveName, checkExeName, licenseValidation)
        Assert.Equal({expectedName, "Archive1", "as passed"}, {brandFileName, archiveName, checkExeName})
        Assert.Equal(expectedValidation, licenseValidation)
    End Sub

    <Fact>
    Public Sub SetValues_Unbranded_NamesCheckExe_NeverValidates()
        ' The lines are split on vbLf alone, and the test expects a text split that way to be read
        ' too.
        Dim paramsText = "\CompilerValue\BrandFileName=Phone" & vbLf & "\CompilerValue\LicenseValidation\Enabled=1"
        Dim brandFileName = "", archiveName = "", checkExeName = "", licenseValidation = True
        SoftwareNEW.SetValues(NewLicense(), False, 1, paramsText, brandFileName, archiveName, checkExeName, licenseValidation)
        ' The archive name comes from the licence's first brand, and the check exe is the brand
        ' file name plus ".exe". Validation stays off even though the text says 1.
        Assert.Equal({"Phone", "First", "Phone.exe"}, {brandFileName, archiveName, checkExeName})
        Assert.False(licenseValidation)
    End Sub

    <Fact>
    Public Sub SetValues_FallsBackToLicenseBrand_SecondOnlyWhenEnabled()
        Dim license = NewLicense()
        Dim brandFileName = "", archiveName = "", checkExeName = "", licenseValidation = False
        ' With an empty text and brand 1, both names come from the brand's name "First", although
        ' that brand is disabled.
        SoftwareNEW.SetValues(license, True, 1, "", brandFileName, archiveName, checkExeName, licenseValidation)
        Assert.Equal({"First", "First"}, {brandFileName, archiveName})

        ' The ByRef values from the previous call are overwritten with "", because brand 2 is
        ' disabled and the text is Nothing.
        SoftwareNEW.SetValues(license, True, 2, Nothing, brandFileName, archiveName, checkExeName, licenseValidation)
        Assert.Equal({"", ""}, {brandFileName, archiveName})

        ' Brands(1) is the second entry, BrandID 2, since the list index starts at zero.
        license.Brands(1).Enabled = True
        SoftwareNEW.SetValues(license, False, 2, "", brandFileName, archiveName, checkExeName, licenseValidation)
        Assert.Equal({"Second", "Second"}, {brandFileName, archiveName})
    End Sub

    <Fact>
    Public Sub GenerateAPR_Unbranded_ACSOnlyWithTheLicensedModule()
        Dim paramsE = "\CompilerValue\BrandFileName=Desk" & vbCrLf & "\WebApp\ParamSalt=pepper" & vbCrLf & "\CompilerValue\SkipSIPUserDatainFetchURL=1"
        Dim license = NewLicense()
        ' Template 4, the default row (ACSActive True, brandId 1) and a final True that the test
        ' expects as IsFromRequestURL 1.
        Dim apr = SoftwareNEW.GenerateAPR(license, 4, SchemeRow(), paramsE, "", "\Extra\Line=x", True)
        ' ACS Active is expected as "0" although the row has ACSActive True, because the licence
        ' lacks the ACS module. CheckExeName "Desk.exe" comes from BrandFileName "Desk".
        Assert.Equal({"scheme-1", "4", "1", "Desk.exe", "pepper", "1", "0", "0", "1", "x"},
                     {"\Scheme\GUID", "\Scheme\TemplateVersion", "\Scheme\BrandID", "\CompilerValue\CheckExeName", "\WebApp\ParamSalt",
                      "\CompilerValue\SkipSIPUserDatainFetchURL", "\CompilerValue\SkipSIPUserPWDinFetchURL", "\ACS\Active", "\WebApp\IsFromRequestURL", "\Extra\Line"}.
                     Select(Function(path) Value(apr, path)))

        ' Once the module is added, ACS Active follows the row: 1 for ACSActive True and 0 for
        ' False.
        license.Modules.Add(XLicense.Enums.Modules.ACS_Provisioning)
        Assert.Equal("1", Value(SoftwareNEW.GenerateAPR(license, 4, SchemeRow(), paramsE, "", "", False), "\ACS\Active"))
        Assert.Equal("0", Value(SoftwareNEW.GenerateAPR(license, 4, SchemeRow(acsActive:=False), paramsE, "", "", False), "\ACS\Active"))
    End Sub

    <Fact>
    Public Sub GenerateAPR_Branded_OnlyWhereTheLicenseEnablesBranding()
        Dim license = NewLicense()
        ' isBrand is set but the licence doesn't enable branding. The test expects the unbranded
        ' form, which has an ACS line and no paramsG line.
        Dim unlicensed = SoftwareNEW.GenerateAPR(license, 4, SchemeRow(isBrand:=True), "\Brand\CheckExeName=Desk.exe", "\Phone\Volume=3", "", False)
        Assert.Equal("0", Value(unlicensed, "\ACS\Active"))
        Assert.Equal("", Value(unlicensed, "\Phone\Volume"))

        license.enableBranding = True
        Dim branded = SoftwareNEW.GenerateAPR(license, 4, SchemeRow(isBrand:=True), "\Brand\CheckExeName=Desk.exe", "\Phone\Volume=3", "\More\One=1", False)
        ' The branded APR has exactly these five lines: GUID, template version, then the lines of
        ' paramsE, paramsG and moreParams in that order.
        Assert.Equal({"\Scheme\GUID=scheme-1", "\Scheme\TemplateVersion=4", "\Brand\CheckExeName=Desk.exe", "\Phone\Volume=3", "\More\One=1"},
                     System.Text.Encoding.UTF8.GetString(branded).Split(vbCrLf))

        ' With branding enabled but isBrand False, the unbranded form is still expected, with
        ' BrandID from the row.
        Assert.Equal("1", Value(SoftwareNEW.GenerateAPR(license, 4, SchemeRow(isBrand:=False), "", "", "", False), "\Scheme\BrandID"))
    End Sub

    <Fact>
    Public Sub GenerateAPR_WithoutSchemeGUID_GivesNoAPRAndSaysWhy()
        Assert.Null(SoftwareNEW.GenerateAPR(NewLicense(), 4, SchemeRow(guid:=""), "", "", "", False))
        Dim errorMessage = ""
        ' Software.GenerateAPR is called directly so that errorMessage, which StartAPR sets, can
        ' be checked.
        Assert.Null(Software.GenerateAPR(errorMessage, 4, False, "", New List(Of AutoprovLibs.v2.HelpersAutoprov.PhoneParams.AprParam), NewLicense()))
        Assert.Contains("GUID", errorMessage)
    End Sub

    <Fact>
    Public Sub SoftwareVersionToInteger_FromStringsAndFileVersionInfo()
        ' Each part becomes one digit: "6.5.3" gives 653, "7.1" takes its missing third part as 0
        ' and gives 710, and "" gives 0.
        Assert.Equal(653, SoftwareNEW.SoftwareVersionToInteger("6.5.3"))
        Assert.Equal(710, SoftwareNEW.SoftwareVersionToInteger("7.1"))
        Assert.Equal(0, SoftwareNEW.SoftwareVersionToInteger(""))
        Dim info = System.Diagnostics.FileVersionInfo.GetVersionInfo(GetType(SoftwareNEWTests).Assembly.Location)
        ' The test assembly's own file version is expected to come out as 653.
        Assert.Equal(653, SoftwareNEW.SoftwareVersionToInteger(info))
    End Sub

    <Fact>
    Public Sub EnableThisVersionToBeCompiled_RefusesBelow653()
        ' The string and integer forms share the limit of 653: 652 and "6.5.2" are refused.
        Assert.False(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.2"))
        Assert.True(SoftwareNEW.EnableThisVersionToBeCompiled("6.5.3"))
        Assert.False(SoftwareNEW.EnableThisVersionToBeCompiled(652))
        Assert.True(SoftwareNEW.EnableThisVersionToBeCompiled(700))
    End Sub
End Class
