Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Entities
Imports DocuProCommon.Core.Attributes

Namespace Processors
    ''' <summary>
    ''' Validates, saves, deletes and lists cities, subdivisions and township/range/section records,
    ''' and logs name changes on documents that use them.
    ''' </summary>
    Public Class LegalsProcessor
        Private ReadOnly _legalsDal As LegalsDal
        Private ReadOnly _utilitiesDal As UtilitiesDal

        ''' <summary>
        ''' Constructor
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Public Sub New()
            _legalsDal = New LegalsDal
            _utilitiesDal = New UtilitiesDal
        End Sub

        ''' <summary>
        ''' Constructor Overload
        ''' </summary>
        ''' <param name="connectionString"></param>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Public Sub New(connectionString As String)
            ' Both DALs use the same connection string.
            _legalsDal = New LegalsDal(connectionString)
            _utilitiesDal = New UtilitiesDal(connectionString)

        End Sub

        ''' <summary>
        ''' Creates a list of unique Township Range/Section records from the LKUPLegalsConversion table.  (Section can be blank.)
        ''' </summary>
        ''' <remarks>This needs to be run only once to populate the TRS Lookup table.</remarks>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetValidUniqueTRSRecords</sproc>
        ''' </sprocs>
        Public Sub CreateTRSLookupFromData()

            Dim documentList As List(Of LegalToTRSConversion) = _legalsDal.GetValidUniqueTRSRecords()
            Dim trsEntities As New List(Of TownshipRangeSectionEntity)

            For Each document In documentList

                'Trim leading zeros from Section into a new TownshipRangeSectionEntity
                Dim trs = New TownshipRangeSectionEntity With {.Section = document.LegalSection.TrimStart("0"c).Trim}

                'If Section is not blank and Section <= 36...
                If IsNumeric(trs.Section) AndAlso (CInt(trs.Section) <= 36) Then


                    'Remove any non-numeric characters from Township, Range, Section, etc   like V, W, a, b, c
                    For Each t In document.LegalTownship
                        ' Keeps digits only, so "T12N" contributes "12".
                        If Char.IsDigit(t) Then
                            trs.Township = $"{trs.Township}{t}"
                        End If
                    Next
                    ' Keeps digits only, so "R5W" contributes "5".
                    For Each r In document.LegalRange
                        If Char.IsDigit(r) Then
                            trs.Range = $"{trs.Range}{r}"
                        End If
                    Next

                    ' "007" becomes "7", so rows that differ only by padding are caught by the
                    ' duplicate check below.
                    trs.Township = trs.Township.TrimStart("0")
                    trs.Range = trs.Range.TrimStart("0")

                    'SI-1058 set if N/S W/E
                    If (document.LegalTownship.Trim.EndsWith("N") OrElse document.LegalTownship.Trim.EndsWith("S")) Then
                        ' Takes the last character of the trimmed value, so "12N" gives "N".
                        ' Values with no trailing N or S leave TownshipDirection unset.
                        trs.TownshipDirection = document.LegalTownship.Trim()(document.LegalTownship.Trim.Length - 1)
                    End If
                    If (document.LegalRange.Trim.EndsWith("E") OrElse document.LegalRange.Trim.EndsWith("W")) Then
                        trs.RangeDirection = document.LegalRange.Trim()(document.LegalRange.Trim.Length - 1)
                    End If


                    ' Rows count as duplicates when township, range and section match, ignoring
                    ' case. Directions are not compared, so the first row seen for a combination
                    ' keeps its directions.
                    Dim duplicate As Boolean = trsEntities.Any(Function(trsEntity)
                                                                   Return (trsEntity.Township.Equals(trs.Township, StringComparison.OrdinalIgnoreCase) AndAlso trsEntity.Section.Equals(trs.Section, StringComparison.OrdinalIgnoreCase) AndAlso trsEntity.Range.Equals(trs.Range, StringComparison.OrdinalIgnoreCase))
                                                               End Function)
                    If Not duplicate Then
                        trsEntities.Add(trs)
                    End If

                End If

            Next

            'Dal call to truncate tables, set to 1 since no identity
            _legalsDal.ReseedTRSTable(1)

            ' Inserts run after the table reset, in township, range, section order. These are
            ' plain string sorts, not numeric ones, so township "10" comes before "9".
            For Each trsItem In trsEntities.OrderBy(Function(item)
                                                        Return item.Township
                                                    End Function).ThenBy(Function(item)
                                                                             Return item.Range
                                                                         End Function).ThenBy(Function(item)
                                                                                                  Return item.Section
                                                                                              End Function).ToList
                _legalsDal.AddTRSEntity(trsItem)
            Next

        End Sub

        ''' <summary>
        ''' Delete cityList in a dataset by calling the DAL
        ''' </summary>
        ''' <param name="cityEditItem">The city edit item being deleted.</param>
        ''' <returns>Messages stating why deletion failed, an empty list for success.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_DeleteCity</sproc>
        ''' </sprocs>
        Public Function DeleteCity(cityEditItem As CityEditItem) As List(Of ValidationItem)
            Dim deleteMessages As New List(Of ValidationItem)
            ' Both checks always run, so every reason is reported together. The delete happens
            ' only when neither check adds a message.
            Dim cityReferencedByDocument As Boolean = _legalsDal.IsCityUsedOnDocuments(cityEditItem.CityId)
            If cityReferencedByDocument Then
                deleteMessages.Add(New ValidationItem("This city is referenced by existing documents and cannot be deleted.", ErrorSeverity.Error, 0))
            End If
            ' Reads the Subdivisions collection carried on the item, not the database. Items from
            ' GetCityGridItems have it filled, so a caller must load subdivisions before deleting.
            Dim cityHasSubdivisions As Boolean = cityEditItem.Subdivisions.Any
            If cityHasSubdivisions Then
                deleteMessages.Add(New ValidationItem("This city contains subdivisions.  Please remove them before deleting this city.", ErrorSeverity.Error, 0))
            End If
            If Not deleteMessages.Any Then
                _legalsDal.DeleteCity(cityEditItem.CityId)
            End If
            Return deleteMessages

        End Function

        ''' <summary>
        ''' Delete subdivision by calling into DAL
        ''' </summary>
        ''' <param name="subdivisionID">The subdivision id being deleted.</param>
        ''' <returns>Messages stating why deletion failed, an empty list for success.</returns>
        ''' <sprocs>
        ''' <sproc>usp_DeleteSubDivision</sproc>
        ''' </sprocs>
        Public Function DeleteSubdivision(subdivisionID As Integer) As List(Of ValidationItem)
            Dim deleteMessages As New List(Of ValidationItem)
            Dim subdivisionUsed As Boolean = _legalsDal.IsSubdivisionUsedOnDocuments(subdivisionID)
            If subdivisionUsed Then
                deleteMessages.Add(New ValidationItem("This subdivision is referenced by existing documents and cannot be deleted.", ErrorSeverity.Error, 0))
            End If
            If Not deleteMessages.Any Then
                _legalsDal.DeleteSubdivision(subdivisionID)
            End If

            Return deleteMessages
        End Function

        Public Function DeleteTRS(trsId As Integer, formattedTownship As String, formattedRange As String, formattedSection As String, ignoreValidation As Boolean) As List(Of ValidationItem)
            Dim deleteMessages As New List(Of ValidationItem)
            ' An in-use TRS yields a Warning, not an Error, unlike city and subdivision deletes.
            Dim recordsUsed As Boolean = _legalsDal.IsTRSRecordUsedOnAnyLegals(formattedTownship, formattedRange, formattedSection)
            If recordsUsed Then
                deleteMessages.Add(New ValidationItem("This TRS is used on one or more documents. Removing it will remove from documents it is used on.", ErrorSeverity.Warning, 0))
            End If

            ' When ignoreValidation is True, the TRS is deleted even if it is in use. The warning
            ' is still returned so the caller can show it.
            If (Not deleteMessages.Any) Or (ignoreValidation) Then
                _legalsDal.DeleteTRS(trsId)
            End If

            Return deleteMessages

        End Function

        ''' <summary>
        ''' Gets all cities and to match them with a subdivision.
        ''' </summary>
        ''' <returns>CityList list of cities</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetCities</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetCityEntities(includeSubdivisions As Boolean) As List(Of CityEntity)
            Return _legalsDal.GetCityEntities(includeSubdivisions)
        End Function


        ''' <summary>
        ''' Returns list of legals for a given document.
        ''' </summary>
        ''' <param name="criteria" >The legal criteria object with the docuemnt ID.</param>
        ''' <returns>List of legals.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetLegals</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetLegalsByDocumentId(criteria As LegalsCriteria) As List(Of Legal)
            Return _legalsDal.GetLegalsByDocumentId(criteria)
        End Function

        ''' <summary>
        ''' Get the number of subdivision records.
        ''' </summary>
        ''' <returns>Subdivision counts.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetSubdivisionCount</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetSubdivisionCount() As Integer
            Return _legalsDal.GetSubdivisionCount()
        End Function

        ''' <summary>
        ''' Gets subdivisions by the city Id for the city grid and/or combos.
        ''' </summary>
        ''' <param name="cityId">The city ID.</param>
        ''' <returns>Subdivision list.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetSubdivisionByCityId</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetSubdivisionGridItems(cityId As Integer?) As List(Of SubdivisionEditItem)
            Dim subdivisions As List(Of SubdivisionEditItem) = _legalsDal.GetSubdivisionGridItems(cityId)
            'Sorts by subdivision name
            Return (From item In subdivisions
                Select New SubdivisionEditItem With {
                        .CityId = item.CityId,
                        .Name = If(String.IsNullOrWhiteSpace(item.Name), String.Empty, item.Name),
                        .OriginalName = item.Name,
                        .Code = If(String.IsNullOrWhiteSpace(item.Code), String.Empty, item.Code),
                        .Section = If(String.IsNullOrWhiteSpace(item.Section), String.Empty, item.Section),
                        .Township = If(String.IsNullOrWhiteSpace(item.Township), String.Empty, item.Township),
                        .Range = If(String.IsNullOrWhiteSpace(item.Range), String.Empty, item.Range),
                        .Condo = item.Condo,
                        .Notes = If(String.IsNullOrWhiteSpace(item.Notes), String.Empty, item.Notes),
                        .NotesTruncated = TruncateNotes(.Notes),
                        .SubdivisionID = item.SubdivisionID,
                        .UnitsCount = item.UnitsCount,
                        .AliasCount = item.AliasCount,
                        .JurisdictionCode = item.JurisdictionCode,
                        .JurisdictionId = item.JurisdictionId
                    }).OrderBy(Function(item)
                                   Return item.Name
                               End Function).ToList
        End Function

        ''' <summary>
        ''' Gets the data for the city grid.
        ''' </summary>
        ''' <returns>List of cities.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetCities</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetCityGridItems() As List(Of CityEditItem)
            Dim cities As List(Of CityEditItem) = _legalsDal.GetCityGridItems()
            Return (From city In cities
                Select New CityEditItem With {
                        .Name = city.Name,
                        .OriginalName = city.OriginalName,
                        .CityId = city.CityId,
                        .Subdivisions = GetSubdivisionGridItems(city.CityId)
                    }).OrderBy(Function(item)
                                   Return item.Name
                               End Function).ToList
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetSurveyNamesForDropDown() As List(Of String)
            Return _legalsDal.GetSurveyNamesForDropDown()
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetDocumentLegals(documentId As Long) As List(Of Legal)
            Return _legalsDal.GetDocumentLegals(documentId)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function CorrectLegalSorts(startingDocumentId As Long, endingDocumentId As Long) As Integer
            Return _legalsDal.CorrectLegalSorts(startingDocumentId, endingDocumentId)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetCityId(cityName As String) As Integer
            Return _legalsDal.GetCityId(cityName)
        End Function

        ''' <summary>
        ''' Gets TRS items for the TRS grid and/or dropdowns.
        ''' </summary>
        ''' <returns>List of TRS items.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetTRSGridItems</sproc>
        ''' </sprocs>
        Public Function GetTRSGridItems(criteria As TRSCriteria) As List(Of TRSGridItem)

            Dim trsList As List(Of TRSGridItem) = _legalsDal.GetTRSGridItems(criteria)
            Dim trsGridList As IEnumerable(Of TRSGridItem) = From item In trsList
                                                             Select New TRSGridItem With {
                                                     .Township = If(String.IsNullOrWhiteSpace(item.Township), String.Empty, item.Township.Trim()),
                                                     .TownshipFraction = item.TownshipFraction,
                                                     .TownshipDirection = If(String.IsNullOrWhiteSpace(item.TownshipDirection), String.Empty, item.TownshipDirection.Trim()),
                                                     .Range = If(String.IsNullOrWhiteSpace(item.Range), String.Empty, item.Range.Trim()),
                                                     .RangeFraction = item.RangeFraction,
                                                     .RangeDirection = If(String.IsNullOrWhiteSpace(item.RangeDirection), String.Empty, item.RangeDirection.Trim()),
                                                     .Section = If(String.IsNullOrWhiteSpace(item.Section), String.Empty, item.Section.Trim()),
                                                     .SectionTemplateId = _ReturnTRSGridSectionTemplateID(item.SectionTemplateId),
                                                     .TRSId = item.TRSId,
                                                     .TownshipSort = ReturnTRSGridTownshipOrRangeSort(.Township),
                                                     .RangeSort = ReturnTRSGridTownshipOrRangeSort(.Range),
                                                     .SectionSort = ReturnTRSGridSectionSort(.Section),
                                                     .GovernmentLotCount = item.GovernmentLotCount
                                                 }

            ' The sort keys are zero-padded strings, so string order matches numeric order, as
            ' long as values fit the pad widths.
            If criteria.UseSectionTownshipRangeOrder Then
                Return (From item In trsGridList
                Order By item.SectionSort, item.TownshipSort, item.RangeSort).ToList
            End If

            Return (From item In trsGridList
                Order By item.TownshipSort, item.RangeSort, item.SectionSort).ToList

        End Function

        ''' <summary>
        ''' Gets the township list for the township dropdown.
        ''' </summary>
        ''' <param name="includeInitialBlankItem">A bool value for including a blank initial item.</param>
        ''' <returns>List of townships.</returns>
        ''' 
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetTownshipsForDropdown</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetTownshipsForDropdown(includeInitialBlankItem As Boolean, rangeFilter As String) As List(Of StandardComboBoxItem)
            Dim uniqueTownships As List(Of StandardComboBoxItem) = _legalsDal.GetTownshipsForDropdown(rangeFilter)
            Dim unorderedList = From item In uniqueTownships
                                    Select New With {.DisplayText = item.DisplayText, .Sort = ReturnTRSGridTownshipOrRangeSort(item.Value), .Value = item.Value}

            Dim sortedList As List(Of StandardComboBoxItem) = (From item In unorderedList
                                                                    Order By item.Sort
                                                                    Select New StandardComboBoxItem With {.DisplayText = item.DisplayText, .Value = item.Value}
                                                              ).ToList
            ' The blank item is inserted after sorting so it always stays at index 0.
            If includeInitialBlankItem Then
                sortedList.Insert(0, New StandardComboBoxItem(1000, String.Empty))
            End If
            Return sortedList

        End Function

        ''' <summary>
        ''' Gets the range list for the range dropdown.
        ''' </summary>
        ''' <param name="includeInitialBlankItem">A bool value for including a blank initial item.</param>
        ''' <returns>List of ranges.</returns>
        ''' 
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetRangesForDropdown</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetRangesForDropdown(includeInitialBlankItem As Boolean, townshipFilter As String) As List(Of StandardComboBoxItem)

            Dim uniqueRanges As List(Of StandardComboBoxItem) = _legalsDal.GetRangesForDropdown(townshipFilter)
            Dim unorderedList = From item In uniqueRanges
                                Select New With {.DisplayText = item.DisplayText, .Sort = ReturnTRSGridTownshipOrRangeSort(item.Value), .Value = item.Value}
            Dim sortedList As List(Of StandardComboBoxItem) = (From item In unorderedList
                                                               Order By item.Sort
                                                               Select New StandardComboBoxItem With {.DisplayText = item.DisplayText, .Value = item.Value}
                                                              ).ToList

            ' The blank item is inserted after sorting so it always stays at index 0.
            If includeInitialBlankItem Then
                sortedList.Insert(0, New StandardComboBoxItem(1000, String.Empty))
            End If

            Return sortedList

        End Function

        ''' <summary>
        ''' Gets the subdivision ID by name.
        ''' </summary>
        ''' <param name="subdivisionName">The name of the subdivision.</param>
        ''' <returns>Subdivision ID.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetSubdivisionIDByName</sproc>
        ''' </sprocs>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Function GetSubdivisionId(subdivisionName As String) As Integer?
            Return _legalsDal.GetSubdivisionId(subdivisionName)
        End Function

        ''' <summary>
        ''' Adds leading zeros to a sort string.
        ''' </summary>
        ''' <param name="initialSortString">The raw sort string.</param>
        ''' <returns>Formatted sort string.</returns>
        Public Function ReturnTRSGridTownshipOrRangeSort(initialSortString As String) As String
            ' Left-pads to exactly 7 characters, so "12" becomes "0000012". Nothing gives
            ' "0000000". Input longer than 7 characters keeps only its last 7.
            Dim sortString As String = $"0000000{initialSortString}"
            Return sortString.Substring(sortString.Length - 7)
        End Function

        ''' <summary>
        ''' Adds leading zeros to a sort string.
        ''' </summary>
        ''' <param name="initialSortString">The raw sort string.</param>
        ''' <returns>Formatted sort string.</returns>
        Public Function ReturnTRSGridSectionSort(initialSortString As String) As String
            ' Left-pads to 2 characters, so "7" becomes "07" and "36" stays "36". Longer input
            ' keeps only its last 2 characters.
            Dim sortString As String = $"00{initialSortString}"
            Return sortString.Substring(sortString.Length - 2)
        End Function

        ''' <summary>
        ''' Saves a TRS.
        ''' </summary>
        ''' <param name="townshipRangeSectionEntity">The TRS entity to be saved.</param>
        Public Sub SaveTRS(townshipRangeSectionEntity As TownshipRangeSectionEntity)
            ' An ID of exactly 0 adds a new entity. Any other value, negative included, updates.
            If townshipRangeSectionEntity.TownshipRangeSectionID = 0 Then
                _legalsDal.AddTRSEntity(townshipRangeSectionEntity)
            Else
                _legalsDal.UpdateTRSEntity(townshipRangeSectionEntity)
            End If
        End Sub

        ''' <summary>
        ''' Logs the change in city name on all associated documents.
        ''' </summary>
        ''' <param name="args">The args containing the info for the city.</param>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetDocumentIDsUsingCity</sproc>
        ''' <sproc db=DocuPro>usp_AddEventLog</sproc>
        ''' </sprocs>
        Public Sub LogCityNameChange(args As CityNameChangedArgs)

            Dim documentIds As List(Of Integer) = _legalsDal.GetDocumentIdsUsingCity(args.CityId)

            ' Writes one event log row per document, each stamped with local time when written. If
            ' no documents use the city, nothing is logged.
            For Each documentId As Integer In documentIds

                Dim logArgs As New EventLogArgs
                logArgs.Title = "City Change"
                logArgs.UserId = args.UserId
                logArgs.Details = $"City name changed from {args.OriginalName} to {args.NewName}."
                logArgs.ItemType = EventItemTypes.Document
                logArgs.ItemId = documentId
                logArgs.Workstation = args.WorkstationName
                logArgs.EntryDateTime = Now
                _utilitiesDal.AddEventLog(logArgs)

            Next

        End Sub

        ''' <summary>
        ''' Logs the change to a subdivision name.
        ''' </summary>
        ''' <param name="subdivisionChangeArgs">The args containing the info for the subdivision.</param>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_GetDocumentIDsUsingSubdivision</sproc>
        ''' <sproc db=DocuPro>usp_AddEventLog</sproc>
        ''' </sprocs>
        Public Sub LogSubdivisionNameChange(subdivisionChangeArgs As SubdivisionNameChangeArgs)
            Dim documentIds As List(Of Integer) = _legalsDal.GetDocumentIdsUsingSubdivision(subdivisionChangeArgs.SubdivisionID)

            ' Writes one event log row per document, each stamped with local time when written. If
            ' no documents use the subdivision, nothing is logged.
            For Each documentId As Integer In documentIds

                Dim logArgs As New EventLogArgs
                logArgs.Title = "Subdivision Change"
                logArgs.UserId = subdivisionChangeArgs.UserId
                logArgs.Details = $"Subdivision name changed from {subdivisionChangeArgs.OriginalName} to {subdivisionChangeArgs.NewName}."
                logArgs.ItemType = EventItemTypes.Document
                logArgs.ItemId = documentId
                logArgs.Workstation = subdivisionChangeArgs.WorkstationName
                logArgs.EntryDateTime = Now
                _utilitiesDal.AddEventLog(logArgs)

            Next

        End Sub

        ''' <summary>
        ''' Returns a string with a proper fraction format.
        ''' </summary>
        ''' <param name="initialValue">The initial value.</param>
        ''' <returns>A formatted string.</returns>
        Public Function ReturnTRSGridFraction(initialValue As String) As String

            ' 1/2 becomes .1/2
            Dim trsGridFraction As String = initialValue

            ' "1/2" becomes ".1/2". A value that already starts with "." is returned untrimmed,
            ' and blank or null input is returned as is.
            If Not String.IsNullOrWhiteSpace(initialValue) AndAlso Not initialValue.StartsWith(".") Then
                trsGridFraction = $".{initialValue.Trim()}"
            End If

            Return trsGridFraction

        End Function

        ''' <summary>
        '''   Saves a city.
        ''' </summary>
        ''' <param name="cityEditItem">The city to be saved.</param>
        ''' <param name="ignoreValidation">Whether to perform validation before saving the object.</param>
        ''' <param name="userId">The ID of the current user.</param>
        ''' <param name="workstation">The machine the current user is working on.</param>
        Public Function SaveCity(cityEditItem As CityEditItem, ignoreValidation As Boolean, userId As Integer, workstation As String) As List(Of ValidationItem)

            Dim validationMessages As List(Of ValidationItem)

            If ignoreValidation Then
                validationMessages = New List(Of ValidationItem)
            Else
                ' Any message blocks the save, including the rename warning from _ValidateCity.
                ' Passing ignoreValidation = True is the only way to save a rename that raises it.
                validationMessages = _ValidateCity(cityEditItem)
            End If

            If Not validationMessages.Any Then
                ' A CityId of 0 or less adds a new city. SaveTRS treats only an ID of exactly 0 as
                ' new.
                If cityEditItem.CityId > 0 Then
                    _legalsDal.UpdateCity(cityEditItem)
                    ' The comparison ignores case, so a case-only rename is saved but nothing is
                    ' logged.
                    If Not cityEditItem.Name.Equals(cityEditItem.OriginalName, StringComparison.OrdinalIgnoreCase) Then
                        Dim args As New CityNameChangedArgs
                        args.CityId = cityEditItem.CityId
                        args.NewName = cityEditItem.Name
                        args.OriginalName = cityEditItem.OriginalName
                        args.UserId = userId
                        args.WorkstationName = workstation
                        ' Logging runs after UpdateCity and writes one event per document that
                        ' uses the city.
                        LogCityNameChange(args)
                    End If
                Else
                    _legalsDal.AddCity(cityEditItem)
                End If
            End If

            Return validationMessages

        End Function

        ''' <summary>
        '''   Saves a subdivision.
        ''' </summary>
        ''' <param name="subdivisionEditItem">The subdivision to be saved.</param>
        ''' <param name="ignoreValidation">Whether to perform validation before saving the object.</param>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_AddSubDivision</sproc>
        ''' <sproc db=DocuPro>usp_UpdateSubdivision</sproc>
        ''' </sprocs>
        Public Function SaveSubdivision(subdivisionEditItem As SubdivisionEditItem, ignoreValidation As Boolean) As List(Of ValidationItem)

            Dim validationMessages As List(Of ValidationItem)

            If ignoreValidation Then
                validationMessages = New List(Of ValidationItem)
            Else
                ' Any message blocks the save, including the rename warning from
                ' _ValidateSubdivision. Passing ignoreValidation = True is the only way to save a
                ' rename that raises it.
                validationMessages = _ValidateSubdivision(subdivisionEditItem)
            End If

            If Not validationMessages.Any Then
                ' A SubdivisionID of 0 or less adds a new subdivision.
                If subdivisionEditItem.SubdivisionID > 0 Then
                    _legalsDal.UpdateSubdivision(subdivisionEditItem)
                Else
                    _legalsDal.AddSubdivision(subdivisionEditItem)
                End If

            End If

            Return validationMessages

        End Function

        ''' <summary>
        ''' Formats the notes string, removing the carriage return, line feed and anything after. Adds ellipsis to the end of the string.
        ''' </summary>
        ''' <param name="notes">The notes string.</param>
        ''' <returns>A truncated string with ellipsis.</returns>
        Public Function TruncateNotes(notes As String) As String

            Dim truncatedString As String = notes

            ' The search is ordinal and looks for CR+LF only, so a lone LF does not cut the text.
            Dim firstPosition As Integer = notes.IndexOf(vbCrLf, StringComparison.Ordinal)

            ' A line break at position 1 to 100 cuts the text there. A break at position 0 falls
            ' through to the length rule. Without a usable break, a 150-character note becomes 97
            ' characters plus "...", 100 in all. Notes must not be Nothing.
            If (firstPosition > 0) AndAlso (firstPosition <= 100) Then
                truncatedString = $"{notes.Substring(0, firstPosition)}..."
            Else
                If (notes.Length > 100) Then
                    truncatedString = $"{notes.Substring(0, 97)}..."
                End If
            End If

            Return truncatedString

        End Function

        ''' <summary>
        ''' Truncates Subdivisions Table.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Imports)>
        Public Sub TruncateSubdivisionsTable()
            _legalsDal.TruncateSubdivisionsTable()
        End Sub

        ''' <summary>
        ''' Returns string for section template or blank, if null.
        ''' </summary>
        ''' <param name="sectionTemplateID">The section template ID.</param>
        ''' <returns>A string with either the section template ID or an empty string.</returns>
        Private Function _ReturnTRSGridSectionTemplateID(sectionTemplateID As Integer?) As String
            Dim sectionTemplateString As String = String.Empty
            ' Both Nothing and 0 give an empty string.
            If sectionTemplateID.HasValue AndAlso sectionTemplateID.Value <> 0 Then
                sectionTemplateString = sectionTemplateID.Value.ToString
            End If

            Return sectionTemplateString

        End Function

        ''' <summary>
        ''' Validates a city.
        ''' </summary>
        ''' <param name="cityEditItem">The city to be validated.</param>
        ''' <returns>A list of validation messages, if any.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_IsCityNameUsed</sproc>
        ''' </sprocs>
        Private Function _ValidateCity(cityEditItem As CityEditItem) As List(Of ValidationItem)

            Dim validationMessages As New List(Of ValidationItem)

            ' The name lookup runs before the blank check, so the DAL is queried even for an empty
            ' name.
            Dim cityNameUsed As Boolean = _legalsDal.IsCityNameUsed(cityEditItem.CityId, cityEditItem.Name)

            If String.IsNullOrWhiteSpace(cityEditItem.Name) Then
                validationMessages.Add(New ValidationItem With {.Message = "City name is required.", .Severity = ErrorSeverity.Error})
            End If

            ' The duplicate-name error is raised only when a name is present, so a blank name
            ' reports just the required message.
            If Not String.IsNullOrWhiteSpace(cityEditItem.Name) AndAlso cityNameUsed Then
                validationMessages.Add(New ValidationItem With {.Message = "City name already exists.", .Severity = ErrorSeverity.Error})
            End If

            ' The rename warning applies only to an existing city whose non-blank, unused name
            ' differs from OriginalName, ignoring case.
            If cityEditItem.CityId > 0 AndAlso Not String.IsNullOrWhiteSpace(cityEditItem.Name) AndAlso Not cityNameUsed AndAlso
                Not cityEditItem.Name.Equals(cityEditItem.OriginalName, StringComparison.OrdinalIgnoreCase) Then
                validationMessages.Add(New ValidationItem With {.Message = "Changes to this city name will be reflected on all documents that reference it.", .Severity = ErrorSeverity.Warning})
            End If

            Return validationMessages

        End Function

        ''' <summary>
        ''' Validates a subdivision.
        ''' </summary>
        ''' <param name="subdivisionEditItem">The subdivision to be validated.</param>
        ''' <returns>A list of validation messages, if any.</returns>
        ''' <sprocs>
        ''' <sproc db=DocuPro>usp_IsSubdivisionCodeUsed</sproc>
        ''' <sproc db=DocuPro>usp_IsSubdivisionNameUsed</sproc>
        ''' </sprocs>
        Private Function _ValidateSubdivision(subdivisionEditItem As SubdivisionEditItem) As List(Of ValidationItem)

            Dim validationMessages As New List(Of ValidationItem)
            Dim subdivisionNameUsed As Boolean = _legalsDal.IsSubdivisionNameUsed(subdivisionEditItem.SubdivisionID,
                                                                                  subdivisionEditItem.Name,
                                                                                  subdivisionEditItem.CityId)
            ' AndAlso skips the DAL call when the code is blank, so a blank code never counts as a
            ' duplicate.
            Dim subdivisionCodeUsed As Boolean = Not String.IsNullOrWhiteSpace(subdivisionEditItem.Code) AndAlso _legalsDal.IsSubdivisionCodeUsed(
                                                subdivisionEditItem.SubdivisionID, subdivisionEditItem.Code,
                                                subdivisionEditItem.CityId)

            If String.IsNullOrWhiteSpace(subdivisionEditItem.Name) Then
                validationMessages.Add(New ValidationItem With {.Message = "Subdivision name is required.", .Severity = ErrorSeverity.Error})
            End If

            If Not String.IsNullOrWhiteSpace(subdivisionEditItem.Name) AndAlso subdivisionNameUsed Then
                validationMessages.Add(New ValidationItem With {.Message = "Subdivision name already exists.", .Severity = ErrorSeverity.Error})
            End If

            ' The rename warning applies only to an existing subdivision whose non-blank, unused
            ' name differs from OriginalName, ignoring case.
            If subdivisionEditItem.SubdivisionID > 0 AndAlso Not String.IsNullOrWhiteSpace(subdivisionEditItem.Name) AndAlso
                Not subdivisionNameUsed AndAlso Not subdivisionEditItem.Name.Equals(subdivisionEditItem.OriginalName, StringComparison.OrdinalIgnoreCase) Then
                validationMessages.Add(New ValidationItem With {.Message = "Changes to this subdivision name will be reflected on all documents that reference it.", .Severity = ErrorSeverity.Warning})
            End If

            If subdivisionCodeUsed Then
                validationMessages.Add(New ValidationItem With {.Message = "Subdivision code already exists.", .Severity = ErrorSeverity.Error})
            End If

            Return validationMessages

        End Function

    End Class
End Namespace
