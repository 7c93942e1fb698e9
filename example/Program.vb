' A caller's part: a scheme row from the database, the server's licence and the scheme's
' parameter texts, turned into the scheme's APR.
Module Program
    Sub Main()
        ' Each column takes its type from the value at the same index of values, so both arrays
        ' must keep the same length and order.
        Dim columns As String() = {"GUID", "Description", "active", "isBrand", "fetchUrlSequence", "phoneId", "disablePoll", "priorPoll", "pollTimer", "pollIndex",
                                   "brandId", "ACSActive", "ACSServer", "maxLicences", "validUntil", "forceDisplayName", "forceUsername", "forceAuthUsername", "forcePassword"}
        Dim values As Object() = {"7d3f6c2a-52b1-4f0e-9a64-0c1d2e3f4a5b", "Front desk phones", True, False, 0, "PHONE-0001", False, False, 60, 0,
                                  1, True, "acs.example.test", 25, New Date(2027, 12, 31), False, False, False, False}
        Dim schemes As New DataTable("schemes")
        For i As Integer = 0 To columns.Length - 1
            ' The type comes from the value itself, so a Nothing value would throw here; 60 makes
            ' an Int32 column and New Date a DateTime one.
            schemes.Columns.Add(columns(i), values(i).GetType())
        Next
        Dim drScheme As DataRow = schemes.Rows.Add(values)

        Dim license As New ObnorelPublic.XLicense.Lic()
        license.Brands.Add(New ObnorelPublic.XLicense.Brand With {.BrandID = 1, .BrandName = "FrontDesk", .Enabled = True})

        ' Split at line breaks and cut at the first "=", these three lines and paramsG's one line
        ' give the profile four APR parameters, printed below.
        Dim paramsE As String = "\CompilerValue\BrandFileName=FrontDeskPhone" & vbCrLf & "\WebApp\ParamSalt=s4lt" & vbCrLf & "\CompilerValue\SkipSIPUserPWDinFetchURL=1"
        Dim paramsG As String = "\Phone\Language=en"

        Dim profile As New AutoprovLibs.v2.Structures.AutoprovProfile(drScheme, paramsE, paramsG)
        Console.WriteLine("Scheme {0} ({1}), {2} APR parameters", profile.Scheme.GUID, profile.Scheme.Description, profile.AprParams.Count)

        Dim apr As Byte() = HelpersAutoprov.SoftwareNEW.GenerateAPR(license, 3, drScheme, paramsE, paramsG, "\Phone\Volume=7", False)
        ' The APR comes back as UTF-8 bytes, which are decoded here only for printing.
        Console.WriteLine(System.Text.Encoding.UTF8.GetString(apr))
    End Sub
End Module
