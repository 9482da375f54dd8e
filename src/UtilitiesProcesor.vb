Imports DocuProCommon.Criteria
Imports System.Reflection
Imports DocuProCommon.Entities
Imports DocuProCommon.Arguments
Imports DocuProCommon
Imports DocuProCommon.POCO.Lookups
Imports DocuProSecUtil
Imports System.Text
Imports DocuProDataAccess.Migrations
Imports System.Data.Entity.Migrations
Imports System.Data.Entity.Infrastructure
Imports DocuProCommon.POCO

Namespace Processors
    Public Class UtilitiesProcesor
        ''' <summary>
        ''' Created on first use of Value by _LoadUtilitiesDal, so a processor that never touches
        ''' utilities data never builds this DAL.
        ''' </summary>
        Private _utilitiesDal As Lazy(Of DocuProDataAccess.DAL.UtilitiesDal)
        ''' <summary>
        ''' Created lazily by _LoadOptionsDal and shared by every option read and write here,
        ''' including the zoom helpers that go through GetOption and SetOption.
        ''' </summary>
        Private _optionsDal As Lazy(Of DocuProDataAccess.DAL.OptionsDal)
        ''' <summary>
        ''' Set only by the string-taking constructor; otherwise it stays Nothing and both DAL
        ''' loaders fall back to the DALs' parameterless constructors. The migration methods build
        ''' their target connection from this value alone, not from the DALs.
        ''' </summary>
        Private ReadOnly _connectionString As String
        ''' <summary>
        ''' Passed as the second argument to Security.Decrypt in DecryptString; the value is used as
        ''' it stands and is not read anywhere else in this class.
        ''' </summary>
        Private Const ENCRYPTION_KEY As String = "<encryption-key>"

        ''' <summary>
        ''' Leaves _connectionString unset, so each DAL is later built with its own default
        ''' connection.
        ''' </summary>
        Public Sub New()
            'Load Dals
            _InitializeDals()
        End Sub

        ''' <summary>
        ''' The field is ReadOnly, so it can only be assigned here; the lazy loaders read it when a
        ''' DAL is first needed, not when the Lazy wrappers are created.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            'Load Dals
            _connectionString = connectionString
            _InitializeDals()
        End Sub

        Public Sub AddEventLog(eventLogArgs As EventLogArgs)
            _utilitiesDal.Value.AddEventLog(eventLogArgs)
        End Sub

        Public Sub BackupDatabase(uncInstallPath As String, databaseName As String, docuproVersion As String)
            _utilitiesDal.Value.BackupDatabase(uncInstallPath, databaseName, docuproVersion)
        End Sub

        ''' <summary>
        ''' Builds a new profile from the source profile's class and department filters, control
        ''' state and password, but takes the name and workstation from the arguments. ProfileID is
        ''' read from the new entity after the add call. When the source profile is not found, no
        ''' add happens and the ID of the never-saved entity is returned.
        ''' </summary>
        Public Function CopyExportProfile(copyExportProfileArgs As CopyExportProfileArgs) As Integer
            'Copy the profile with passed in changes.

            Dim profileToCopy As ExportProfileEntity

            profileToCopy = _utilitiesDal.Value.GetEpxortProfile(copyExportProfileArgs.ProfileIdToCopy)

            Dim profileCopy = New ExportProfileEntity
            If profileToCopy IsNot Nothing Then
                profileCopy.Name = copyExportProfileArgs.NewProfileName
                profileCopy.ClassFilterList = profileToCopy.ClassFilterList
                profileCopy.ControlState = profileToCopy.ControlState
                profileCopy.Workstation = copyExportProfileArgs.WorkstationName
                profileCopy.DeptFilterList = profileToCopy.DeptFilterList
                profileCopy.Password = profileToCopy.Password

                _utilitiesDal.Value.AddExportProfile(profileCopy)
            End If

            Return profileCopy.ProfileID
        End Function

        ''' <summary>
        ''' Returns an empty string for null, empty or whitespace input without calling Decrypt.
        ''' Otherwise the decrypted text is rebuilt one character at a time, dropping every control
        ''' character. For example, a decrypted value made of two NUL characters followed by "abc"
        ''' comes back as "abc".
        ''' </summary>
        Public Function DecryptString(encryptedString As String) As String
            Dim cipher As New DocuProSecUtil.Security
            Dim decrypted As String

            Dim returnValue As String = String.Empty

            If Not String.IsNullOrWhiteSpace(encryptedString) Then
                decrypted = cipher.Decrypt(encryptedString, ENCRYPTION_KEY)

                ' remove any character from the clear string if it is a control character
                ' for example if the clear string contains some control characters at the beginning
                ' of the real string, then these will not be in the encrypted string making
                '  decryption impossible...

                For Each character As Char In decrypted
                    If Not Char.IsControl(character) Then

                        returnValue &= character
                    End If
                Next
            End If

            Return returnValue
        End Function

        Public Sub DeleteExportProfile(profileId As Integer)
            _utilitiesDal.Value.DeleteExportProfile(profileId)
        End Sub

        Public Function DoesExportProfileExistForWorkstation(profileName As String, workstationName As String) As Boolean

            Return _utilitiesDal.Value.DoesExportProfileExistForWorkstation(profileName, workstationName)

        End Function

        Public Function DoesOptionExist(criteria As OptionCriteria) As Boolean
            Return _optionsDal.Value.DoesOptionExist(criteria)
        End Function

        Public Function GetClassComboBoxItems() As List(Of StandardComboBoxItem)
            Return _utilitiesDal.Value.GetClassComboBoxItems()
        End Function

        ''' <summary>
        ''' Each zoom type maps to its own per-workstation option key. The same three keys must be
        ''' used by SaveDefaultZoom, or saved values will not be found here. An enum value with no
        ''' Case leaves the result empty.
        ''' </summary>
        Public Function GetDefaultZoom(zoomType As DefaultZoomTypes, workstation As String) As String
            Dim zoom As String = String.Empty

            Select Case zoomType
                Case Is = DefaultZoomTypes.DocuPro
                    zoom = GetOption(New OptionCriteria("default_zoom") With {.WorkstationName = workstation})
                Case Is = DefaultZoomTypes.DocuProBV
                    zoom = GetOption(New OptionCriteria("default_zoom_bv") With {.WorkstationName = workstation})
                Case Is = DefaultZoomTypes.DocuProHI
                    zoom = GetOption(New OptionCriteria("default_zoom_hi") With {.WorkstationName = workstation})
            End Select

            Return zoom
        End Function

        Public Function GetExportProfileComboBoxItems(criteria As ExportProfileCriteria) As List(Of StandardComboBoxItem)
            Return _utilitiesDal.Value.GetExportProfileComboBoxItems(criteria)
        End Function

        ''' <summary>
        ''' Only the last-name-first format is handled; any other format yields an empty string. The
        ''' trimmed name is split on single spaces, so "Last, First Middle Sfx" gives "First" from
        ''' position 1. Two spaces in a row produce an empty entry and shift every later position by
        ''' one.
        ''' </summary>
        Public Function GetFirstNameFromFullNameString(fullName As String, nameFormat As Enums.NameFormats) As String
            Dim firstName As String = String.Empty
            Dim nameArray() As String

            If fullName IsNot Nothing Then
                nameArray = fullName.Trim.Split(" ")

                If nameFormat = Enums.NameFormats.LastNameFirstNameMiddleNameSuffix Then
                    If nameArray.Count > 1 Then firstName = nameArray(1).TrimEnd(",").Trim
                End If
            End If

            Return firstName
        End Function

        ''' <summary>
        ''' Uses position 2 of the same space split, so the middle name is empty unless at least
        ''' three parts exist. For "Last, First Middle Sfx" it returns "Middle".
        ''' </summary>
        Public Function GetMiddleNameFromFullNameString(fullName As String, nameFormat As Enums.NameFormats) As String
            Dim middleName As String = String.Empty
            Dim nameArray() As String

            If fullName IsNot Nothing Then
                nameArray = fullName.Trim.Split(" ")

                If nameFormat = Enums.NameFormats.LastNameFirstNameMiddleNameSuffix Then
                    If nameArray.Count > 2 Then middleName = nameArray(2).TrimEnd(",").Trim
                End If
            End If

            Return middleName
        End Function

        ''' <summary>
        ''' Position 0 always exists after Split, so any non-null name in this format returns its
        ''' first word with a trailing comma removed. For "Last, First" that is "Last".
        ''' </summary>
        Public Function GetLastNameFromFullNameString(fullName As String, nameFormat As Enums.NameFormats) As String
            Dim lastName As String = String.Empty
            Dim nameArray() As String

            If fullName IsNot Nothing Then
                nameArray = fullName.Trim.Split(" ")

                If nameFormat = Enums.NameFormats.LastNameFirstNameMiddleNameSuffix Then
                    If nameArray.Count > 0 Then lastName = nameArray(0).TrimEnd(",").Trim
                End If
            End If

            Return lastName
        End Function

        ''' <summary>
        ''' Position 3 is read only when four or more parts exist. For "Last, First Middle Sfx" it
        ''' returns "Sfx", and for "Last, First Middle" it returns empty.
        ''' </summary>
        Public Function GetSuffixFromFullNameString(fullName As String, nameFormat As Enums.NameFormats) As String
            Dim suffix As String = String.Empty
            Dim nameArray() As String

            If fullName IsNot Nothing Then
                nameArray = fullName.Trim.Split(" ")

                If nameFormat = Enums.NameFormats.LastNameFirstNameMiddleNameSuffix Then
                    If nameArray.Count > 3 Then suffix = nameArray(3).TrimEnd(",").Trim
                End If
            End If

            Return suffix
        End Function

        ''' <summary>
        ''' A blank stored value returns the criteria's fallback only when one was supplied.
        ''' Otherwise the result is True only for "yes" or "true" in any letter case, so "1", "on"
        ''' or "no" all read as False.
        ''' </summary>
        Public Function GetBooleanOption(criteria As OptionCriteria) As Boolean
            Dim returnValue As Boolean
            Dim optionValue As String = _optionsDal.Value.GetOptionValue(criteria)

            If String.IsNullOrWhiteSpace(optionValue) AndAlso criteria.BooleanReturnValueIfOptionDoesntExist.HasValue Then
                returnValue = CType(criteria.BooleanReturnValueIfOptionDoesntExist, Boolean)
            Else
                returnValue = (String.Equals(optionValue, "yes", StringComparison.OrdinalIgnoreCase) OrElse optionValue.Equals("true", StringComparison.OrdinalIgnoreCase))
            End If

            Return returnValue
        End Function

        Public Function GetOption(criteria As OptionCriteria) As String
            Return _optionsDal.Value.GetOptionValue(criteria)
        End Function

        ''' <summary>
        ''' Reads CSAKey.dpl from the user's Documents folder, decrypts its whole contents and
        ''' treats the result as a date. The return value is the number of whole days from today to
        ''' that date. A missing file, empty file or text that is not a date gives 0. An expiration
        ''' ten days ahead gives 10.
        ''' </summary>
        Public Function GetOverrideDaysRemaining() As Integer
            Dim pro As New DocuProSecUtil.Security
            Dim daysRemaining As Integer = 0
            Dim fileName As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\CSAKey.dpl"
            Dim encryptedDate As String

            If System.IO.File.Exists(fileName) Then
                'Get the encrypted date from the file
                Dim reader As New IO.StreamReader(fileName)
                encryptedDate = reader.ReadToEnd
                reader.Close()
                reader.Dispose()

                If encryptedDate.Length > 0 Then
                    'Decrypt the date
                    encryptedDate = pro.Decrypt(encryptedDate, "<override-key>")

                    If IsDate(encryptedDate) Then
                        'Figure out how many days remain
                        Dim expirationDate As Date = CType(DateValue(encryptedDate), Date)

                        ' DateDiff counts calendar-day boundaries, so an expiration of today gives
                        ' 0 and yesterday gives -1, which the clamp below turns into 0.
                        daysRemaining = CType(DateDiff(DateInterval.Day, Today(), expirationDate), Integer)
                    End If
                End If
            End If

            'If the override key has expired, set the daysRemaining to zero so that the expired license still works
            If daysRemaining < 0 Then
                daysRemaining = 0
            End If

            Return daysRemaining
        End Function

        ''' <summary>
        ''' Asks the migrator for migration IDs not yet applied to the database, maps each ID to a
        ''' migration class by name, and collects the DBUpdate entries exposed by that class's
        ''' UpdateDescriptions property. IDs whose class cannot be found, and classes without that
        ''' property, add nothing.
        ''' </summary>
        Public Function GetPendingDBUpdatesList() As List(Of DBUpdate)
            Dim configuration As New Configuration
            Dim migrator As DbMigrator
            Dim pendingUpdates As IEnumerable(Of String)
            Dim returnList As New List(Of DBUpdate)

            configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
            migrator = New DbMigrator(configuration)
            pendingUpdates = migrator.GetPendingMigrations

            For Each update As String In pendingUpdates
                Dim idx As Integer = update.IndexOf("_")
                Dim dll As Assembly
                Dim className As String

                ' Update will be stored like "####_Key_FromOldTypes
                ' we need to build out className as below, and for the initial migration we also need to remove any "_" 
                'DocuProDataAccess.Migrations.____FromOldTypes

                className = String.Format("DocuProDataAccess.Migrations.{0}", update.Substring(idx, update.Length - idx))

                ' The check is case-insensitive, and when it matches, every underscore in the full
                ' name is removed, not only the leading one.
                If className.ToLower.Contains("initial") Then className = className.Replace("_", String.Empty)

                ' The assembly is resolved by partial name on every loop pass. GetType returns
                ' Nothing rather than throwing when the class name does not match, which the check
                ' below relies on.
                dll = Assembly.LoadWithPartialName("DocuproDataAccess")

                Dim migrationType As Type = dll.GetType(className)
                If migrationType IsNot Nothing Then
                    ' Create the migration and add the updates from its UpdateDescriptions property...
                    Dim instance As Object = Activator.CreateInstance(dll.GetType(className))
                    Dim prop As PropertyInfo
                    prop = instance.GetType().GetProperty("UpdateDescriptions")
                    ' The property value is cast to IEnumerable(Of DBUpdate), so a migration whose
                    ' property returns another type makes this cast throw.
                    If prop IsNot Nothing Then returnList.AddRange(CType(prop.GetValue(instance, Nothing), IEnumerable(Of DBUpdate)))
                End If
            Next

            Return returnList
        End Function

        ''' <summary>
        ''' Uses the same migrator setup as GetPendingDBUpdatesList but only counts the pending
        ''' migration IDs, without loading any migration classes.
        ''' </summary>
        Public Function GetPendingMigrationsCount() As Integer
            Dim configuration As New Configuration
            Dim migrator As DbMigrator
            Dim pendingUpdates As IEnumerable(Of String)

            configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
            migrator = New DbMigrator(configuration)
            pendingUpdates = migrator.GetPendingMigrations

            Return pendingUpdates.Count
        End Function

        Public Function GetNumberOfMigrationsRan() As Integer
            Return _utilitiesDal.Value.GetNumberOfMigrationsRan
        End Function

        ''' <summary>
        ''' Pages are expected in ascending order, as InterpretPageRange returns them. Consecutive
        ''' runs collapse to "first-last" and other pages are joined with ", ". For 1,2,3,5,7,8 the
        ''' text builds as ", 1", then "-3" and ", 5" when the run ends, then ", 7", and finally
        ''' "-8", giving "1-3, 5, 7-8". An empty list gives an empty string.
        ''' </summary>
        Public Function GetPageRangeDisplayString(pages As List(Of Integer)) As String
            Dim displayString As String = String.Empty
            ' Starting at -1 makes the first page fail the consecutive test, so it is always
            ' written as the start of a new section.
            Dim prevPage As Integer = -1
            Dim inRange As Boolean

            For Each page As Integer In pages
                'Is the current page the next consecutive page?
                If page = prevPage + 1 Then
                    'Yes - If we are not in a range this page is the start of a new range
                    If Not inRange Then
                        inRange = True
                    End If
                Else
                    'No - If we are in a range end it with the previous page
                    If inRange Then
                        ' Closes the run with the last page that belonged to it before writing the
                        ' page that broke the run.
                        displayString = displayString & "-" & prevPage
                        inRange = False

                        'Then start a new section with the current page
                        displayString = displayString & ", " & page
                    Else
                        displayString = displayString & ", " & page
                    End If
                End If
                prevPage = page
            Next

            'Finish off the range if this section started with a range
            If inRange Then
                displayString = displayString & "-" & prevPage
            End If

            ' Every section, including the first, is written with a leading ", ", so only that
            ' first separator is removed here.
            If displayString IsNot Nothing AndAlso displayString.StartsWith(", ") Then
                displayString = displayString.Substring(2)
            End If

            Return displayString
        End Function

        Public Function GetStateEntity(stateCriteria As StateCriteria) As StateEntity
            Return _utilitiesDal.Value.GetStateEntity(stateCriteria)
        End Function

        Public Function GetStatesForSelection(includeBlankEntry As Boolean) As List(Of StandardComboBoxItem)
            Dim statesList As List(Of StandardComboBoxItem) = _utilitiesDal.Value.GetStatesForSelection

            ' The blank item uses ID 0, which callers can treat as "no state chosen". It is
            ' inserted into the list returned by the DAL.
            If includeBlankEntry Then statesList.Insert(0, New StandardComboBoxItem(0, String.Empty))

            Return statesList
        End Function

        Public Function GetStatesForSelection_AbbreviationAndName(includeBlankEntry As Boolean) As List(Of POCO.Lookups.StateDropDownItem)
            Dim statesList As List(Of POCO.Lookups.StateDropDownItem) = _utilitiesDal.Value.GetStatesForSelection_AbbreviationAndName

            ' Same blank first entry as GetStatesForSelection, with an empty abbreviation and name
            ' alongside ID 0.
            If includeBlankEntry Then statesList.Insert(0, New POCO.Lookups.StateDropDownItem With {.StateId = 0, .Abbreviation = String.Empty, .Name = String.Empty})

            Return statesList
        End Function

        Public Function GetSystemUserId() As Integer
            Return _utilitiesDal.Value.GetSystemUserId()
        End Function

        ''' <summary>
        ''' Encodes the text with Encoding.Default, which is the machine's ANSI code page, and
        ''' returns the MD5 digest as 32 lowercase hex characters. Changing the encoding would
        ''' change the hash of any non-ASCII text. Null or empty input returns an empty string.
        ''' </summary>
        Public Function Hash(textToEncrypt As String) As String
            If Not String.IsNullOrEmpty(textToEncrypt) Then

                Dim ByteHash As Byte()
                Dim ByteSource As Byte()
                Dim Md5ServiceProvider As New System.Security.Cryptography.MD5CryptoServiceProvider
                Dim strb As New System.Text.StringBuilder

                'Obtain value in BYTE format
                ByteSource = System.Text.Encoding.Default.GetBytes(textToEncrypt)
                ByteHash = Md5ServiceProvider.ComputeHash(ByteSource)

                'Convert BYTE to HEX...
                For Each B As Byte In ByteHash
                    strb.Append(B.ToString("x2"))
                Next

                Return strb.ToString
            Else

                Return String.Empty

            End If

        End Function

        ''' <summary>
        ''' Splits on commas and handles each part as either a hyphen range or a single page, then
        ''' returns a sorted list without duplicates. For "3-5, 8,4" with maxPages 6, the range adds
        ''' 3, 4 and 5, " 8" adds 8, and "4" is skipped as already present, giving 3,4,5,8. Single
        ''' pages are not limited to maxPages.
        ''' </summary>
        Public Function InterpretPageRange(printRange As String, maxPages As Integer) As List(Of Integer)
            Dim returnList As New List(Of Integer)

            'In each comma separated part (or just one part if not multiple values)
            For Each part As String In printRange.Split(",")
                Dim hyphen As Integer
                Dim value As Integer
                Dim firstPage As String = String.Empty
                Dim lastPage As String = String.Empty

                'Look for a range specified by a hyphen
                If part.Contains("-") Then
                    ' Only the first hyphen splits the range; anything after a second hyphen stays
                    ' in lastPage and Val reads only its leading number.
                    hyphen = part.IndexOf("-", StringComparison.Ordinal)

                    'With a first part
                    If hyphen > 0 Then
                        firstPage = part.Substring(0, hyphen)
                    End If

                    'And a second
                    If hyphen < part.Length - 1 Then
                        lastPage = part.Substring(hyphen + 1)
                    End If

                    'If the first part isn't at least 1, make it 1
                    If Val(firstPage) < 1 Then
                        ' A range with no start, such as "-4", starts at page 1.
                        firstPage = 1
                    End If

                    'If the second part is higher than maxPages, make it maxPages
                    If Val(lastPage) > maxPages Then
                        ' An open end such as "5-" leaves lastPage empty, which Val reads as 0, so
                        ' the start is greater than the end and no pages are added.
                        lastPage = maxPages
                    End If

                    'If both are valid create a range
                    If Val(firstPage) <= Val(lastPage) Then
                        'Save the first page and last pages as integers
                        Dim firstPageInteger As Integer = CType(Val(firstPage), Integer)
                        Dim lastPageInteger As Integer = CType(Val(lastPage), Integer)

                        'Add all pages in the range to the list
                        For i As Integer = firstPageInteger To lastPageInteger
                            If Not returnList.Contains(i) Then returnList.Add(i)
                        Next
                    End If
                Else
                    ' Val reads leading digits and ignores leading spaces, so " 8" becomes 8. Text
                    ' with no leading number becomes 0 and is dropped by the check below.
                    value = CType(Val(part), Integer)

                    'If the value is greater than zero and hasent been previously entered,
                    'Add the value to the list
                    If value > 0 AndAlso Not returnList.Contains(value) Then returnList.Add(value)
                End If
            Next

            'Return a Sorted list
            returnList.Sort()

            Return returnList
        End Function

        ''' <summary>
        ''' The override days from the local key file are passed to the DAL together with the module
        ''' key. The module is licensed only when the DAL reports more than zero days remaining.
        ''' </summary>
        Public Function IsLicensedFor(moduleKey As String, server As String, database As String) As Boolean
            Dim expirationCount As Integer = GetOverrideDaysRemaining()

            Return _utilitiesDal.Value.GetLicenseDaysRemaining(moduleKey, expirationCount, server, database) > 0
        End Function

        ''' <summary>
        ''' Parses the range text with InterpretPageRange, keeps only pages up to maxPages and
        ''' rebuilds the display text from the kept pages in the same way as
        ''' GetPageRangeDisplayString. With maxPages 6, "3-5,8" gives pages 3,4,5 and the text
        ''' "3-5".
        ''' </summary>
        Public Function ParsePrintRangeStringIntoPagesToPrint(printRange As String, maxPages As Integer) As ParsePrintRangeResults
            Dim returnResults As New ParsePrintRangeResults
            Dim displayString As String = String.Empty
            Dim inRange As Boolean
            Dim pages As List(Of Integer)
            Dim prevPage As Integer = -1

            pages = InterpretPageRange(printRange, maxPages)
            returnResults.PagesToPrint = New List(Of Integer)


            ' A single out-of-range page such as "9" with maxPages 6 gives empty text and an empty
            ' PagesToPrint list.
            If pages.Count = 1 AndAlso pages(0) > maxPages Then
                'If the only value in the range box is greater than maxpages return nothing
                returnResults.DisplayString = String.Empty
            Else
                'Verify that the pages are actual pages in the document before adding to list
                'Get display string for page range for reuse when editting/cleaning the text box.

                For Each page As Integer In pages

                    ' Pages beyond maxPages are skipped entirely and do not update prevPage, so
                    ' they never break or extend a run.
                    If page <= maxPages Then
                        If page = prevPage + 1 Then
                            If Not inRange Then
                                inRange = True
                            End If
                        Else
                            'We are not in range
                            If inRange Then
                                displayString = displayString & "-" & prevPage
                                inRange = False

                                'reset range, we have a new single page displayed
                                displayString = displayString & ", " & page
                            Else
                                displayString = displayString & ", " & page
                            End If
                        End If

                        returnResults.PagesToPrint.Add(page)

                        prevPage = page
                    End If

                Next

                'Finish off the range if this section started with a range
                If inRange Then
                    ' prevPage only ever holds a kept page, so it is already at most maxPages
                    ' here.
                    displayString = displayString & "-" & If(prevPage <= maxPages, prevPage, maxPages)
                End If

                If displayString IsNot Nothing AndAlso displayString.StartsWith(", ") Then
                    displayString = displayString.Substring(2)
                End If

                returnResults.DisplayString = displayString
            End If

            Return returnResults
        End Function

        ''' <summary>
        ''' Applies every pending migration in order to the database named by _connectionString.
        ''' </summary>
        Public Sub PerformDatabaseMigrations()

            Dim configuration As New Configuration
            Dim migrator As DbMigrator

            configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
            migrator = New DbMigrator(configuration)
            migrator.Update()

        End Sub
        ''' <summary>
        ''' Passing an earlier migration ID to DbMigrator.Update reverts the migrations applied
        ''' after it, so the database schema moves back to that point.
        ''' </summary>
        Public Sub DowngradeDatabaseToTargetMigration(targetMigration As String)

            Dim configuration As New Configuration
            Dim migrator As DbMigrator

            configuration.TargetDatabase = New DbConnectionInfo(_connectionString, "System.Data.SqlClient")
            migrator = New DbMigrator(configuration)

            migrator.Update(targetMigration)

        End Sub

        ''' <summary>
        ''' Performs an update when a matching option row exists and an insert otherwise, so callers
        ''' never need to check first.
        ''' </summary>
        Public Sub SetOption(criteria As OptionCriteria)
            If _optionsDal.Value.DoesOptionExist(criteria) Then
                _optionsDal.Value.SetOption(criteria)
            Else
                _optionsDal.Value.AddOption(criteria)

            End If
        End Sub

        ''' <summary>
        ''' Fills in the SQL Server version on the caller's args object when it is blank, then
        ''' updates the single server-info record or creates it if none exists yet.
        ''' </summary>
        Public Sub UpdateDocuProServerInfo(args As DPServerInfoArgs)

            'If the SqlVersion is empty - go get it 
            If String.IsNullOrWhiteSpace(args.SQLServerVersion) Then
                args.SQLServerVersion = _utilitiesDal.Value.GetSqlServerVersionInfo()
            End If

            If _utilitiesDal.Value.DoesServerInfoRecordExists Then
                _utilitiesDal.Value.UpdateDocuProServerInfo(args)
            Else
                _utilitiesDal.Value.AddDocuProServerInfo(args)
            End If

        End Sub

        ''' <summary>
        ''' Collects hardware, OS, user and network details for this machine and saves them. The
        ''' saved record is keyed by Windows user name and machine name, so each user on a
        ''' workstation gets their own row.
        ''' </summary>
        Public Sub UpdateWorkstationDetails(docuProVersion As String)
            Dim workstationArgs As New UpdateWorkstationDetailsArgs

            workstationArgs.CPU = _GetCPUInformation()
            workstationArgs.DocuProVersion = docuProVersion
            ' Stored as the text "True" or "False".
            workstationArgs.IsInternetConnected = _IsInternetConnected().ToString
            ' Converts bytes to megabytes by dividing by 1024 squared. For example, 8589934592
            ' bytes gives 8192, formatted with the current culture's group separator as "8,192
            ' MB".
            workstationArgs.Memory = String.Format("{0} MB", Math.Round(My.Computer.Info.TotalPhysicalMemory / 1024 ^ 2).ToString("N0"))
            ' Trim removes the trailing space left when the service-pack string is empty.
            workstationArgs.OperatingSystem = String.Format("{0} {1}", My.Computer.Info.OSFullName.ToString, Environment.OSVersion.ServicePack.ToString()).Trim
            workstationArgs.WindowsUser = Environment.UserName
            workstationArgs.WorkstationName = Environment.MachineName
            workstationArgs.CPUArchitechture = If(Environment.Is64BitOperatingSystem, "x64", "x86")
            workstationArgs.Domain = Environment.UserDomainName
            workstationArgs.ComputerDescription = _GetComputerDescription()
            workstationArgs.ScreenResolution = _GetScreenResolution()

            If _utilitiesDal.Value.DoesWorkstationInformationRecordExist(workstationArgs.WindowsUser, workstationArgs.WorkstationName) Then
                _utilitiesDal.Value.UpdateWorkstationDetails(workstationArgs)
            Else
                _utilitiesDal.Value.AddWorkstationDetails(workstationArgs)
            End If

        End Sub

        ''' <summary>
        ''' Uses the same three option keys as GetDefaultZoom and saves through SetOption. An
        ''' unmatched zoom type saves nothing.
        ''' </summary>
        Public Sub SaveDefaultZoom(zoomType As DefaultZoomTypes, machineName As String, defaultZoom As String)

            Select Case zoomType
                Case Is = DefaultZoomTypes.DocuPro
                    SetOption(New OptionCriteria("default_zoom") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
                Case Is = DefaultZoomTypes.DocuProBV
                    SetOption(New OptionCriteria("default_zoom_bv") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
                Case Is = DefaultZoomTypes.DocuProHI
                    SetOption(New OptionCriteria("default_zoom_hi") With {.WorkstationName = machineName, .OptionValue = defaultZoom})
            End Select
        End Sub

        Public Sub SaveZipCode(zipCode As ZipCodeEntity)
            ' An ID of 0 marks a zip code that has not been saved yet, so it is inserted; any
            ' other ID is updated.
            If zipCode.ZipCodeId = 0 Then
                _utilitiesDal.Value.AddZipCode(zipCode)
            Else
                _utilitiesDal.Value.UpdateZipCode(zipCode)
            End If
        End Sub

        ''' <summary>
        ''' Reads the server-service description from the registry. If the key or value is missing,
        ''' the result is an empty string. Any error, including a value that is not a string, gives
        ''' "Unable to obtain".
        ''' </summary>
        Private Function _GetComputerDescription() As String
            Dim returnValue As String = String.Empty

            Try
                Dim regKey As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\lanmanserver\parameters"
                Dim computerDesc As Object = Microsoft.Win32.Registry.GetValue(regKey, "srvcomment", Nothing)
                If computerDesc IsNot Nothing Then returnValue = DirectCast(computerDesc, String)
            Catch ex As Exception
                returnValue = "Unable to obtain"
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' Queries WMI for each processor and builds entries of the form "name - max clock speed"
        ''' joined by ", ". Trim removes the final space so that TrimEnd can then remove the final
        ''' comma. This query is not wrapped in a Try, so a WMI failure propagates to
        ''' UpdateWorkstationDetails.
        ''' </summary>
        Private Function _GetCPUInformation() As String
            Dim returnValue As String = String.Empty

            Dim mSearch As New System.Management.ManagementObjectSearcher(
                                       "Select * from Win32_Processor")
            Dim mCollection As System.Management.ManagementObjectCollection = mSearch.Get

            For Each processorObject As System.Management.ManagementObject In mCollection

                returnValue = returnValue & String.Format("{0} - {1}, ", processorObject("Name"), processorObject("MaxClockSpeed"))

            Next

            Return returnValue.Trim.TrimEnd(",")
        End Function

        ''' <summary>
        ''' Lists each monitor as "device - widthxheight; ". The trailing "; " is kept, and any
        ''' error replaces the whole result with "Unable to obtain".
        ''' </summary>
        Private Function _GetScreenResolution() As String
            Dim screenSizes As String = String.Empty

            Try

                For Each screen As Screen In Screen.AllScreens
                    Dim deviceName As String = screen.DeviceName

                    ' Device names can carry trailing NUL padding, so the name is cut at the first
                    ' NUL when one is present.
                    If deviceName.IndexOf(Chr(0)) = -1 Then
                        deviceName = deviceName
                    Else
                        deviceName = Left(deviceName, deviceName.IndexOf(Chr(0)))
                    End If

                    screenSizes = screenSizes & String.Format("{0} - {1}x{2}; ", deviceName, screen.Bounds.Width, screen.Bounds.Height)
                Next

            Catch ex As Exception
                screenSizes = "Unable to obtain"
            End Try

            Return screenSizes
        End Function

        ''' <summary>
        ''' Only sets up the Lazy wrappers; neither DAL is constructed until its Value is first
        ''' read.
        ''' </summary>
        Private Sub _InitializeDals()
            _utilitiesDal = New Lazy(Of DocuProDataAccess.DAL.UtilitiesDal)(AddressOf _LoadUtilitiesDal)
            _optionsDal = New Lazy(Of DocuProDataAccess.DAL.OptionsDal)(AddressOf _LoadOptionsDal)
        End Sub

        ''' <summary>
        ''' Pings a well-known public host. Both a failed ping and a name-resolution error report
        ''' False.
        ''' </summary>
        Private Function _IsInternetConnected() As Boolean
            Dim returnValue As Boolean

            ' A name that does not resolve (no network) counts as not connected.
            Try
                If My.Computer.Network.Ping("www.Google.com") Then returnValue = True
            Catch ex As Exception
                returnValue = False
            End Try

            Return returnValue
        End Function

        ''' <summary>
        ''' A blank or missing connection string selects the DAL's parameterless constructor;
        ''' otherwise the stored string is passed through.
        ''' </summary>
        Private Function _LoadOptionsDal() As DocuProDataAccess.DAL.OptionsDal
            Dim returnDal As DocuProDataAccess.DAL.OptionsDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                returnDal = New DocuProDataAccess.DAL.OptionsDal

            Else
                returnDal = New DocuProDataAccess.DAL.OptionsDal(_connectionString)
            End If

            Return returnDal
        End Function

        ''' <summary>
        ''' Uses the same rule as _LoadOptionsDal, so both DALs always talk to the same connection
        ''' source.
        ''' </summary>
        Private Function _LoadUtilitiesDal() As DocuProDataAccess.DAL.UtilitiesDal
            Dim returnDal As DocuProDataAccess.DAL.UtilitiesDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                returnDal = New DocuProDataAccess.DAL.UtilitiesDal

            Else
                returnDal = New DocuProDataAccess.DAL.UtilitiesDal(_connectionString)
            End If

            Return returnDal
        End Function

    End Class
End Namespace
