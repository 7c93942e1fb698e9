' Plain data holders for the autoprovisioning library: a provisioning scheme read from a database
' row, a profile pairing that scheme with its parameter list, license pricing records, the
' request, response and result shapes of server-to-server synchronization, row mirrors of the
' license key tables, and the XML configuration layout. Logic is limited to constructors, chiefly
' those of Scheme, AutoprovProfile and Sync.Error. A SyncResponse carries lists of the DB row
' classes, so any property added to a DB class also changes what a sync transfers. Config maps
' each property to a fixed lower-case XML element name for XmlSerializer.
Imports AutoprovLibs.v2.HelpersAutoprov
Imports AutoprovLibs.v2.HelpersAutoprov.PhoneParams

Namespace AutoprovLibs.v2
Public Class Structures


    ''' <summary>
    ''' Settings of one provisioning scheme. Each field is copied column by column from a DataRow
    ''' whose column names match the field names.
    ''' </summary>
    Public Class Scheme
        Public GUID As String
        Public Description As String
        Public active As Boolean
        Public isBrand As Boolean
        Public fetchUrlSequence As AutoprovConsts.fetchUrlSequence
        Public phoneId As String
        Public disablePoll As Boolean
        Public priorPoll As Boolean

        Public pollTimer As Integer
        Public pollIndex As Integer

        Public brandId As Integer
        Public ACSActive As Boolean
        Public ACSServer As String
        Public maxLicences As Integer
        Public validUntil As Date

        Public forceDisplayName As Boolean
        Public forceUsername As Boolean
        Public forceAuthUsername As Boolean
        Public forcePassword As Boolean

        ''' <summary>
        ''' Without a row, every field keeps its type default: Nothing for strings, False, 0, or
        ''' Date.MinValue for validUntil. With a row, each column is read by name and implicitly
        ''' converted to the field's type. A missing column throws. A DBNull in a String, Boolean,
        ''' Integer or Date column fails the conversion with an exception, so every listed column
        ''' must hold a value.
        ''' </summary>
        Public Sub New(Optional drScheme As DataRow = Nothing)
            If Not drScheme Is Nothing Then
                GUID = drScheme("GUID")
                Description = drScheme("Description")
                active = drScheme("active")
                isBrand = drScheme("isBrand")
                ' The stored value is converted to the AutoprovConsts.fetchUrlSequence enum with
                ' no check that it matches a defined member.
                fetchUrlSequence = drScheme("fetchUrlSequence")
                phoneId = drScheme("phoneId")
                disablePoll = drScheme("disablePoll")
                priorPoll = drScheme("priorPoll")
                pollTimer = drScheme("pollTimer")
                pollIndex = drScheme("pollIndex")
                brandId = drScheme("brandId")
                ACSActive = drScheme("ACSActive")
                ACSServer = drScheme("ACSServer")
                maxLicences = drScheme("maxLicences")
                validUntil = drScheme("validUntil")
                forceDisplayName = drScheme("forceDisplayName")
                forceUsername = drScheme("forceUsername")
                forceAuthUsername = drScheme("forceAuthUsername")
                forcePassword = drScheme("forcePassword")
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Couples a scheme with its parameter list. Both constructors assign fresh instances,
    ''' replacing the ones created by the field initializers.
    ''' </summary>
    Public Class AutoprovProfile
        Public Scheme As New Scheme
        Public AprParams As New List(Of AprParam)

        Public Sub New()
            Me.Scheme = New Scheme
            Me.AprParams = New List(Of AprParam)
        End Sub

        ''' <summary>
        ''' A Nothing row yields a scheme with default fields, because it falls into the no-row
        ''' branch of the Scheme constructor. Both parameter strings go to
        ''' PhoneParams.GetDbAprParams with an empty third argument.
        ''' </summary>
        Public Sub New(drScheme As DataRow, Params01 As String, Params02 As String)
            Me.Scheme = New Scheme(drScheme)

            Me.AprParams = PhoneParams.GetDbAprParams(Params01, Params02, "")
        End Sub


    End Class

    ''' <summary>
    ''' Pairs a scheme GUID with a salt key, stored exactly as passed.
    ''' </summary>
    Public Class BrandParamSalt
        Public SchemeGUID As String
        Public SaltKey As String

        Public Sub New(_schemeGUId As String, _saltKey As String)
            SchemeGUID = _schemeGUId
            SaltKey = _saltKey
        End Sub

    End Class


    Public Class LicenseCalculationScheme
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property CustomerDesc As String
        Public Property SchemeGUID As String
        Public Property SchemeDesc As String
    End Class

    ''' <summary>
    ''' One unit price for a customer and scheme, counted from CalculationStart onward.
    ''' </summary>
    Public Class LicensePricing
        Public Property GUID As String
        Public Property CustomerGUID As String
        Public Property SchemeGUID As String
        Public Property SchemeDesc As String
        Public Property CalculationStart As DateTime
        Public Property UnitPrice As Double
    End Class

    Public Class ExternSchemeDefinitions
        Public Class ExternScheme
            Public Property CustomerGUID As String
            Public Property SchemeGUID As String
            Public Property Description As String
        End Class
    End Class


    ''' <summary>
    ''' Types exchanged when one server synchronizes license data with another.
    ''' </summary>
    Public Class Sync
        ''' <summary>
        ''' Serializable so errors can travel inside a SyncResponse. The empty constructor is the
        ''' parameterless form that serializers such as XmlSerializer need to create an instance.
        ''' </summary>
        <Serializable()> _
        Public Class [Error]
            Public ErrorType As ErrorType
            Public ErrorTypeString As String
            Public Sub New()

            End Sub
            ''' <summary>
            ''' A non-empty errString is kept as given. Otherwise the enum member name is used with
            ''' underscores turned into spaces, so ErrorType.Wrong_request_type becomes "Wrong
            ''' request type". A Nothing errString compares like "" in VB, so it also falls back to
            ''' the enum name. IIf evaluates both branches, so the name lookup runs even when a
            ''' custom string is supplied.
            ''' </summary>
            Public Sub New(errType As ErrorType, Optional errString As String = "")
                Me.ErrorType = errType
                Me.ErrorTypeString = IIf(errString > "", errString, Replace(System.Enum.GetName(GetType(ErrorType), Me.ErrorType), "_", " "))
            End Sub
        End Class

        ''' <summary>
        ''' The numbers are set explicitly and are not consecutive. The 1000s cover checks on an
        ''' incoming request, the 2000s missing received data, the 3000s failed updates, and 666 a
        ''' caught exception. Member names double as the readable messages built by the Error
        ''' constructor.
        ''' </summary>
        Public Enum ErrorType
            Exception = 666
            Not_allowed_to_use_this_service = 1001
            Server_license_could_not_be_loaded = 1011
            Empty_input_stream_incomming = 1021
            Empty_data_buffer_in_incoming_stream = 1031
            Could_not_convert_incoming_data_to_SyncRequest_object = 1041
            Wrong_request_type = 1051
            Target_server_does_not_match = 1071
            Request_server_does_not_match = 1081

            No_data_received = 2011
            Sync_response_is_null = 2021
            Could_not_update_sync_time_stamp = 3021
            Could_not_find_server_sync_type_phone_licences = 3023
        End Enum

        ''' <summary>
        ''' Outcome of one sync run. Each count corresponds to one of the five row lists in
        ''' SyncResponse.
        ''' </summary>
        Public Class SyncResult

            ''' <summary>
            ''' Initialized to an empty list, so errors can be added without a null check.
            ''' </summary>
            Public Property Errors As New List(Of Sync.Error)

            ''' <summary>
            ''' Both endpoints use the nested Server class defined below, not a string like
            ''' SyncRequest.
            ''' </summary>
            Public Property RequesterServer As Server
            Public Property TargetServer As Server

            Public Property CountLicenseCodes As Integer
            Public Property CountLicenseCodesParams As Integer
            Public Property CountLicenseCodesPhoneIDs As Integer
            Public Property CountLicenseCodesLogs As Integer
            Public Property CountLicenseCodesPhoneIDsDeletes As Integer


            Public Property CountUpdateErrors As Integer

            Public Property TimeStampUpdatedTo As Date


            Public Class Server
                Public Property GUID As String
                Public Property Description As String
                Public Property URI As String
            End Class

        End Class

        ''' <summary>
        ''' Sent by the requesting server. Server identities are plain strings here, while
        ''' SyncResult records them as Server objects.
        ''' </summary>
        <Serializable()> _
        Public Class SyncRequest
            Public Property RequestType As Enums.Sync.RequestType
            Public Property TimeStamp As DateTime
            Public Property RequestServer As String
            Public Property TargetServer As String
        End Class

        ''' <summary>
        ''' Only Errors is initialized. The five row lists stay Nothing until they are assigned, so
        ''' readers must handle null lists as well as empty ones.
        ''' </summary>
        <Serializable()> _
        Public Class SyncResponse
            Public Property Errors As New List(Of [Error])

            Public Property ResponseServer As String
            Public Property TargetServer As String

            Public Property LicenseCodes As List(Of Structures.DB.ninja_keys_license_codes)
            Public Property LicenseCodesParams As List(Of Structures.DB.ninja_keys_license_codes_params)
            Public Property LicenseCodesPhoneIDs As List(Of Structures.DB.ninja_keys_license_codes_phoneids)
            Public Property LicenseCodesLogs As List(Of Structures.DB.ninja_keys_license_codes_logs)
            ''' <summary>
            ''' Removed phone-ID rows travel in their own list, separate from LicenseCodesPhoneIDs.
            ''' </summary>
            Public Property LicenseCodesPhoneIDsDeletes As List(Of Structures.DB.ninja_keys_license_codes_phoneids_deletes)
        End Class


    End Class
    ''' <summary>
    ''' Holds the same settings as Config, but the property names themselves are the snake_case
    ''' element names and carry no XML attributes. It has no counterpart for Config's
    ''' db_backup_enabled and db_backup_timer.
    ''' </summary>
    <Serializable()> _
    Public Class ConfigINI___OBSOLOETE
        Public Class NinjaAutoprov


            Public Property app_init As Boolean
            Public Property app_check_db As Boolean
            Public Property auto_backup As Boolean
            Public Property auto_backup_timer As Integer
            Public Property poll_counter_timer As Integer
            Public Property db_backup_max_count As Integer

            Public Property log_software_sign As Boolean
            Public Property log_software_patch_info As Boolean
            Public Property log_license_validation As Boolean

            Public Property db_connections As List(Of db_connection)

            Public Property server_syncs As List(Of server_sync)

            Public Class db_connection
                Public Property index As Integer
                Public Property id As String
                Public Property type As Integer
                Public Property connection_string As String
            End Class

            Public Class server_sync
                Public Property enabled As Boolean
                Public Property type As Integer
                Public Property time_stamp As DateTime
                Public Property description As String
                Public Property is_bg_task As Boolean
                Public Property bg_task_timer_in_minutes As Integer
                Public Property save_xml_results As Boolean
                Public Property xml_results_folder As String
            End Class


        End Class
    End Class

    ''' <summary>
    ''' Each nested class mirrors one row of a license key table, field for field. All are
    ''' Serializable so lists of them can be carried in a SyncResponse, and each ends with a
    ''' RoboTimeStamp column.
    ''' </summary>
    Public Class DB
        <Serializable()> _
        Public Class ninja_keys_license_codes
        Public Property GUID As String

        Public Property CustomerGUID As String
        Public Property ShopCustomerGUID As String
        Public Property ShopInvoiceGUID As String
        Public Property ShopArticleGUID As String

        Public Property CustomerNumber As String
        Public Property InvoiceNumber As String

        Public Property SchemeGUID As String
        Public Property BrandID As String

        Public Property RequestedOn As DateTime

        Public Property LicenseKey As String
        Public Property LicenseCounter As Integer
        Public Property Factor As Double

        Public Property IsActive As Boolean
        Public Property IsTestKey As Boolean
        Public Property LicenseDate As DateTime
        Public Property ValidUntil As DateTime

        Public Property Firstname As String
        Public Property Lastname As String
        Public Property Company As String
        Public Property CustomerNumber2 As String
        Public Property CreatedDate As DateTime
        Public Property ChangedDate As DateTime
        Public Property RoboTimeStamp As DateTime
        End Class
        <Serializable()> _
        Public Class ninja_keys_license_codes_params
        Public Property GUID As String
        ''' <summary>
        ''' Links this parameter text to a license record by that record's GUID.
        ''' </summary>
        Public Property LicenseCodeGUID As String
        Public Property Params As String
        Public Property CreatedDate As DateTime
        Public Property RoboTimeStamp As DateTime
        End Class
        <Serializable()> _
        Public Class ninja_keys_license_codes_phoneids
        Public Property GUID As String

        ''' <summary>
        ''' Phone rows, log rows and delete rows refer to their license by LicenseKey, not by the
        ''' license row GUID.
        ''' </summary>
        Public Property LicenseKey As String
        Public Property PhoneId As String

        Public Property MD5 As String

        Public Property PhoneStatus As Integer

        Public Property SoftwareVersion As String
        Public Property LocalIP As String
        Public Property WinUser As String

        Public Property LastVersionUpdate As DateTime

        Public Property CreatedDate As DateTime
        Public Property RoboTimeStamp As DateTime

        End Class
        <Serializable()> _
        Public Class ninja_keys_license_codes_logs
        Public Property GUID As String

        Public Property LicenseKey As String
        Public Property PhoneId As String
        Public Property SoftwareVersion As String

        Public Property PhoneStatus As Integer
        Public Property Reason As Integer
        Public Property ReasonString As String

        Public Property CreatedDate As DateTime
        Public Property RoboTimeStamp As DateTime
        End Class

        <Serializable()> _
        Public Class ninja_keys_license_codes_phoneids_deletes
        Public Property GUID As String

        Public Property PhoneIdGUID As String

        Public Property LicenseKey As String
        Public Property PhoneId As String

        Public Property DeletedDate As DateTime
        Public Property RoboTimeStamp As DateTime
        End Class
    End Class


    ''' <summary>
    ''' Root of the XML configuration. The element names are given explicitly, so a property can be
    ''' renamed without changing the file format. Changing one of the name strings instead makes
    ''' existing files' elements go unread, and that property keeps its default.
    ''' </summary>
    Public Class Config

        Public Class dbConnection

            ''' <summary>
            ''' dbConnection.Type is declared Integer, not DbType, so the single member mySQL
            ''' corresponds to the stored value 0.
            ''' </summary>
            Public Enum DbType
                mySQL
            End Enum

            <Xml.Serialization.XmlElement("index")> _
            Public Property Index As Integer
            <Xml.Serialization.XmlElement("id")> _
            Public Property ID As String
            <Xml.Serialization.XmlElement("type")> _
            Public Property Type As Integer
            <Xml.Serialization.XmlElement("connection_string")> _
            Public Property ConnectionString As String
        End Class

        <Xml.Serialization.XmlElement("app_init")> _
        Public Property AppInit As Boolean
        <Xml.Serialization.XmlElement("app_check_db")> _
        Public Property AppCheckDB As Boolean
        ''' <summary>
        ''' The pair produces a wrapper element db_connections with one db_connection child per list
        ''' entry. ServerSyncs below follows the same pattern with server_syncs and server_sync.
        ''' </summary>
        <Xml.Serialization.XmlArray("db_connections")> _
        <Xml.Serialization.XmlArrayItem("db_connection")> _
        Public Property dbConnections As List(Of dbConnection)

        <Xml.Serialization.XmlElement("auto_backup")> _
        Public Property AutoBackup As Boolean
        <Xml.Serialization.XmlElement("auto_backup_timer")> _
        Public Property AutoBackupTimer As Integer
        <Xml.Serialization.XmlElement("poll_counter_timer")> _
        Public Property PollCounterTimer As Integer
        <Xml.Serialization.XmlElement("db_backup_enabled")> _
        Public Property DbBackupEnabled As Boolean
        <Xml.Serialization.XmlElement("db_backup_timer")> _
        Public Property DbBackupTimer As Integer
        <Xml.Serialization.XmlElement("db_backup_max_count")> _
        Public Property DbBackupMaxCount As Integer

        ''' <summary>
        ''' One configured sync job, serialized as a server_sync element inside server_syncs.
        ''' </summary>
        Public Class ServerSync
            <Xml.Serialization.XmlElement("enabled")> _
            Public Property Enabled As Boolean
            <Xml.Serialization.XmlElement("type")> _
            Public Property Type As Integer
            ''' <summary>
            ''' Serialized as an XML dateTime value.
            ''' </summary>
            <Xml.Serialization.XmlElement("time_stamp")> _
            Public Property TimeStamp As DateTime
            <Xml.Serialization.XmlElement("description")> _
            Public Property Description As String
            <Xml.Serialization.XmlElement("is_bg_task")> _
            Public Property IsBgTask As Boolean
            <Xml.Serialization.XmlElement("bg_task_timer_in_minutes")> _
            Public Property BgTaskTimerInMinutes As Integer
            <Xml.Serialization.XmlElement("save_xml_results")> _
            Public Property SaveXmlResults As Boolean
            <Xml.Serialization.XmlElement("xml_results_folder")> _
            Public Property XmlResultsFolder As String

        End Class
        <Xml.Serialization.XmlArray("server_syncs")> _
        <Xml.Serialization.XmlArrayItem("server_sync")> _
        Public Property ServerSyncs As List(Of ServerSync)

        <Xml.Serialization.XmlElement("log_license_validation")> _
        Public Property LogLicenseValidation As Boolean
        <Xml.Serialization.XmlElement("log_software_sign")> _
        Public Property LogSoftwareSign As Boolean
        <Xml.Serialization.XmlElement("log_software_patch_info")> _
        Public Property LogSoftwarePatchInfo As Boolean


    End Class



End Class
End Namespace
