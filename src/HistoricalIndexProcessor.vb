' Manages historical index listings, which are records arranged in a tree through parent ids,
' together with their page images; each image has a database row and a file on disk. Saving,
' deleting and renaming keep the rows and the files in step. Export works in two ways:
' ExportHistoricalIndexInformation writes two XML files, and ExportHistoricalIndex rebuilds the
' listing tree as folders, copies the images into them and can zip the result. GetExportMax walks
' the same tree to count the images the export would visit. The recursive helpers share and change
' one HistoricalIndexCriteria object, so a change made in one call is seen by the calls after it.
Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.iDocSync
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Enums
Imports DocuProCommon.Events
Imports DocuProDataAccess.DAL
Imports Ionic.Zip
Imports Microsoft.Practices.Prism.Events

Namespace Processors
Public Class HistoricalIndexProcessor
    ''' <summary>
    ''' Subfolder of the resource path that holds image files. DeleteImage, FixFileNames and the
    ''' export all build image paths as resourcePath\Images\RelativePath\FileName.
    ''' </summary>
    Private Const IMAGE_DIRECTORY As String = "Images"

    ''' <summary>
    ''' Lazy, so no DAL is built until the first .Value. The factory reads _connectionString at that
    ''' moment, not when the Lazy is created.
    ''' </summary>
    Private _historicalIndexDal As Lazy(Of HistoricalIndexDal)
    Private _optionsDal As Lazy(Of OptionsDal)
    ''' <summary>
    ''' When empty or whitespace, the DALs are built with their parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initializations)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initializations)>
    Public Sub New(connectionString As String)
        ' Set before _InitializeDals, although it is read only when a lazy DAL is first evaluated.
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UtilityMethods)>
    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        ' Failures are recorded in results.Errors instead of being thrown, so callers must check
        ' Errors alongside the counts.
        Dim results As New iDocHistoricalIndexExportResults()
        Dim historicXmlPath As String = Path.Combine(exportPath, "historic.xml")
        Dim historicImagesXmlPath As String = Path.Combine(exportPath, "historic_images.xml")

        Try
            Dim listings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(New HistoricalIndexCriteria())
            ' Flattens each listing into string-based export fields. A null Restricted becomes
            ' "false" and a null ParentId becomes 0, so top-level listings export with parent 0.
            Dim historicalIndexListings As New HistoricalIndexListings With {
                .Listings = listings.Select(Function(item) New HistoricalIndexExportListing() With {
                    .HistoricalIndexListingId = CStr(item.HistoricalIndexListingId),
                    .Name = item.Name,
                    .IsRestricted = If(item.Restricted, False).ToString().ToLower(),
                    .ParentId = If(item.ParentId, 0)
                    }).ToList()
            }

            ' No listings means no historic.xml is written, while ExportedDocumentCount is still
            ' set to 0.
            If historicalIndexListings.Listings.Any() Then
                File.WriteAllText(historicXmlPath, historicalIndexListings.ToXml())
            End If

            results.ExportedDocumentCount = listings.Count
        Catch ex As Exception
            results.Errors.Add($"Exception occurred exporting Historical Index listings file: {ex.ToString()}")
        End Try

        ' The images file is attempted only when the listing stage raised no error, so a failed
        ' listings export also leaves no images file from this call.
        If results.Errors.Any() = False Then
            Try
                Dim images As List(Of HistoricalIndexImageEntity) = _historicalIndexDal.Value.GetImages()
                Dim historicalIndexImages As New HistoricalIndexImages With {
                    .Images = images.Select(Function(item) New HistoricalIndexImageRecord() With {
                        .HistoricalIndexListingId = item.HistoricalIndexListingId.ToString(),
                        .FileName = item.FileName,
                        .RelativePath = item.RelativePath,
                        .PageNumber = item.PageNumber.ToString()
                        }).ToList()
                }

                If historicalIndexImages.Images.Any() Then
                    File.WriteAllText(historicImagesXmlPath, historicalIndexImages.ToXml())
                End If

                results.ExportedImageCount = images.Count
            Catch ex As Exception
                results.Errors.Add($"Exception occurred exporting Historical Index images file: {ex.ToString()}")
            End Try
        End If

        Return results
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Function GetParentId(historicalIndexId As Integer) As Integer?
        Return _historicalIndexDal.Value.GetParentId(historicalIndexId)
    End Function

    Public Sub SaveListing(ByRef listingEntity As HistoricalIndexListingEntity)
        ' An id of 0 marks a listing not yet stored, which is inserted; any other id is updated in
        ' place.
        If listingEntity.HistoricalIndexListingId = 0 Then
            _historicalIndexDal.Value.AddListing(listingEntity)
        Else
            _historicalIndexDal.Value.UpdateListing(listingEntity)
        End If
    End Sub

    Public Sub SaveImage(ByRef imageEntity As HistoricalIndexImageEntity)
        ' Same rule as SaveListing: an id of 0 inserts, anything else updates.
        If imageEntity.HistoricalIndexImageId = 0 Then
            _historicalIndexDal.Value.AddImage(imageEntity)
        Else
            _historicalIndexDal.Value.UpdateImage(imageEntity)
        End If
    End Sub

    Public Sub DeleteListingImages(historicalIndexListingId As Integer, resourcePath As String)
        ' Each image row and its file are removed one by one, and then the listing's last-modified
        ' value is updated once.
        Dim images As List(Of HistoricalIndexImageEntity) = _historicalIndexDal.Value.GetImagesByParent(historicalIndexListingId)

        For Each img As HistoricalIndexImageEntity In images
            DeleteImage(img, resourcePath)
        Next

        _historicalIndexDal.Value.UpdateHistoricalIndexLastModified(historicalIndexListingId)
    End Sub

    Public Sub DeleteImage(ByRef imageEntity As HistoricalIndexImageEntity, resourcePath As String)
        ' The row is removed before the file. File.Delete ignores a missing file but raises an
        ' exception if the folder is missing, and by then the row is already gone.
        _historicalIndexDal.Value.DeleteImage(imageEntity)
        File.Delete(Path.Combine(resourcePath, IMAGE_DIRECTORY, imageEntity.RelativePath, imageEntity.FileName))
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UtilityMethods)>
    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        ' A given HistoricalIndexId exports that one listing and its subtree. Without one, every
        ' top-level listing is exported.
        Dim criteria As New HistoricalIndexCriteria()
        criteria.IncludeRestricted = args.IncludeRestricted

        If args.HistoricalIndexId.HasValue Then
            criteria.HistoricalIndexID = args.HistoricalIndexId.Value
        Else
            criteria.OnlyTopLevelItems = True
        End If

        Dim listings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(criteria)
        ' Ancestor names of the first listing are prepended so that a single nested listing keeps
        ' its place in the tree. For example, "Deeds" under "County" under "Records" lands in
        ' Historical_Index\Records\County\Deeds. Top-level listings have no parent, which gives an
        ' empty prefix.
        Dim parentPath As String = If(listings.Any() AndAlso listings(0).ParentId.HasValue, _GetHistoricalIndexParentPath(listings(0).ParentId.Value), String.Empty)
        args.ExportPath = Path.Combine(args.ExportPath, "Historical_Index")

        ' A previous export folder is emptied bottom-up first, and folders left without files are
        ' removed before the root is recreated.
        If Directory.Exists(args.ExportPath) Then
            Dim oDir As DirectoryInfo = New DirectoryInfo(args.ExportPath)
            _TraverseDirectory(oDir)
        End If

        Directory.CreateDirectory(args.ExportPath)

        Dim beginDir As DirectoryInfo = New DirectoryInfo(args.ExportPath)
        ' The same criteria now filters by ParentIdFilter to find children instead of selecting
        ' top-level items.
        criteria.OnlyTopLevelItems = False

        For Each listing As HistoricalIndexListingEntity In listings
            ' Reset on every iteration because the recursive call leaves ParentIdFilter pointing
            ' at the last descendant it visited.
            criteria.ParentIdFilter = listing.HistoricalIndexListingId
            Dim childListings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(criteria)
            Dim historicalIndexDirectoryPath As String

            ' Both branches build the same path. Directory.CreateDirectory does nothing for an
            ' existing folder, so either branch ends with the folder present.
            If childListings.Any Then
                historicalIndexDirectoryPath = Path.Combine(args.ExportPath, parentPath, listing.Name.ReplaceInvalidWindowsCharacters("_"))
                Directory.CreateDirectory(historicalIndexDirectoryPath)
            Else
                historicalIndexDirectoryPath = Path.Combine(args.ExportPath, parentPath, listing.Name.ReplaceInvalidWindowsCharacters("_"))

                If Directory.Exists(historicalIndexDirectoryPath) = False Then
                    Directory.CreateDirectory(historicalIndexDirectoryPath)
                End If
            End If

            ' Creates sub-folders and copies images for the whole subtree. It also clears
            ' criteria.HistoricalIndexID on the shared object, so later iterations run without it.
            _RecurseHistoricalIndexEntitiesForExport(criteria, historicalIndexDirectoryPath)
        Next

        If args.CreateZip Then
            Using zipFile As New ZipFile
                ' The archive name carries the current local date in yyyyMMdd form, and the
                ' archive is saved inside the export root.
                Dim zippedFileName As String = $"HistoricalIndexExport_{Now.ToString("yyyyMMdd")}.zip"
                ' Names of .zip files found in the export root before saving are collected and
                ' passed to RemoveEntries after the folder is added.
                Dim unwantedFiles As List(Of String) = beginDir.GetFiles().Where(Function(fileInfo) fileInfo.Extension.Equals(".zip", StringComparison.OrdinalIgnoreCase)).Select(Function(fileInfo) fileInfo.Name).ToList()

                zipFile.AddDirectory(args.ExportPath, "Historical_Index")
                zipFile.RemoveEntries(unwantedFiles)
                zipFile.Save(Path.Combine(args.ExportPath, zippedFileName))

                ' After the zip is saved, each top-level subfolder is deleted recursively once its
                ' .tif* files are removed, and then loose .tif* files in the root are deleted. The
                ' zip itself stays.
                For Each oDir As DirectoryInfo In beginDir.GetDirectories()
                    For Each oFile As FileInfo In oDir.GetFiles("*.tif*")
                        oFile.Delete()
                    Next
                    oDir.Delete(True)
                Next

                For Each oFile As FileInfo In beginDir.GetFiles("*.tif*")
                    oFile.Delete()
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Renames in two passes: first every image gets a Temp-prefixed name, then the final name.
    ''' File.Move raises an exception if the target exists, and the first pass frees every final
    ''' name before any is reused. For listing 12, page 3, a .tif file becomes Temp12-0003.tif and
    ''' then 12-0003.tif.
    ''' </summary>
    Public Sub FixFileNames(historicalIndexListingId As Integer, resourcePath As String)
        Dim images As List(Of HistoricalIndexImageEntity) = _historicalIndexDal.Value.GetImagesByParent(historicalIndexListingId)

        For Each img As HistoricalIndexImageEntity In images
            Dim fileInfo As FileInfo = New FileInfo(Path.Combine(resourcePath, IMAGE_DIRECTORY, img.RelativePath, img.FileName))
            Dim tempFileName As String = $"Temp{historicalIndexListingId}-{img.PageNumber.ToString().PadLeft(4, "0"c)}{fileInfo.Extension}"
            File.Move(fileInfo.FullName, Path.Combine(resourcePath, IMAGE_DIRECTORY, img.RelativePath, tempFileName))
            img.FileName = tempFileName

            ' The row is updated right after each move, so the stored FileName matches the file on
            ' disk at every step.
            _historicalIndexDal.Value.UpdateImage(img)
        Next

        For Each img As HistoricalIndexImageEntity In images
            Dim fileInfo As FileInfo = New FileInfo(Path.Combine(resourcePath, IMAGE_DIRECTORY, img.RelativePath, img.FileName))
            Dim finalFileName As String = $"{historicalIndexListingId}-{img.PageNumber.ToString().PadLeft(4, "0"c)}{fileInfo.Extension}"
            File.Move(fileInfo.FullName, Path.Combine(resourcePath, IMAGE_DIRECTORY, img.RelativePath, finalFileName))
            img.FileName = finalFileName

            _historicalIndexDal.Value.UpdateImage(img)
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Function GetListingsCount() As Integer
        Return _historicalIndexDal.Value.GetListingsCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Function GetExportMax(args As ExportHistoricalIndexArgs) As Integer
        ' Uses the same selection as ExportHistoricalIndex. The total is the sum of the image
        ' counts under each selected listing, and folders are not counted.
        Dim exportMax As Integer
        Dim criteria As New HistoricalIndexCriteria()
        criteria.IncludeRestricted = args.IncludeRestricted

        If args.HistoricalIndexId.HasValue Then
            criteria.HistoricalIndexID = args.HistoricalIndexId.Value
        Else
            criteria.OnlyTopLevelItems = True
        End If

        Dim listings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(criteria)
        criteria.OnlyTopLevelItems = False

        For Each listing As HistoricalIndexListingEntity In listings
            criteria.ParentIdFilter = listing.HistoricalIndexListingId
            exportMax += _RecurseHistoricalIndexEntitiesForExportMaxCount(criteria)
        Next

        Return exportMax
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Function GetImagesCount() As Integer
        Return _historicalIndexDal.Value.GetImagesCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Function IsNameUsed(parentID? As Integer, historicalIndexId As Integer, nameToCheck As String) As Boolean
        Return _historicalIndexDal.Value.IsNameUsed(parentID, historicalIndexId, nameToCheck)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Sub TruncateTables()
        _historicalIndexDal.Value.TruncateTables()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
        _historicalIndexDal.Value.UpdateRemovedFlag(historicalIndexId, removed)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, isPrivate As Boolean)
        _historicalIndexDal.Value.UpdateRestrictedFlag(historicalIndexId, isPrivate)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Dal)>
    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
        _historicalIndexDal.Value.UpdateHistoricalIndexItemName(historicalIndexId, name)
    End Sub

    Public Sub UpdateHistoricalIndexLastModified(historicalIndexId As Integer)
        _historicalIndexDal.Value.UpdateHistoricalIndexLastModified(historicalIndexId)
    End Sub

    Private Function _GetHistoricalIndexParentPath(parentId As Integer) As String
        Dim fullpath As String = String.Empty
        ' Walks up the parent chain and prepends each ancestor's cleaned name. It stops at a
        ' listing with no ParentId or at an id that returns Nothing. For parent 7 ("B", whose
        ' parent is 3) and 3 ("A", top level), the result is "A\B".
        Dim pid? As Integer = parentId

        Do While pid.HasValue
            Dim parent As HistoricalIndexListingEntity = _historicalIndexDal.Value.GetListingEntity(pid.Value)

            If parent Is Nothing = False Then
                pid = parent.ParentId
                fullpath = Path.Combine(parent.Name.ReplaceInvalidWindowsCharacters("_"), fullpath)
            Else
                Exit Do
            End If
        Loop

        Return fullpath
    End Function

#Region " Private Methods "
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initializations)>
    Private Sub _InitializeDals()
        ' The factory lambdas call instance methods, so each DAL is built on first access with the
        ' connection string in place at that time.
        _historicalIndexDal = New Lazy(Of HistoricalIndexDal)(Function() _LoadHistoricalIndexDal())
        _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initializations)>
    Private Function _LoadHistoricalIndexDal() As HistoricalIndexDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New HistoricalIndexDal()
        End If

        Return New HistoricalIndexDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initializations)>
    Private Function _LoadOptionsDal() As OptionsDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New OptionsDal()
        End If

        Return New OptionsDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Recursion)>
    Private Sub _RecurseHistoricalIndexEntitiesForExport(criteria As HistoricalIndexCriteria, basePath As String)
        ' Requires ParentIdFilter to be set, and every caller sets it before the call. It is kept
        ' in a local because the child loop below overwrites the shared criteria.
        Dim parentId As Integer = criteria.ParentIdFilter.Value
        ' The resource path is read from the options DAL again on each recursive call.
        Dim resourcePath As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("resource_path"))
        Dim imageDirectory As String = Path.Combine(resourcePath, IMAGE_DIRECTORY)
        ' The selected listing id is saved and then cleared, so the child query filters by parent
        ' only. Nested calls therefore see Nothing, and only the first call can use the fallback
        ' below.
        Dim historicalIndexId As Integer? = criteria.HistoricalIndexID
        criteria.HistoricalIndexID = Nothing

        Dim listings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(criteria)
        Dim subpath As String

        For Each listing As HistoricalIndexListingEntity In listings
            subpath = Path.Combine(basePath, listing.Name.ReplaceInvalidWindowsCharacters("_"))
            Directory.CreateDirectory(subpath)
            criteria.ParentIdFilter = listing.HistoricalIndexListingId
            _RecurseHistoricalIndexEntitiesForExport(criteria, subpath)
        Next

        ' Get images for this level
        Dim images As List(Of HistoricalIndexImageEntity) = _historicalIndexDal.Value.GetImagesByParent(parentId)

        ' When this level has no images by parent, images attached directly to the selected
        ' listing are used instead.
        If images.Count = 0 AndAlso historicalIndexId.HasValue Then
            images = _historicalIndexDal.Value.GetImagesByHistoricalIndex(historicalIndexId.Value)
        End If

        For Each image As HistoricalIndexImageEntity In images
            Dim imageFilePath As String = Path.Combine(imageDirectory, image.RelativePath, image.FileName)
            Dim name As String = _historicalIndexDal.Value.GetHistoricalIndexName(image.HistoricalIndexListingId)
            ' The output name joins the second-to-last backslash segment of RelativePath, the
            ' listing name and a four-digit page. For "Vol1\Box2\", the split gives
            ' "Vol1","Box2","", so with name "Map" and page 7 the result is Box2-Map-0007.tif.
            ' RelativePath must contain at least one backslash.
            Dim relativePathItems As String() = image.RelativePath.Split(New Char() {"\"c})
            Dim imageFileName As String = $"{relativePathItems(relativePathItems.Length - 2).ReplaceInvalidWindowsCharacters("_")}-{name.ReplaceInvalidWindowsCharacters("_")}-{image.PageNumber.ToString("D4")}"
            Dim fileInfo As New FileInfo(imageFilePath)
            Dim outputFilePath As String = Path.Combine(basePath, $"{imageFileName}{fileInfo.Extension}")

            If Directory.Exists(basePath) = False Then
                Directory.CreateDirectory(basePath)
            End If

            ' Source files missing on disk are skipped. File.Copy here does not overwrite, so a
            ' name already present at outputFilePath raises an exception.
            If File.Exists(imageFilePath) Then
                File.Copy(imageFilePath, outputFilePath)
            End If
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UtilityMethods)>
    Private Sub _TraverseDirectory(di As DirectoryInfo)
        ' Depth-first, so child folders are emptied and removed before their parent is checked.
        For Each diSub As DirectoryInfo In di.GetDirectories()
            _TraverseDirectory(diSub)
        Next

        CleanAllFilesInDirectory(di)

        ' Exceptions from Delete(True) are swallowed, so a folder that cannot be removed stays and
        ' the export goes on.
        If di.GetFiles().Count = 0 Then
            Try
                di.Delete(True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UtilityMethods)>
    Private Sub CleanAllFilesInDirectory(DirectoryToClean As DirectoryInfo)
        For Each file As FileInfo In DirectoryToClean.GetFiles()
            ' Read-only is cleared first because FileInfo.Delete fails on read-only files.
            file.IsReadOnly = False
            file.Delete()
            System.Threading.Thread.Sleep(50)

            ' A progress event carrying 0 is published once per deleted file.
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of HistoricalIndexExportProgressChanged)().Publish(0)
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UtilityMethods)>
    Private Function _RecurseHistoricalIndexEntitiesForExportMaxCount(criteria As HistoricalIndexCriteria) As Integer
        ' Mirrors _RecurseHistoricalIndexEntitiesForExport without touching files. The same
        ' clearing of HistoricalIndexID limits the fallback lookup to the first call.
        Dim parentId As Integer? = criteria.ParentIdFilter
        Dim historicalIndexId As Integer? = criteria.HistoricalIndexID
        criteria.HistoricalIndexID = Nothing
        Dim exportMax As Integer

        Dim listings As List(Of HistoricalIndexListingEntity) = _historicalIndexDal.Value.GetHistoricalIndexEntities(criteria)

        For Each listing As HistoricalIndexListingEntity In listings
            criteria.ParentIdFilter = listing.HistoricalIndexListingId
            exportMax += _RecurseHistoricalIndexEntitiesForExportMaxCount(criteria)
        Next

        Dim images As List(Of HistoricalIndexImageEntity) = _historicalIndexDal.Value.GetImagesByParent(parentId.Value)

        If images.Count = 0 AndAlso historicalIndexId.HasValue Then
            images = _historicalIndexDal.Value.GetImagesByHistoricalIndex(historicalIndexId.Value)
        End If

        ' This level's images are added after the totals of all its child levels.
        exportMax += images.Count

        Return exportMax
    End Function
#End Region

End Class
End Namespace
