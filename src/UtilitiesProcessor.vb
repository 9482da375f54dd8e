' Serves as the program's general-purpose processor layer over three lazily created data-access
' objects, covering event logs, zip codes, export profiles, workstation options, menu filtering,
' licensing, database migrations and workstation inventory. Option reads and writes all funnel
' through GetOption and SetOption, which transparently encrypt values whose keys are members of
' EncryptedOptions and can write defaults back to storage. Migration helpers build an Entity
' Framework DbMigrator against the stored connection string to inspect or apply migrations. Pure
' helpers split "Last, First Middle Suffix" names and turn page-range text into sorted page lists
' and back into compact display strings. The DAL fields are created on first use, so a DAL
' connects only when one of its methods runs.
Imports System.Data.Entity
Imports System.Data.Entity.Migrations
Imports System.Data.Entity.Infrastructure
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports DocuPro.Common
Imports DocuProCommon
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Keys
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL
Imports DocuProDataAccess.Migrations
Imports Security = DocuProSecUtil.Security
Imports Microsoft.Practices.Prism.UnityExtensions
Imports Microsoft.Win32
Imports ExpEval

Namespace Processors
''' <summary>
''' Holds no state of its own beyond the connection string, the three Lazy DAL wrappers and the byte
''' count from the last network time read; every public method either delegates to a DAL or derives
''' its result from options, the registry, WMI or the file system.
''' </summary>
Public Class UtilitiesProcessor
    '-------------------------------------------------------------------------------
    '** CONSTANTS
    '-------------------------------------------------------------------------------
    Const record_sync_queue_migration As String = "201903070004529_2019_2_6_1"

    '-------------------------------------------------------------------------------
    '** CLASS GLOBALS
    '-------------------------------------------------------------------------------
    Private _eventLogDal As Lazy(Of EventLogDal)
    ''' <summary>
    ''' Created on first .Value by _LoadUtilitiesDal; most zip code, export profile, license and
    ''' server-info calls go through this one instance.
    ''' </summary>
    Private _utilitiesDal As Lazy(Of UtilitiesDal)
    ''' <summary>
    ''' Backs every option lookup; GetOption, SetOption and _DecryptString all share this instance,
    ''' so a re-encrypted value written during a read goes through the same DAL.
    ''' </summary>
    Private _optionsDal As Lazy(Of OptionsDal)

    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which makes each _Load*Dal fall
    ''' back to the DAL's own parameterless constructor; the migration methods and
    ''' UserDal/InstrumentDal creation use it directly.
    ''' </summary>
    Private ReadOnly _connectionString As String
    '-------------------------------------------------------------------------------
    '** CONSTRUCTORS
    '-------------------------------------------------------------------------------
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New()
        ' Only sets up the Lazy factories; no DAL is constructed until a method first touches one.
        _InitializeDals()
    End Sub

    ''' <summary>
    ''' The string is assigned before the DAL factories are registered, and because each factory
    ''' reads _connectionString only when its Lazy is first evaluated, the DALs always see this
    ''' value.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub
    '-------------------------------------------------------------------------------
    '** METHODS
    '-------------------------------------------------------------------------------
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub AddEventLog(eventLogArgs As EventLogArgs)
        ' Passes the arguments straight to the utilities DAL, while AddEventLogEntities below uses
        ' the separate event log DAL.
        _utilitiesDal.Value.AddEventLog(eventLogArgs)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub AddEventLogEntities(eventLogs As List(Of EventLogEntity))
        _eventLogDal.Value.AddEventLogEntities(eventLogs)
    End Sub
    ''' <summary>
    ''' Validates as a new record, so ValidateZipCodes passes -1 as the ID to exclude and any
    ''' existing matching code counts as a duplicate; the DAL add runs only when the returned list
    ''' is empty, and the list is returned either way so the caller can show the messages.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function AddZipCode(zipCodeEntity As ZipCodeEntity) As List(Of ValidationItem)
        Dim results = ValidateZipCodes(zipCodeEntity, False)
        If Not results.Any Then
            _utilitiesDal.Value.AddZipCode(zipCodeEntity)
        End If
        Return results
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function EditZipCode(zipCodeEntity As ZipCodeEntity) As List(Of ValidationItem)
        ' Passing True makes the duplicate check ignore this record's own ZipCodeId, so saving an
        ' unchanged code does not report it as already in use.
        Dim results = ValidateZipCodes(zipCodeEntity, True)
        If Not results.Any Then
            _utilitiesDal.Value.UpdateZipCode(zipCodeEntity)
        End If
        Return results
    End Function

    ''' <summary>
    ''' Writes without running ValidateZipCodes, unlike EditZipCode.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub UpdateZipCode(zipCodeEntity As ZipCodeEntity)
        _utilitiesDal.Value.UpdateZipCode(zipCodeEntity)
    End Sub


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub BackupDatabase(uncInstallPath As String, databaseName As String, docuproVersion As String)
        _utilitiesDal.Value.BackupDatabase(uncInstallPath, databaseName, docuproVersion)
    End Sub

    ''' <summary>
    ''' Copies the filters, control state and last export time from the source profile, but takes
    ''' the name and workstation from the arguments, so the copy belongs to the requested
    ''' workstation.
    ''' </summary>
    Public Function CopyExportProfile(copyExportProfileArgs As CopyExportProfileArgs) As Integer
        Dim profile = _utilitiesDal.Value.GetEpxortProfile(copyExportProfileArgs.ProfileIdToCopy)

        Dim newProfile = New ExportProfileEntity()

        ' When the source profile is not found nothing is saved, and the ProfileID of the unsaved
        ' entity is returned.
        If Not profile Is Nothing Then
            newProfile.Name = copyExportProfileArgs.NewProfileName
            newProfile.ClassFilterList = profile.ClassFilterList
            newProfile.ControlState = profile.ControlState
            newProfile.Workstation = copyExportProfileArgs.WorkstationName
            newProfile.DeptFilterList = profile.DeptFilterList
            newProfile.LastExport = profile.LastExport

            _utilitiesDal.Value.AddExportProfile(newProfile)
        End If

        ' After AddExportProfile this is whatever ID the DAL left on the new entity.
        Return newProfile.ProfileID
    End Function

    Private Const encryption_key As String = "ENCRYPTION_KEY_PLACEHOLDER"    '** Need to keep this constant, otherwise we cannot encrypt/decrypt existing keys

    ''' <summary>
    ''' Decrypts with the fixed general key and then drops every control character; blank input
    ''' returns an empty string without calling Decrypt.
    ''' </summary>
    Public Function DecryptString(encryptedString As String) As String
        Dim decrypt As New Security
        Dim result As String = String.Empty
        If Not String.IsNullOrWhiteSpace(encryptedString) Then
            Dim tempString = decrypt.Decrypt(encryptedString, encryption_key)
            ' For example, decrypted text "abc" followed by character code 3 comes back as "abc".
            For Each c As Char In tempString
                '** The mysterious Unicode Character 3 was getting through on occasion
                If Not Char.IsControl(c) Then
                    result += c
                End If
            Next
        End If
        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub DeleteExportProfile(profileId As Integer)
        _utilitiesDal.Value.DeleteExportProfile(profileId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub DeleteZipCode(zipCodeEntity As ZipCodeEntity)
        _utilitiesDal.Value.DeleteZipCode(zipCodeEntity)
    End Sub

    ''' <summary>
    ''' Answers whether the record sync queue migration named by record_sync_queue_migration has
    ''' already been applied to the target database.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Function DoesDatabaseHaveRecordSyncQueueTables() As Boolean
        Dim configuration As New Configuration()
        configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
        Dim migrator As DbMigrator = New DbMigrator(configuration)
        ' GetDatabaseMigrations lists the migration IDs already recorded in the database, not the
        ' ones still pending.
        Dim migrations As IEnumerable(Of String) = migrator.GetDatabaseMigrations()

        ' The comparison ignores case, so an ID stored with different letter case still matches.
        Return migrations.Any(Function(item) item.Equals(record_sync_queue_migration, StringComparison.OrdinalIgnoreCase))
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function DoesExportProfileExistForWorkstation(profileName As String, workstationName As String) As Boolean
        Return _utilitiesDal.Value.DoesExportProfileExistForWorkstation(profileName, workstationName)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function DoesOptionExist(criteria As OptionCriteria) As Boolean
        Return _optionsDal.Value.DoesOptionExist(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetClassComboBoxItems() As List(Of StandardComboBoxItem)
        Return _utilitiesDal.Value.GetClassComboBoxItems()
    End Function
    ''' <summary>
    ''' Each zoom type maps to its own workstation-scoped option key, the same keys SaveDefaultZoom
    ''' writes; an enum value outside the three cases returns an empty string.
    ''' </summary>
    Public Function GetDefaultZoom(zoomType As DefaultZoomTypes, workstation As String) As String
        Dim result As String = String.Empty
        Dim criteria As OptionCriteria

        Select Case zoomType
            Case DefaultZoomTypes.Normal
                criteria = New OptionCriteria("default_zoom") With {.WorkstationName = workstation}
                ' Going through GetOption means a blank stored value stays blank here, since these
                ' criteria carry no default to write back.
                result = GetOption(criteria)
            Case DefaultZoomTypes.Bwb
                criteria = New OptionCriteria("default_zoom_bv") With {.WorkstationName = workstation}
                result = GetOption(criteria)
            Case DefaultZoomTypes.Color
                criteria = New OptionCriteria("default_zoom_hi") With {.WorkstationName = workstation}
                result = GetOption(criteria)
        End Select

        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetExportProfileComboBoxItems(criteria As ExportProfileCriteria) As List(Of StandardComboBoxItem)
        Return _utilitiesDal.Value.GetExportProfileComboBoxItems(criteria)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetFeeInputLengths() As List(Of StringIntegerContainer)
        Return _utilitiesDal.Value.GetFeeInputLengths()
    End Function

    ''' <summary>
    ''' Builds criteria with only the key set, so no workstation or user scope is applied to the
    ''' lookup.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Function GetGlobalOption(optionKey As String) As String
        Dim criteria As New OptionCriteria With
            {
            .OptionKey = optionKey}
        Return GetOption(criteria)
    End Function

    ''' <summary>
    ''' In the Normal format the name is "Last, First Middle Suffix" split on single spaces, and the
    ''' first name is the second token; "Lastname, Firstname M Jr" yields "Firstname".
    ''' </summary>
    Public Function GetFirstNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Dim firstName = String.Empty
        If Not fullName Is Nothing Then
            ' Split on a single space keeps empty entries, so two spaces in a row shift every
            ' later token by one position.
            Dim names = fullName.Trim().Split(" ")
            ' Any format other than Normal returns an empty string.
            If nameFormat = NameFormats.Normal Then
                If names.Length > 1 Then
                    firstName = names(1).TrimEnd(",").Trim()
                End If
            End If
        End If
        Return firstName
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetLastExportDateForMarriageLicense(itemId As Integer) As Date?
        Return _eventLogDal.Value.GetLastExportDateForMarriageLicense(itemId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetMenuItemTypeFromDescription(shortcutText As String) As MenuItemTypes
        Return _utilitiesDal.Value.GetMenuItemTypeFromDescription(shortcutText)
    End Function

    ''' <summary>
    ''' Takes the third token, so "Lastname, Firstname M Jr" yields "M" and a two-word name yields
    ''' an empty string.
    ''' </summary>
    Public Function GetMiddleNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Dim middleName = String.Empty
        If Not fullName Is Nothing Then
            Dim names = fullName.Trim().Split(" ")
            If nameFormat = NameFormats.Normal Then
                If names.Length > 2 Then
                    middleName = names(2).TrimEnd(",").Trim()
                End If
            End If
        End If
        Return middleName
    End Function


    ''' <summary>
    ''' Takes the first token and strips its trailing comma, so "Lastname, Firstname" yields
    ''' "Lastname"; a non-empty string always has at least one token.
    ''' </summary>
    Public Function GetLastNameFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Dim lastName = String.Empty
        If Not fullName Is Nothing Then
            Dim names = fullName.Trim().Split(" ")
            If nameFormat = NameFormats.Normal Then
                If names.Length > 0 Then
                    lastName = names(0).TrimEnd(",").Trim()
                End If
            End If
        End If
        Return lastName
    End Function

    ''' <summary>
    ''' Reads the current time from a network time source using the TCP time protocol on port 37 and
    ''' converts it to local time.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Network)>
    Public Function GetNetworkTime() As Date
        ' A 14-by-2 array: column 0 holds a host name and column 1 the address actually dialled.
        Dim servers = New String(13, 1) {}
        ' determine the indexes for the array 
        Dim serversIndex = New Integer() {1, 2, 4, 8, 9, 6, 11, 5, 10, 0, 3, 7, 12}
        servers(0, 0) = "time.windows.com"
        servers(0, 1) = "129.6.15.28"
        servers(1, 0) = "time-b.nist.gov"
        servers(1, 1) = "129.6.15.29"
        servers(2, 0) = "time-a.timefreq.bldrdoc.gov"
        servers(2, 1) = "132.163.4.101"
        servers(3, 0) = "time-b.timefreq.bldrdoc.gov"
        servers(3, 1) = "132.163.4.102"
        servers(4, 0) = "time-c.timefreq.bldrdoc.gov"
        servers(4, 1) = "132.163.4.103"
        servers(5, 0) = "utcnist.colorado.edu"
        servers(5, 1) = "128.138.140.44"
        servers(6, 0) = "time.nist.gov"
        servers(6, 1) = "192.43.244.18"
        servers(7, 0) = "time-nw.nist.gov"
        servers(7, 1) = "131.107.1.10"
        servers(8, 0) = "nist1.symmetricom.com"
        servers(8, 1) = "69.25.96.13"
        servers(9, 0) = "nist1-dc.glassey.com"
        servers(9, 1) = "216.200.93.8"
        servers(10, 0) = "nist1-ny.glassey.com"
        servers(10, 1) = "208.184.49.9"
        servers(11, 0) = "nist1-sj.glassey.com"
        servers(11, 1) = "207.126.98.204"
        servers(12, 0) = "nist1.aol-ca.truetime.com"
        servers(12, 1) = "207.200.81.113"
        servers(13, 0) = "nist1.aol-va.truetime.com"
        servers(13, 1) = "64.236.96.53"

        ' Stays at its default value when no server returns a usable reply.
        Dim newTime As Date = Nothing
        Dim dataBuffer(1023) As [Byte]
        dataBuffer.Initialize()
        ' Stops at the first server whose connect and receive both succeed; a failure on one
        ' server just moves to the next.
        For Each serversIndexPosition As Integer In serversIndex
            ' When the TimeServerAddress app setting is present it replaces the address for every
            ' attempt, so each pass dials the same configured address.
            Dim EndPoint = New Net.IPEndPoint(Net.IPAddress.Parse(If(System.Configuration.ConfigurationManager.AppSettings("TimeServerAddress"), servers(serversIndexPosition, 1))), 37) 'time protocol
            ' A stream socket, so this is a TCP connection; the time protocol server sends its
            ' reply and closes, which is why one Receive is enough.
            Dim sockClient = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.IP)

            Dim OK As Boolean = True
            Try
                sockClient.Connect(EndPoint)
                ' The byte count goes into the nSize field, so it keeps its value from any earlier
                ' call when no connection succeeds in this one.
                nSize = sockClient.Receive(dataBuffer)
                sockClient.Close()
            Catch ex As Exception
                sockClient.Close()
                OK = False
            End Try
            If OK Then 'Continue reading loop exit!
                Exit For
            End If
        Next
        ' The time protocol reply is exactly four bytes; any other length skips conversion.
        If (nSize = 4) Then
            Try
                ' BitConverter reads the bytes in machine order, and NetworkToHostOrder then swaps
                ' them from the big-endian network order.
                Dim secondsFromEpoch As Integer = BitConverter.ToInt32(dataBuffer, 0)
                secondsFromEpoch = Net.IPAddress.NetworkToHostOrder(secondsFromEpoch)
                ' Reinterprets the signed 32-bit value as unsigned through its hex text, e.g. -1
                ' becomes "FFFFFFFF" and then 4294967295, because seconds since 1900 exceed the
                ' signed range.
                Dim unsignedSecondsFromEpoch As UInteger = Convert.ToUInt64(secondsFromEpoch.ToString("X"), 16)
                ' The protocol counts seconds from the start of 1900, so that moment is the base
                ' that the seconds are added to.
                newTime = Date.Parse("1900-01-01 00:00:00")
                newTime = newTime.AddSeconds(CLng(unsignedSecondsFromEpoch))
            Catch ex As Exception
                GetNetworkTime()
            End Try
        End If
        ' The computed Date has unspecified kind, which ToLocalTime treats as UTC before shifting
        ' to the local zone.
        Return newTime.ToLocalTime()
    End Function


    ''' <summary>
    ''' Takes the fourth token, so "Lastname, Firstname M Jr" yields "Jr"; names with three tokens
    ''' or fewer give an empty string.
    ''' </summary>
    Public Function GetSuffixFromFullNameString(fullName As String, nameFormat As NameFormats) As String
        Dim suffix = String.Empty
        If Not fullName Is Nothing Then
            Dim names = fullName.Trim().Split(" ")
            If nameFormat = NameFormats.Normal Then
                If names.Length > 3 Then
                    suffix = names(3).TrimEnd(",").Trim()
                End If
            End If
        End If
        Return suffix
    End Function

    ''' <summary>
    ''' Uses the same fixed general key as DecryptString, so a value from this method can be read
    ''' back there; the control-character stripping happens only on the decrypt side.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Function EncryptString(stringToEncrypt As String) As String
        Dim encrypt As New Security
        Return encrypt.Encrypt(stringToEncrypt, encryption_key)
    End Function

    ''' <summary>
    ''' Builds the menu shortcuts a user may see by applying, in order, the office state filter, the
    ''' license check, display text resolution and the user's security authorization to every menu
    ''' item entity.
    ''' </summary>
    Public Function GetAvailableMenuItemsText(userID As Integer, serverName As String, databaseName As String) As List(Of MenuItemShortcut)
        Dim menuItemEntities = _utilitiesDal.Value.GetMenuItemEntities()
        Dim shortcuts = New List(Of MenuItemShortcut)

        ' Created once with the shared connection string and reused for every authorization check
        ' in the loop.
        Dim userDal = New UserDal(_connectionString)

        ' Read once before the loop and compared with each item's OfficeState.
        Dim currentOfficeState As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("office_state"))

        Dim availableToUser = True
        For Each item As MenuItemEntity In menuItemEntities
            availableToUser = True
            '** Make sure appropriate for the Office State
            If Not String.IsNullOrWhiteSpace(item.OfficeState) AndAlso Not currentOfficeState.Equals(item.OfficeState, StringComparison.OrdinalIgnoreCase) Then
                ' An item tied to a different office state is dropped; items with a blank
                ' OfficeState apply to every state.
                availableToUser = False
                Continue For
            End If

            '** Make sure item is licensed
            If Not String.IsNullOrWhiteSpace(item.ModuleKey) AndAlso item.ModuleKey.Length = 2 Then
                ' Only two-character module keys are license-checked; blank or other-length keys
                ' skip this test entirely, and each check reads the override key file again
                ' through IsLicensedFor.
                availableToUser = IsLicensedFor(item.ModuleKey, serverName, databaseName)
                If Not availableToUser Then
                    Continue For
                End If
            End If

            ' LookupDisplayText is a template resolved from options; if it resolves to blank, the
            ' plain DisplayText is used instead.
            Dim formatString = item.DisplayText
            If Not String.IsNullOrWhiteSpace(item.LookupDisplayText) Then
                formatString = _GetMenuItemDisplayText(item.LookupDisplayText)
                If String.IsNullOrWhiteSpace(formatString) Then
                    formatString = item.DisplayText
                End If
            End If

            ' Items without a security key are added without querying user permissions.
            If String.IsNullOrWhiteSpace(item.SecurityKey) Then
                shortcuts.Add(New MenuItemShortcut With {
                              .DisplayText = formatString,
                              .MenuItemID = CType(item.MenuItemID, MenuItems),
                              .MenuItemTypeID = CType(item.MenuItemTypeID, MenuItemTypes),
                              .SecurityKey = item.SecurityKey
                              })
                Continue For
            End If

            '** Make sure user has authority
            availableToUser = userDal.IsUserAuthorized(userID, item.SecurityKey)
            ' Items with a security key appear only when UserDal reports the user authorized for
            ' that key.
            If availableToUser Then
                shortcuts.Add(New MenuItemShortcut With {
                              .DisplayText = formatString,
                              .MenuItemID = CType(item.MenuItemID, MenuItems),
                              .MenuItemTypeID = CType(item.MenuItemTypeID, MenuItemTypes),
                              .SecurityKey = item.SecurityKey
                              })
            End If
        Next

        Return shortcuts
    End Function

    ''' <summary>
    ''' Reads the raw option value without decryption and treats "yes" or "true" in any case as True
    ''' and everything else as False.
    ''' </summary>
    Public Function GetBooleanOption(criteria As OptionCriteria) As Boolean
        Dim strValue = _optionsDal.Value.GetOptionValue(criteria)

        Dim result As Boolean

        ' The default applies only when the stored value is blank and the criteria carry a
        ' DefaultBooleanValue; otherwise a blank value gives False.
        If String.IsNullOrWhiteSpace(strValue) AndAlso criteria.DefaultBooleanValue.HasValue Then
            result = criteria.DefaultBooleanValue.Value
        Else
            result = String.Equals(strValue, "yes", StringComparison.OrdinalIgnoreCase) OrElse strValue.Equals("true", StringComparison.OrdinalIgnoreCase)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Order matters: the stored value is decrypted first, so the blank test below sees plaintext,
    ''' and a blank value with a default is saved back so later reads find it stored.
    ''' </summary>
    Public Function GetOption(criteria As OptionCriteria) As String
        Dim stringValue As String = _optionsDal.Value.GetOptionValue(criteria)

        ' IsDefined with a string tests the key against the enum's member names, case-sensitively,
        ' so only keys spelled exactly like an EncryptedOptions member are decrypted.
        If [Enum].IsDefined(GetType(EncryptedOptions), criteria.OptionKey) Then
            stringValue = _DecryptString(stringValue, criteria)
        End If

        ' A string default takes priority over an integer default when both are set.
        If String.IsNullOrWhiteSpace(stringValue) AndAlso Not String.IsNullOrWhiteSpace(criteria.DefaultStringValue) Then
            stringValue = criteria.DefaultStringValue
            criteria.OptionValue = stringValue
            ' SetOption encrypts the default again when the key is an encrypted option, so the
            ' stored form matches what _DecryptString expects.
            SetOption(criteria)
        ElseIf String.IsNullOrWhiteSpace(stringValue) AndAlso criteria.DefaultIntegerValue.HasValue Then
            ' The integer default becomes its string form, e.g. 5 becomes "5", and that text is
            ' both stored and returned.
            stringValue = criteria.DefaultIntegerValue.Value
            criteria.OptionValue = stringValue
            SetOption(criteria)
        End If

        Return stringValue
    End Function

    ''' <summary>
    ''' Returns how many whole days remain until the date stored in the override key file, or 0 when
    ''' the file is missing, empty, not a date or already past.
    ''' </summary>
    Public Function GetOverrideDaysRemaining() As Integer
        Dim encrypt As New Security

        Dim daysLeft As Integer = 0

        ' The file is read from the user's Personal folder, so each Windows user has their own
        ' override file.
        Dim keyLocation As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\CSAKey.dpl"
        Dim sr As StreamReader
        Dim key As String
        Dim expirationDate As Date
        If System.IO.File.Exists(keyLocation) = True Then
            'key is there
            sr = New StreamReader(keyLocation)
            key = sr.ReadToEnd
            sr.Close()
            sr.Dispose()

            If key.Length > 0 Then
                ' The file content is decrypted with a key separate from the option and general
                ' keys.
                key = encrypt.Decrypt(key, "OVERRIDE_KEY_PLACEHOLDER")
                ' Content that does not decrypt to something IsDate accepts leaves daysLeft at 0.
                If IsDate(key) Then
                    '** read in expiration date
                    expirationDate = DateValue(key)
                    '** compare it to current date
                    daysLeft = DateDiff(DateInterval.Day, Today, expirationDate)
                End If
            End If
        End If
        ' An expiration ten days ahead gives 10, while one three days past gives -3 and is clamped
        ' to 0.
        If daysLeft < 0 Then
            daysLeft = 0
        End If
        Return daysLeft
    End Function
    ''' <summary>
    ''' Collects the UpdateDescriptions of every pending migration by mapping each migration ID to a
    ''' migration class name and reading that property through reflection.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Framework)>
    Public Function GetPendingDBUpdatesList() As List(Of DBUpdate)
        Dim configuration As New Configuration()
        Dim retVal As New List(Of DBUpdate)

        configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
        Dim migrator As DbMigrator = New DbMigrator(configuration)

        ' Pending means defined in the migrations assembly but not yet recorded as applied in the
        ' target database.
        Dim migrations As IEnumerable(Of String) = migrator.GetPendingMigrations()
        For Each item As String In migrations
            Dim migrationToCall As String
            ' The ID is the timestamp, an underscore, then the migration name; the substring keeps
            ' the underscore, so "201903070004529_2019_2_6_1" maps to
            ' DocuProDataAccess.Migrations._2019_2_6_1.
            Dim position = item.IndexOf("_")
            migrationToCall = String.Format("DocuProDataAccess.Migrations.{0}", item.Substring(position, (item.Length - position)))
            ' For names containing "initial" every underscore is removed, so the class name
            ' carries no underscore at all.
            If migrationToCall.ToLower().Contains("initial") Then
                migrationToCall = migrationToCall.Replace("_", String.Empty)
            End If
            ' Loaded by partial name each time through the loop; a name that does not resolve to a
            ' type is skipped rather than failing.
            Dim assembly = System.Reflection.Assembly.LoadWithPartialName("DocuproDataAccess")
            Dim migrationType As Type
            migrationType = assembly.[GetType](migrationToCall)
            If migrationType IsNot Nothing Then
                Dim migration = Activator.CreateInstance(assembly.[GetType](migrationToCall))
                ' Migrations lacking an UpdateDescriptions property contribute nothing, so the
                ' list can be shorter than the pending count.
                Dim descriptionProperty = migration.[GetType]().GetProperty("UpdateDescriptions")

                If descriptionProperty IsNot Nothing Then
                    ' AddRange relies on the property value being a collection of DBUpdate items.
                    retVal.AddRange(descriptionProperty.GetValue(migration, Nothing))
                End If
            End If
        Next
        Return retVal
    End Function
    ''' <summary>
    ''' Uses the same pending-migration list as GetPendingDBUpdatesList but returns only its count.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Framework)>
    Public Function GetPendingMigrationsCount() As Integer
        Dim configuration As New Configuration()
        configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
        Dim migrator As New DbMigrator(configuration)
        Dim migrations As IEnumerable(Of String) = migrator.GetPendingMigrations()
        Return migrations.Count
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetNumberOfMigrationsRan() As Integer
        Return _utilitiesDal.Value.GetNumberOfMigrationsRan()
    End Function

    ''' <summary>
    ''' Reads the raw value with no decryption or defaults; a value that IsNumeric rejects, or a
    ''' blank one, returns 0.
    ''' </summary>
    Public Function GetNumericOption(optionKey As String) As Double
        Dim retVal As Double
        Dim criteria As New OptionCriteria
        criteria.OptionKey = optionKey
        Dim strValue = _optionsDal.Value.GetOptionValue(criteria)
        If IsNumeric(strValue) Then
            retVal = CDbl(strValue)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Turns an ascending page list into a compact string; for example 1, 2, 3, 5 gives "1-3, 5".
    ''' </summary>
    Public Function GetPageRangeDisplayString(pages As List(Of Integer)) As String

        Dim result As String = String.Empty
        ' Starting at -1 means the first page is treated as the start of a new group unless it is
        ' 0.
        Dim previous As Integer = -1
        Dim inRange As Boolean
        For Each page As Integer In pages
            ' A page exactly one above the previous extends the current run; the run's end is
            ' written only when the run breaks or the list ends.
            If page = previous + 1 Then
                inRange = True
            Else
                ' Closing a run writes "-" and the run's last page, then starts the next group
                ' with ", " and the new page.
                If inRange Then
                    result = result + "-" + CStr(previous)
                    inRange = False
                    result = result + ", " + CStr(page)
                Else
                    result = result + ", " + CStr(page)
                End If
            End If
            previous = page
        Next

        ' Closes a run still open when the list ends, e.g. 4, 5, 6 becomes ", 4-6".
        If inRange Then result = result + "-" + CStr(previous)
        ' Every group is written with a leading ", ", so the first two characters are removed; an
        ' empty list returns an empty string.
        If result IsNot Nothing AndAlso result.StartsWith(", ") Then
            result = result.Substring(2)
        End If

        Return result
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetServerDateAndTime() As Date
        Return _utilitiesDal.Value.GetServerDateAndTime()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetStateEntity(stateCriteria As StateCriteria) As StateEntity
        Return _utilitiesDal.Value.GetStateEntity(stateCriteria)
    End Function
    ''' <summary>
    ''' The blank entry is inserted at the top with ID 0 so a "no state" choice appears first.
    ''' </summary>
    Public Function GetStatesForSelection(includeBlankEntry As Boolean) As List(Of StandardComboBoxItem)
        Dim result = _utilitiesDal.Value.GetStatesForSelection()

        If includeBlankEntry Then
            result.Insert(0, New StandardComboBoxItem(0, String.Empty))
        End If

        Return result
    End Function

    ''' <summary>
    ''' The blank entry has ID 0 and empty abbreviation and name, matching the shape of the real
    ''' entries.
    ''' </summary>
    Public Function GetStatesForSelection_AbbreviationAndName(includeBlankEntry As Boolean) As List(Of StateDropDownItem)
        Dim result = _utilitiesDal.Value.GetStatesForSelection_AbbreviationAndName()

        If includeBlankEntry Then
            result.Insert(0, New StateDropDownItem With {.StateId = 0, .Abbreviation = String.Empty, .Name = String.Empty})
        End If

        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetWorkstationNames() As List(Of String)
        Return _utilitiesDal.Value.GetWorkstationNames()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetSystemUserId() As Integer
        Return _utilitiesDal.Value.GetSystemUserId()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetZipCodeEntity(zipCode As String) As ZipCodeEntity
        Return _utilitiesDal.Value.GetZipCodeEntity(zipCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetZipCodes() As List(Of ZipCodeEntity)
        Return _utilitiesDal.Value.GetZipCodes()
    End Function

    ''' <summary>
    ''' Returns the MD5 digest as 32 lowercase hex characters, or an empty string for null or empty
    ''' input.
    ''' </summary>
    Public Function Hash(textToEncrypt As String) As String
        If Not String.IsNullOrEmpty(textToEncrypt) Then
            '** Used this class to encrypt text to be displayed.
            '** MD5CryptoServiceProvider class encrpts in binary so need to change display format to HEX (x2) 
            Dim sBuilder As New StringBuilder()
            ' Encoding.Default is the system ANSI code page, so text with non-ASCII characters can
            ' hash differently on machines with different code pages.
            Dim md5Hasher As New MD5CryptoServiceProvider()
            '** Convert the input string to a byte array and compute the hash.
            Dim data As Byte() = md5Hasher.ComputeHash(Encoding.[Default].GetBytes(textToEncrypt))
            '** Loop through each byte of the hashed data and format each one as 
            '** a hexadecimal string.
            For Each Bytes As Byte In data
                ' The "x2" format pads each byte to two digits, e.g. byte 10 becomes "0a", which
                ' keeps the output length fixed.
                sBuilder.Append(Bytes.ToString("x2"))
            Next
            '** Return the hexadecimal string.
            Return sBuilder.ToString()
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Parses text like "3-5,2" into a sorted list of distinct pages; ranges are clipped to 1
    ''' through maxPages, while single pages are kept even when above maxPages.
    ''' </summary>
    Public Function InterpretPageRange(printRange As String, maxPages As Integer) As List(Of Integer)
        Dim pages As New List(Of Integer)

        Dim page As Integer

        Dim pos As Integer

        ' Commas separate the entries; Val reads leading digits and ignores surrounding spaces, so
        ' " 7 " counts as 7.
        For Each item As String In printRange.Split(",")
            Dim firstPage As String = String.Empty
            Dim lastPage As String = String.Empty
            If item.Contains("-") Then
                pos = item.IndexOf("-", StringComparison.Ordinal)
                ' A leading dash ("-4") leaves firstPage empty, which then counts as page 1,
                ' giving pages 1 to 4.
                If pos > 0 Then firstPage = item.Substring(0, pos)
                ' A trailing dash ("9-") leaves lastPage empty, which Val reads as 0, so that
                ' range adds nothing.
                If pos < item.Length - 1 Then lastPage = item.Substring(pos + 1)

                ' A start below 1 is raised to 1, so "0-3" gives 1, 2, 3.
                If Val(firstPage) < 1 Then
                    firstPage = 1
                End If
                ' An end above maxPages is lowered to it, so "5-99" with maxPages 7 gives 5, 6, 7.
                If Val(lastPage) > maxPages Then
                    lastPage = maxPages
                End If
                ' A reversed range such as "5-3" adds no pages.
                If Val(firstPage) <= Val(lastPage) Then
                    '** Add page range to the list
                    For ctr As Integer = CType(Val(firstPage), Integer) To CType(Val(lastPage), Integer)
                        ' Contains keeps each page once even when ranges overlap, e.g. "1-3,2-4"
                        ' gives 1, 2, 3, 4.
                        If Not pages.Contains(ctr) Then
                            pages.Add(ctr)
                        End If
                    Next
                End If
            Else
                ' Non-numeric text reads as 0, and the check below drops it.
                page = CType(Val(item), Integer)
                ' A single page is not compared with maxPages;
                ' ParsePrintRangeStringIntoPagesToPrint filters those out later.
                If page > 0 Then
                    '** Value is not already in the Collection
                    If Not pages.Contains(page) Then
                        pages.Add(page)
                    End If
                End If
            End If
        Next

        '** Create List sorted by page number
        pages.Sort()
        ' Sorting means entry order does not matter, so "9,2" returns 2, 9.
        Return pages
    End Function


    ''' <summary>
    ''' Reads the override days from the local key file and passes them to the DAL, which returns
    ''' the license days left for the module; any positive count means licensed.
    ''' </summary>
    Public Function IsLicensedFor(moduleKey As String, server As String, database As String) As Boolean
        Dim daysLeft As Integer = GetOverrideDaysRemaining()
        Dim retVal = _utilitiesDal.Value.GetLicenseDaysRemaining(moduleKey, daysLeft, server, database) > 0
        Return retVal
    End Function

    ''' <summary>
    ''' Combines InterpretPageRange with the same run-compression as GetPageRangeDisplayString, but
    ''' also drops pages above maxPages and returns both the kept pages and their display text.
    ''' </summary>
    Public Function ParsePrintRangeStringIntoPagesToPrint(printRange As String, maxPages As Integer) As ParsePrintRangeResults

        Dim results As New ParsePrintRangeResults
        ' Ranges are already clipped to maxPages here, but single pages above it are not, which is
        ' what the checks below handle.
        Dim pagesToPrint = InterpretPageRange(printRange, maxPages)
        Dim displayString = String.Empty

        Dim previous As Integer = -1
        Dim inRange As Boolean

        results.PagesToPrint = New List(Of Integer)

        ' A lone out-of-range page, e.g. "12" with maxPages 10, returns an empty list and empty
        ' display string straight away.
        If pagesToPrint.Count = 1 AndAlso pagesToPrint(0) > maxPages Then
            results.DisplayString = String.Empty
            Return results
        End If

        For Each page In pagesToPrint
            ' Pages above maxPages are skipped without updating previous, so they neither close
            ' nor extend a run.
            If page > maxPages Then Continue For

            If page = previous + 1 Then
                inRange = True
            Else
                If inRange Then
                    displayString = displayString & "-" & CStr(previous)
                    inRange = False
                    displayString = displayString & ", " & CStr(page)
                Else
                    displayString = displayString & ", " & CStr(page)
                End If
            End If
            ' Only pages that pass the maxPages test are added, so PagesToPrint and the display
            ' text always describe the same pages.
            results.PagesToPrint.Add(page)
            previous = page
        Next
        If inRange Then
            ' Closes a run still open at the end, capping the shown end at maxPages.
            displayString = displayString & "-" & CStr(If(previous <= maxPages, previous, maxPages))
        End If
        ' TrimStart removes only the comma, leaving a leading space that the Trim below removes,
        ' so ", 1-3, 5" becomes "1-3, 5".
        If displayString IsNot Nothing AndAlso displayString.StartsWith(", ") Then
            displayString = displayString.TrimStart(",")
        End If
        results.DisplayString = displayString.TrimStart(String.Empty).Trim()

        Return results
    End Function

    ''' <summary>
    ''' Applies every pending migration to the database named by the stored connection string.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub PerformDatabaseMigrations()
        Dim configuration As New Configuration()
        configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
        Dim migrator As DbMigrator = New DbMigrator(configuration)
        migrator.Update()
    End Sub

    ''' <summary>
    ''' Writes an option as an update when a row already exists and as an insert otherwise, filling
    ''' in a default for a blank value and encrypting it when the key is an EncryptedOptions member.
    ''' </summary>
    Public Sub SetOption(criteria As OptionCriteria)
        ' Existence is checked before OptionValue is changed below.
        Dim optionExists = _optionsDal.Value.DoesOptionExist(criteria)
        ' The default fills only a blank value, and a string default wins over an integer one; an
        ' explicitly supplied value is never replaced.
        If String.IsNullOrWhiteSpace(criteria.OptionValue) AndAlso Not String.IsNullOrWhiteSpace(criteria.DefaultStringValue) Then
            criteria.OptionValue = criteria.DefaultStringValue
        ElseIf String.IsNullOrWhiteSpace(criteria.OptionValue) AndAlso criteria.DefaultIntegerValue.HasValue Then
            criteria.OptionValue = criteria.DefaultIntegerValue.Value
        End If
        ' Encryption runs last, so a default just filled in is also stored encrypted.
        If [Enum].IsDefined(GetType(EncryptedOptions), criteria.OptionKey) Then
            criteria.OptionValue = _EncryptString(criteria.OptionValue)
        End If
        ' Both DAL calls receive the same criteria object, now carrying the possibly defaulted and
        ' encrypted value.
        If optionExists Then
            _optionsDal.Value.SetOption(criteria)
        Else
            _optionsDal.Value.AddOption(criteria)
        End If
    End Sub

    ''' <summary>
    ''' Reads the audit option as a boolean and passes it to the DAL, which creates or drops the
    ''' audit trigger on the Options table accordingly.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub SetAuditingTriggers()
        '** Get turn auditing one or zero
        Dim auditTrigger = GetBooleanOption(New OptionCriteria("audit_trigger_options"))

        '** Create or Drop audit table Trigger
        _utilitiesDal.Value.SetAuditingTrigger("Options", auditTrigger)

    End Sub

    ''' <summary>
    ''' Uses Windows integrated security only, so the result reflects whether the current Windows
    ''' account can open the given server and database.
    ''' </summary>
    Public Function TestDatabaseConnection(server As String, database As String) As Boolean
        Dim worked As Boolean
        Dim builder As New SqlClient.SqlConnectionStringBuilder
        builder.DataSource = server
        builder.IntegratedSecurity = True
        builder.InitialCatalog = database

        ' Any exception from Open, such as an unknown server or denied login, yields False instead
        ' of propagating, and Using disposes the connection either way.
        Using conn As New SqlClient.SqlConnection(builder.ConnectionString)
            Try
                conn.Open()
                worked = True
            Catch ex As Exception
                worked = False
            End Try
        End Using
        Return worked
    End Function

    ''' <summary>
    ''' Builds a SQL Server connection string for the given server and database.
    ''' </summary>
    Public Function CreateConnectionString(server As String, database As String, useIntegratedSecurity As Boolean, Optional username As String = "", Optional password As String = "") As String
        Dim builder As New SqlClient.SqlConnectionStringBuilder
        builder.DataSource = server
        builder.IntegratedSecurity = useIntegratedSecurity
        builder.InitialCatalog = database
        ' A user name and password are written only when integrated security is off and both are
        ' non-blank; otherwise the string carries no credentials.
        If useIntegratedSecurity = False AndAlso Not String.IsNullOrWhiteSpace(username) AndAlso Not String.IsNullOrWhiteSpace(password) Then
            builder.UserID = username
            builder.Password = password
        End If

        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Migrates the database to the named migration, which the migrator reaches by applying or
    ''' reverting migrations as needed.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub UpdateDatabase(targetMigration As String)
        Dim configuration As New Configuration()
        configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
        Dim migrator As DbMigrator = New DbMigrator(configuration)
        migrator.Update(targetMigration)
    End Sub
    ''' <summary>
    ''' Keeps a single server info record: updates it if one exists, otherwise adds it, after
    ''' filling in the SQL Server version from the database when the caller left it blank.
    ''' </summary>
    Public Sub UpdateDocuProServerInfo(args As DPServerInfoArgs)
        If String.IsNullOrWhiteSpace(args.SQLServerVersion) Then
            args.SQLServerVersion = _utilitiesDal.Value.GetSqlServerVersionInfo()
        End If
        If _utilitiesDal.Value.DoesServerInfoRecordExists() Then
            _utilitiesDal.Value.UpdateDocuProServerInfo(args)
        Else
            _utilitiesDal.Value.AddDocuProServerInfo(args)
        End If
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub UpdateExportProfileLastExportDateTime(profileId As Integer, dateTime As Date)
        _utilitiesDal.Value.UpdateExportProfileLastExportDateTime(profileId, dateTime)
    End Sub

    ''' <summary>
    ''' Gathers a snapshot of this machine's hardware, OS and runtime details and saves it as the
    ''' record for the current Windows user and machine name.
    ''' </summary>
    Public Sub UpdateWorkstationDetails(docuProVersion As String)
        Dim args As New UpdateWorkstationDetailsArgs()
        args.CPU = _GetCPUInformation()
        args.DocuProVersion = docuProVersion
        ' Stored as the text "True" or "False"; this pings an outside host, so it can take a while
        ' without a network.
        args.IsInternetConnected = _IsInternetConnected().ToString()
        ' Total physical memory in bytes divided by 1024 squared and rounded; 8589934592 bytes
        ' gives 8192, shown as "8,192 MB" with the culture's group separator.
        args.Memory = String.Format("{0} MB", Math.Round(My.Computer.Info.TotalPhysicalMemory / (1024 * 1024)).ToString("N0"))

        ' Trim removes the trailing space left when the service pack string is empty.
        args.OperatingSystem = $"{My.Computer.Info.OSFullName.ToString()} {Environment.OSVersion.ServicePack.ToString()}".Trim()

        args.WindowsUser = Environment.UserName
        args.WorkstationName = Environment.MachineName
        args.CPUArchitechture = If(Environment.Is64BitOperatingSystem, "x64", "x86")
        args.Domain = Environment.UserDomainName
        args.ComputerDescription = _GetComputerDescription()
        args.ScreenResolution = _GetScreenResolution()
        args.MaxDotNetVersion = _GetMaxDotNetVersion()
        args.ShellVersion = _GetShellVersion()

        ' The record is keyed by Windows user and machine name, so two users on one machine get
        ' separate records.
        If _utilitiesDal.Value.DoesWorkstationInformationRecordExist(args.WindowsUser, args.WorkstationName) Then
            _utilitiesDal.Value.UpdateWorkstationDetails(args)
        Else
            _utilitiesDal.Value.AddWorkstationDetails(args)
        End If
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Sub RebuildDatabaseIndexes()
        _utilitiesDal.Value.RebuildDatabaseIndexes()
    End Sub

    ''' <summary>
    ''' Resets saved window positions to 50 for every workstation-scoped window key and for eight
    ''' per-user grid and news feed location keys.
    ''' </summary>
    Public Sub ResetFormPositions(userID As Long, workstation As String)
        Dim optionKeys() As FieldInfo
        Dim windowSettings = GetType(WorkStationWindowSettingsKeys)
        ' Public static fields, including those inherited (FlattenHierarchy), are read as option
        ' key names; each field's value, not its name, becomes the key.
        optionKeys = windowSettings.GetFields(System.Reflection.BindingFlags.Public Or
                    System.Reflection.BindingFlags.Static Or
                    System.Reflection.BindingFlags.FlattenHierarchy)

        ' GetValue(Nothing) works because the fields are static; each value is turned into text to
        ' form the key.
        For Each key In optionKeys.Select(Function(fieldInfo) fieldInfo.GetValue(Nothing))
            SetOption(New OptionCriteria With
                {
                        .OptionKey = key.ToString(),
                        .WorkstationName = workstation,
                        .OptionValue = "50"
                        })
        Next

        ' These keys are scoped to the user ID rather than the workstation, and going through
        ' SetOption updates rows that exist and adds the rest.
        Dim tempCriteria As New OptionCriteria
        tempCriteria.OptionKey = "customer_grid_location_x"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "customer_grid_location_y"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "fullcommunitynewsfeed_location_x"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "fullcommunitynewsfeed_location_y"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "titleEdit_grid_location_x"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "titleEdit_grid_location_y"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "instrument_grid_location_x"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

        tempCriteria = New OptionCriteria
        tempCriteria.OptionKey = "instrument_grid_location_y"
        tempCriteria.UserId = userID
        tempCriteria.OptionValue = "50"
        SetOption(tempCriteria)

    End Sub
    ''' <summary>
    ''' Writes the zoom under the same three keys GetDefaultZoom reads, scoped to the given machine
    ''' name; other zoom types write nothing.
    ''' </summary>
    Public Sub SaveDefaultZoom(zoomType As DefaultZoomTypes, machineName As String, defaultZoom As String)
        Select Case zoomType
            Case DefaultZoomTypes.Normal
                SetOption(New OptionCriteria("default_zoom") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
            Case DefaultZoomTypes.Bwb
                SetOption(New OptionCriteria("default_zoom_bv") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
            Case DefaultZoomTypes.Color
                SetOption(New OptionCriteria("default_zoom_hi") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
        End Select

    End Sub
    ''' <summary>
    ''' A ZipCodeId of 0 marks a new record; neither branch runs ValidateZipCodes, unlike AddZipCode
    ''' and EditZipCode.
    ''' </summary>
    Public Sub SaveZipCode(zipCode As ZipCodeEntity)
        If zipCode.ZipCodeId = 0 Then
            '** Add
            _utilitiesDal.Value.AddZipCode(zipCode)
        Else
            '** Edit
            _utilitiesDal.Value.UpdateZipCode(zipCode)
        End If
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NoLogic)>
    Public Function GetRegistrarOnDate(targetDate As Date?) As String
        Return _utilitiesDal.Value.GetRegistrarOnDate(targetDate)
    End Function
    ''' <summary>
    ''' Collects every problem rather than stopping at the first, so a record missing both city and
    ''' state that also duplicates a code yields three items.
    ''' </summary>
    Public Function ValidateZipCodes(zipCode As ZipCodeEntity, isEdit As Boolean) As List(Of ValidationItem)

        Dim valItems = New List(Of ValidationItem)
        If String.IsNullOrWhiteSpace(zipCode.City) Then
            valItems.Add(New ValidationItem("Zip code must have a City.", ErrorSeverity.UserError, 0))
        End If
        If String.IsNullOrWhiteSpace(zipCode.State) Then
            valItems.Add(New ValidationItem("Zip code must have a State.", ErrorSeverity.UserError, 0))
        End If
        ' -1 is the exclusion value for new records; edits exclude their own ID so the record does
        ' not match itself.
        Dim codeToExclude = If(isEdit, zipCode.ZipCodeId, -1)
        If _utilitiesDal.Value.IsZipCodeInUse(zipCode, codeToExclude) Then
            valItems.Add(New ValidationItem("Code is already in use.", ErrorSeverity.UserError, 0))
        End If

        Return valItems
    End Function

    '-------------------------------------------------------------------------------
    '** PRIVATE METHODS
    '-------------------------------------------------------------------------------
    Private Function _EncryptString(inValue As String) As String
        ' Blank input is returned unchanged, which lets blank options stay blank in storage.
        Dim retVal As String = inValue
        If Not String.IsNullOrWhiteSpace(inValue) Then
            '** Build bytes array from the input secret.
            Dim secretBytes = Encoding.UTF8.GetBytes(inValue)

            ' Wrapping the UTF-8 bytes in Base64 before encrypting is what lets _DecryptString
            ' tell this format from older plain encrypted values: only this format decrypts to
            ' valid Base64.
            Dim utfString = Convert.ToBase64String(secretBytes)
            Dim encrypt As New Security

            ' Uses the option key, which is the first key _DecryptString tries.
            retVal = encrypt.Encrypt(utfString, "OPTION_KEY_PLACEHOLDER")
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads an encrypted option value by trying three keys in turn and, whenever the value was not
    ''' already in the current format, rewrites it in storage through _EncryptString so later reads
    ''' take the first path.
    ''' </summary>
    Private Function _DecryptString(inValue As String, criteria As OptionCriteria) As String
        Dim retVal As String = inValue
        If Not String.IsNullOrWhiteSpace(inValue) Then
            Dim utfString As String
            Dim decrypt As New Security
            Try
                ' The first attempt uses the option key, matching values written by
                ' _EncryptString.
                utfString = decrypt.Decrypt(inValue, "OPTION_KEY_PLACEHOLDER")
                ' Null characters left by decryption are removed before the Base64 check, since
                ' they would make the text invalid Base64.
                utfString = utfString.Replace(Convert.ToChar(0), "")
                Try
                    ' Valid Base64 means the current format, so the decoded UTF-8 text is the
                    ' plaintext and nothing is rewritten.
                    Dim data = Convert.FromBase64String(utfString)

                    retVal = Encoding.UTF8.GetString(data)
                Catch formatEx As FormatException
                    'Not encoded
                    retVal = utfString
                    ' Decryption worked but the text was not Base64, so it is treated as plaintext
                    ' and stored again in the current format; this calls the DAL directly, which
                    ' avoids SetOption's defaulting and a second encryption step.
                    criteria.OptionValue = _EncryptString(retVal)
                    _optionsDal.Value.SetOption(criteria)
                End Try
            Catch cryptEx As System.Security.Cryptography.CryptographicException
                ' A failure with the option key falls back to the general encryption key.
                Try
                    ' If this succeeds, the value is always rewritten under the option key,
                    ' whether or not it held Base64.
                    utfString = decrypt.Decrypt(inValue, encryption_key)
                    utfString = utfString.Replace(Convert.ToChar(0), "")
                    Try
                        Dim data = Convert.FromBase64String(utfString)

                        retVal = Encoding.UTF8.GetString(data)
                    Catch formatEx As FormatException
                        'Not encoded
                        retVal = utfString
                    End Try
                    criteria.OptionValue = _EncryptString(retVal)
                    _optionsDal.Value.SetOption(criteria)
                Catch cryptEx2 As System.Security.Cryptography.CryptographicException
                    Try
                        ' A third key is tried when both earlier keys fail.
                        utfString = decrypt.Decrypt(inValue, "")
                        utfString = utfString.Replace(Convert.ToChar(0), "")
                        Try
                            Dim data = Convert.FromBase64String(utfString)

                            retVal = Encoding.UTF8.GetString(data)
                        Catch formatEx As FormatException
                            'Not encoded
                            retVal = utfString
                        End Try
                        ' As in the previous fallback, success rewrites the value in the current
                        ' format.
                        criteria.OptionValue = _EncryptString(retVal)
                        _optionsDal.Value.SetOption(criteria)
                    Catch cryptEx3 As System.Security.Cryptography.CryptographicException
                        ' When every key fails, the stored text is taken as plaintext: it is
                        ' stored encrypted, and the original text is returned unchanged because
                        ' retVal was never replaced.
                        criteria.OptionValue = _EncryptString(inValue)
                        _optionsDal.Value.SetOption(criteria)
                    End Try
                End Try
            End Try
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reads the computer description from the server service parameters in the registry; a missing
    ''' value gives an empty string and any error gives "Unable to obtain".
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Os)>
    Private Function _GetComputerDescription() As String
        Dim result As String = String.Empty
        Try
            Dim keyPath As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\lanmanserver\parameters"
            Dim key As Object = Registry.GetValue(keyPath, "srvcomment", Nothing)
            If Not key Is Nothing Then
                ' A value that is not a string makes DirectCast throw, which the catch turns into
                ' "Unable to obtain".
                result = DirectCast(key, String)
            End If
        Catch ex As Exception
            result = "Unable to obtain"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Lists every processor WMI reports as "Name - MaxClockSpeed", separated by commas.
    ''' </summary>
    Private Function _GetCPUInformation() As String
        Dim result As String = String.Empty
        Dim searcher = New ManagementObjectSearcher("Select * from Win32_Processor")
        Dim resultCollection As ManagementObjectCollection = searcher.Get()
        For Each processorObject As ManagementObject In resultCollection
            result += $"{processorObject("Name")} - {processorObject("MaxClockSpeed")}, "
        Next
        ' Trim removes the final space and TrimEnd the final comma, so two entries give "A - 3000,
        ' B - 3000".
        Return result.Trim().TrimEnd(",")
    End Function

    ''' <summary>
    ''' Reads the Release value under the v4 Full key and turns it into a version label; a missing
    ''' key or value gives an empty string.
    ''' </summary>
    Private Function _Get45PlusFromRegistry() As String
        Dim result As String = String.Empty

        ' Opens the 32-bit view of the registry.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")

            If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                result = _GetDotNetVersionFromRelease(CInt(ndpKey.GetValue("Release")))
            End If

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Maps a Release number to the highest version whose threshold it reaches; 461808 gives
    ''' "4.7.2", anything higher gives "&gt; 4.7.2", and values below every threshold give an empty
    ''' string.
    ''' </summary>
    Private Function _GetDotNetVersionFromRelease(releaseKey As Integer) As String
        Dim result As String = String.Empty
        ' Checking the version using >= will enable forward compatibility.
        If releaseKey > 461808 Then
            result = "> 4.7.2"
        ElseIf releaseKey = 461808 Then
            result = "4.7.2"
        ElseIf releaseKey >= 461308 Then
            result = "4.7.1"
        ElseIf releaseKey >= 460798 Then
            result = "4.7"
        ElseIf releaseKey >= 394802 Then
            result = "4.6.2"
        ElseIf releaseKey >= 394254 Then
            result = "4.6.1"
        ElseIf releaseKey >= 393295 Then
            result = "4.6"
        ElseIf releaseKey >= 379893 Then
            result = "4.5.2"
        ElseIf releaseKey >= 378675 Then
            result = "4.5.1"
        ElseIf releaseKey >= 378389 Then
            result = "4.5"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Prefers the 4.5-or-later label and falls back to the older registry layout only when that
    ''' label is blank.
    ''' </summary>
    Private Function _GetMaxDotNetVersion() As String
        Dim result As String = _Get45PlusFromRegistry()
        If String.IsNullOrWhiteSpace(result) Then
            result = _GetUpTo4FromRegistry()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Walks every NDP subkey starting with "v" and keeps the Version text found, so the last such
    ''' key that yields a value determines the result.
    ''' </summary>
    Private Function _GetUpTo4FromRegistry() As String
        Dim result As String = String.Empty

        Using ndpKey As RegistryKey = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "").OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
            ' The loop assumes the NDP key exists; OpenSubKey returns Nothing when it does not.
            Dim versionNames As String() = ndpKey.GetSubKeyNames()
            For Each versionName As String In versionNames

                If versionName.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then

                    Dim versionKey As RegistryKey = ndpKey.OpenSubKey(versionName)
                    result = versionKey.GetValue("Version", "")
                    Dim sp As String = versionKey.GetValue("SP", "").ToString()
                    Dim install As String = versionKey.GetValue("Install", "").ToString()

                    ' A Version value on the version key itself ends work for that key, leaving
                    ' result set for the next iteration to overwrite or keep.
                    If Not String.IsNullOrWhiteSpace(result) Then

                        Continue For
                    End If
                    ' When the version key has no Version value, its subkeys are read, and each
                    ' one overwrites result, so the last subkey's Version wins even when it is
                    ' empty.
                    Dim subKeyNames As String() = versionKey.GetSubKeyNames()
                    For Each subKeyName As String In subKeyNames
                        Dim subKey As RegistryKey = versionKey.OpenSubKey(subKeyName)
                        result = subKey.GetValue("Version", "")
                        If result <> "" Then
                            sp = subKey.GetValue("SP", "").ToString()
                        End If
                        install = subKey.GetValue("Install", "").ToString()
                    Next
                End If
            Next
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Expands a template such as "Open {some_key}" by replacing each braced word with that
    ''' option's value; if any braced word resolves to blank, the whole result is empty so the
    ''' caller falls back to the item's plain text.
    ''' </summary>
    Private Function _GetMenuItemDisplayText(formatString As String) As String
        ' Splitting on spaces means a placeholder must be its own word; text touching the braces
        ' stays part of the option key.
        Dim values As String() = formatString.Split(" ")
        Dim result As String = String.Empty
        Dim replacementString As String = String.Empty
        Dim replacementValue As String = String.Empty

        For Each value As String In values
            If value.Contains("{") Then
                ' Removing the braces gives the option key, e.g. "{some_key}" gives "some_key".
                replacementString = value.Replace("{", String.Empty).Replace("}", String.Empty)
                replacementValue = _optionsDal.Value.GetOptionValue(New OptionCriteria(replacementString))

                ' For this one key a numeric value is an instrument ID, replaced with that
                ' instrument's name in proper case.
                If IsNumeric(replacementValue) AndAlso replacementString.Equals("pay_order_inst", StringComparison.OrdinalIgnoreCase) Then
                    Dim instrumentDal As New InstrumentDal(_connectionString)
                    Dim instrument As InstrumentEntity = instrumentDal.GetInstrumentEntity(CInt(replacementValue), False)
                    replacementValue = StrConv(instrument.Name, VbStrConv.ProperCase)
                End If

                ' A blank replacement empties the result immediately rather than leaving a gap in
                ' the text.
                If String.IsNullOrWhiteSpace(replacementValue) Then
                    result = String.Empty
                    Return result
                Else
                    result = $"{result} {replacementValue}"
                End If
            Else
                result = $"{result} {value}"
            End If
        Next

        Return result.Trim()
    End Function

    ''' <summary>
    ''' Returns the file version of the shell executable beside the running application's base
    ''' directory, or an empty string when the file is absent.
    ''' </summary>
    Private Function _GetShellVersion() As String
        Dim version As String = String.Empty
        Dim shellPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocuProShell.exe")

        If File.Exists(shellPath) Then
            Dim myFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(shellPath)
            version = myFileVersionInfo.FileVersion
        End If

        Return version
    End Function

    ''' <summary>
    ''' Describes every screen as "device - widthxheight; ", or returns "Unable to obtain" if
    ''' enumerating the screens throws.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Multiplatform)>
    Private Function _GetScreenResolution() As String

        Dim result As String = String.Empty
        Dim deviceName As String
        Dim sName As String
        Try
            For Each screen As System.Windows.Forms.Screen In System.Windows.Forms.Screen.AllScreens
                deviceName = screen.DeviceName
                ' Device names can carry a null character and padding, so the name is cut at the
                ' first null when one is present.
                If deviceName.IndexOf(Chr(0)) = -1 Then
                    sName = deviceName
                Else
                    sName = Left(deviceName, deviceName.IndexOf(Chr(0)))
                End If

                ' Each screen adds its own "; "-terminated entry, and the final separator is left
                ' in place.
                result += $"{sName} - {screen.Bounds.Width}x{screen.Bounds.Height}; "
            Next

        Catch ex As Exception
            result = "Unable to obtain"

        End Try

        Return result
    End Function

    ''' <summary>
    ''' Treats a successful ping to a public host as connected; a failed ping or any exception gives
    ''' False.
    ''' </summary>
    Private Function _IsInternetConnected() As Boolean
        Dim isConnected As Boolean
        ' A name that does not resolve (no network) counts as not connected.
        Try
            If My.Computer.Network.Ping("www.Google.com") Then
                isConnected = True
            End If
        Catch ex As Exception
            isConnected = False
        End Try
        Return isConnected
    End Function

    ''' <summary>
    ''' A blank connection string gives the DAL's parameterless constructor; otherwise the stored
    ''' string is passed on, and the other two loaders follow the same rule.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadEventLogDal() As EventLogDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New EventLogDal
        End If

        Return New EventLogDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadOptionsDal() As OptionsDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New OptionsDal
        End If

        Return New OptionsDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadUtilitiesDal() As UtilitiesDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesDal
        End If

        Return New UtilitiesDal(_connectionString)
    End Function

    ''' <summary>
    ''' Holds the byte count of the last time-protocol receive and is read after the server loop in
    ''' GetNetworkTime; it is shared instance state, so it survives between calls.
    ''' </summary>
    Private nSize As Integer

    ''' <summary>
    ''' Sequential layout keeps the eight 16-bit fields in declared order, matching the Win32
    ''' SYSTEMTIME structure passed by reference to the kernel32 calls below.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SYSTEMTIME
        Dim wYear As UInt16
        Dim wMonth As UInt16
        Dim wDayOfWeek As UInt16
        Dim wDay As UInt16
        Dim wHour As UInt16
        Dim wMinute As UInt16
        Dim wSecond As UInt16
        Dim wMilliseconds As UInt16
    End Structure

    ''' <summary>
    ''' Fills the structure with the current system time in UTC.
    ''' </summary>
    Private Declare Sub GetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME)

    ''' <summary>
    ''' Sets the system clock from the structure, with the time given in UTC, and returns nonzero on
    ''' success.
    ''' </summary>
    Private Declare Function SetSystemTime Lib "kernel32.dll" (ByRef lpSystemTime As SYSTEMTIME) As UInteger

    ''' <summary>
    ''' Each lambda captures this instance, so the factory reads _connectionString when its Lazy
    ''' first runs; by default Lazy also makes that first creation thread-safe, so each DAL is built
    ''' once.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Sub _InitializeDals()
        _eventLogDal = New Lazy(Of EventLogDal)(Function() _LoadEventLogDal())
        _utilitiesDal = New Lazy(Of DAL.UtilitiesDal)(Function() _LoadUtilitiesDal())
        _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
    End Sub

End Class

End Namespace
