''' <summary>
''' Checks the Structures types: a Scheme read from a row, an AutoprovProfile built from a row and
''' two parameter texts, the wording of a Sync Error, and XML serialization. RoundTrip writes a
''' value with XmlSerializer to a string and reads it back, so the sync message tests show that each
''' value survives the trip through public members. The Config test deserializes a literal file,
''' which shows the element name that each member is read from.
''' </summary>
Public Class StructuresTests

    Private Shared Function RoundTrip(Of T)(value As T) As T
        ' XmlSerializer writes and reads only public fields and properties, so a value kept
        ' through RoundTrip must be reachable that way.
        Dim serializer As New XmlSerializer(GetType(T))
        Using writer As New StringWriter()
            serializer.Serialize(writer, value)
            ' The text is read back from the writer while it is still open, inside the Using.
            Return CType(serializer.Deserialize(New StringReader(writer.ToString())), T)
        End Using
    End Function

    <Fact>
    Public Sub Scheme_ReadsEveryColumn_ThrowsWhereOneIsMissing()
        Dim scheme As New Structures.Scheme(SchemeRow())
        ' The expected values follow the column order, and the column value 0 is expected as
        ' fetchUrlSequence.Default.
        Assert.Equal(New Object() {"scheme-1", "Scheme one", True, False, AutoprovLibs.v2.HelpersAutoprov.AutoprovConsts.fetchUrlSequence.Default, "PHONE-7", True, False, 30, 2,
                                   1, True, "acs.test", 12, New Date(2027, 6, 30), True, False, True, False},
                     New Object() {scheme.GUID, scheme.Description, scheme.active, scheme.isBrand, scheme.fetchUrlSequence, scheme.phoneId, scheme.disablePoll, scheme.priorPoll, scheme.pollTimer, scheme.pollIndex,
                                   scheme.brandId, scheme.ACSActive, scheme.ACSServer, scheme.maxLicences, scheme.validUntil, scheme.forceDisplayName, scheme.forceUsername, scheme.forceAuthUsername, scheme.forcePassword})
        ' With maxLicences left out of the row, the constructor is expected to throw
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New Structures.Scheme(SchemeRow(leaveOut:="maxLicences")))
    End Sub

    <Fact>
    Public Sub AutoprovProfile_ReadsSchemeAndBothTextsInOrder()
        ' "\B\One=b=c" is cut at its first "=": the path is "\B\One" and the value is "b=c".
        Dim profile As New Structures.AutoprovProfile(SchemeRow(), "\A\One=1" & vbCrLf & "\A\Two=2", "\B\One=b=c")
        Assert.Equal("scheme-1", profile.Scheme.GUID)
        Assert.Equal({"\A\One", "\A\Two", "\B\One"}, profile.AprParams.Select(Function(p) p.Path))
        Assert.Equal({"1", "2", "b=c"}, profile.AprParams.Select(Function(p) p.Value))
    End Sub

    <Fact>
    Public Sub SyncError_GivenMessageElseTypeNameInWords()
        ' A given message wins over the type's name.
        Assert.Equal("Bad type", New Structures.Sync.Error(Structures.Sync.ErrorType.Wrong_request_type, "Bad type").ErrorTypeString)
        ' Without a message, the enum name has its underscores turned into spaces:
        ' Wrong_request_type gives "Wrong request type".
        Assert.Equal("Wrong request type", New Structures.Sync.Error(Structures.Sync.ErrorType.Wrong_request_type).ErrorTypeString)
    End Sub

    <Fact>
    Public Sub SyncMessages_KeepTheirValuesThroughXml()
        Dim stamp As New DateTime(2026, 12, 1, 8, 30, 0)
        ' Each list holds one item, so Single() below also checks that no list lost or gained an
        ' entry.
        Dim response = RoundTrip(New Structures.Sync.SyncResponse With {
            .ResponseServer = "server-a", .TargetServer = "server-b",
            .Errors = New List(Of Structures.Sync.Error) From {New Structures.Sync.Error(Structures.Sync.ErrorType.Sync_response_is_null)},
            .LicenseCodes = New List(Of Structures.DB.ninja_keys_license_codes) From {New Structures.DB.ninja_keys_license_codes With {.GUID = "lc-1", .Factor = 1.5, .ValidUntil = stamp}},
            .LicenseCodesParams = New List(Of Structures.DB.ninja_keys_license_codes_params) From {New Structures.DB.ninja_keys_license_codes_params With {.GUID = "p-1"}},
            .LicenseCodesPhoneIDs = New List(Of Structures.DB.ninja_keys_license_codes_phoneids) From {New Structures.DB.ninja_keys_license_codes_phoneids With {.GUID = "ph-1"}},
            .LicenseCodesLogs = New List(Of Structures.DB.ninja_keys_license_codes_logs) From {New Structures.DB.ninja_keys_license_codes_logs With {.GUID = "lg-1"}},
            .LicenseCodesPhoneIDsDeletes = New List(Of Structures.DB.ninja_keys_license_codes_phoneids_deletes) From {New Structures.DB.ninja_keys_license_codes_phoneids_deletes With {.GUID = "d-1"}}})
        ' Sync_response_is_null comes back as the words "Sync response is null", so the error's
        ' text survives serialization too.
        Assert.Equal({"server-a", "server-b", "Sync response is null", "lc-1", "p-1", "ph-1", "lg-1", "d-1"},
                     {response.ResponseServer, response.TargetServer, response.Errors.Single().ErrorTypeString, response.LicenseCodes.Single().GUID, response.LicenseCodesParams.Single().GUID,
                      response.LicenseCodesPhoneIDs.Single().GUID, response.LicenseCodesLogs.Single().GUID, response.LicenseCodesPhoneIDsDeletes.Single().GUID})
        Assert.Equal(Structures.Sync.ErrorType.Sync_response_is_null, response.Errors(0).ErrorType)
        ' 1.5 is exact in binary, so the Double can be compared exactly.
        Assert.Equal(1.5, response.LicenseCodes(0).Factor)
        Assert.Equal(stamp, response.LicenseCodes(0).ValidUntil)

        Dim request = RoundTrip(New Structures.Sync.SyncRequest With {.RequestType = Enums.Sync.RequestType.PhoneLicences, .TimeStamp = stamp, .RequestServer = "server-b", .TargetServer = "server-a"})
        ' Comparing with the "o" format also compares the DateTime's Kind, not only its ticks.
        Assert.Equal({"server-b", "server-a", stamp.ToString("o")}, {request.RequestServer, request.TargetServer, request.TimeStamp.ToString("o")})

        ' Errors is never assigned before Add, so the test relies on SyncResult creating the list
        ' itself.
        Dim sent As New Structures.Sync.SyncResult With {.CountLicenseCodes = 3, .RequesterServer = New Structures.Sync.SyncResult.Server With {.GUID = "b"}}
        sent.Errors.Add(New Structures.Sync.Error(Structures.Sync.ErrorType.No_data_received))
        Dim result = RoundTrip(sent)
        ' CStr turns the count into a string so that all three values fit one String array.
        Assert.Equal({"3", "b", "No data received"}, {CStr(result.CountLicenseCodes), result.RequesterServer.GUID, result.Errors.Single().ErrorTypeString})
    End Sub

    <Fact>
    Public Sub Config_ReadsItsFileByElementNames()
        ' The file uses snake_case element names, and the assertions show which member each one
        ' fills.
        Dim file = "<Config><app_init>true</app_init><app_check_db>true</app_check_db>" &
                   "<db_connections><db_connection><index>1</index><id>main</id><type>0</type><connection_string>Server=localhost;Database=autoprov</connection_string></db_connection></db_connections>" &
                   "<auto_backup>true</auto_backup><auto_backup_timer>15</auto_backup_timer><poll_counter_timer>5</poll_counter_timer>" &
                   "<db_backup_enabled>true</db_backup_enabled><db_backup_timer>60</db_backup_timer><db_backup_max_count>7</db_backup_max_count>" &
                   "<server_syncs><server_sync><enabled>true</enabled><type>1</type><time_stamp>2026-11-30T22:15:00</time_stamp><description>licences</description>" &
                   "<is_bg_task>true</is_bg_task><bg_task_timer_in_minutes>10</bg_task_timer_in_minutes><save_xml_results>true</save_xml_results><xml_results_folder>results</xml_results_folder></server_sync></server_syncs>" &
                   "<log_license_validation>true</log_license_validation><log_software_sign>true</log_software_sign><log_software_patch_info>true</log_software_patch_info></Config>"
        Dim config = CType(New XmlSerializer(GetType(Structures.Config)).Deserialize(New StringReader(file)), Structures.Config)
        ' And, unlike AndAlso, evaluates every flag, and the result is True only when all seven
        ' are true.
        Assert.True(config.AppInit And config.AppCheckDB And config.AutoBackup And config.DbBackupEnabled And config.LogLicenseValidation And config.LogSoftwareSign And config.LogSoftwarePatchInfo)
        Assert.Equal({15, 5, 60, 7}, {config.AutoBackupTimer, config.PollCounterTimer, config.DbBackupTimer, config.DbBackupMaxCount})
        Dim connection = config.dbConnections.Single()
        ' Index and Type come back as numbers and are compared as their string forms "1" and "0".
        Assert.Equal({"1", "main", "0", "Server=localhost;Database=autoprov"}, {CStr(connection.Index), connection.ID, CStr(connection.Type), connection.ConnectionString})
        Dim sync = config.ServerSyncs.Single()
        Assert.True(sync.Enabled And sync.IsBgTask And sync.SaveXmlResults)
        Assert.Equal({"1", "licences", "10", "results"}, {CStr(sync.Type), sync.Description, CStr(sync.BgTaskTimerInMinutes), sync.XmlResultsFolder})
        ' time_stamp has no offset, so the expected DateTime is the same wall-clock value.
        Assert.Equal(New DateTime(2026, 11, 30, 22, 15, 0), sync.TimeStamp)
    End Sub
End Class
