' Manages book vault records and their image files on disk. Database work goes to a lazily created
' BookVaultDal, and the resource path comes from an OptionsDal. Saves choose between add and
' update by whether the ID is zero, and deleting an image removes its row before its file under
' the resource path's Images folder. Export walks the vault tree from the top-level items or from
' one chosen item, turns items that have children into folders under a book_vault directory,
' copies each image named after its vault item, and can zip the result. GetExportMax walks the
' same tree with the same criteria and counts images, so its total matches the number of progress
' events the export publishes.
Imports System.IO
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Arguments
Imports DocuProCommon.Events
Imports Ionic.Zip

Namespace Processors
    Public Class BookVaultProcessor


#Region "Private Variables"
        ''' <summary>
        ''' Folder under the resource path that holds image files; deletion and export both build
        ''' image paths as resource path, this folder, the image's RelativePath, then FileName.
        ''' </summary>
        Private Const IMAGE_DIRECTORY As String = "Images"

        ''' <summary>
        ''' Built on the first read of .Value, so creating the processor does not touch the
        ''' database.
        ''' </summary>
        Private _bookVaultDal As Lazy(Of BookVaultDal)

        ''' <summary>
        ''' Read only by the export recursion, to look up the resource_path option.
        ''' </summary>
        Private _optionsDal As Lazy(Of OptionsDal)

        ''' <summary>
        ''' Nothing when the parameterless constructor is used, which makes both loaders fall back
        ''' to the DALs' own default constructors.
        ''' </summary>
        Private ReadOnly _connectionString As String
#End Region

#Region "Ctor"
        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Public Sub New(connectionString As String)
            ' The lazy factories read this field only when first evaluated, so the one value set
            ' here serves both DALs.
            _connectionString = connectionString
            _InitializeDals()
        End Sub
#End Region

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Function GetParentId(bookVaultId As Integer) As Integer?
            Return _bookVaultDal.Value.GetParentId(bookVaultId)
        End Function


        ''' <summary>
        ''' An ID of 0 marks an unsaved entity and goes to AddBookVault; any other value updates the
        ''' existing row.
        ''' </summary>
        Public Sub SaveVault(ByRef vaultEntity As BookVaultEntity)
            If vaultEntity.BookVaultID = 0 Then
                _bookVaultDal.Value.AddBookVault(vaultEntity)
            Else
                _bookVaultDal.Value.UpdateBookVault(vaultEntity)
            End If
        End Sub

        ''' <summary>
        ''' Same add-or-update rule as SaveVault, keyed on BookVaultImagesID being 0.
        ''' </summary>
        Public Sub SaveImage(ByRef imageEntity As BookVaultImageEntity)
            If imageEntity.BookVaultImagesID = 0 Then
                _bookVaultDal.Value.AddBookVaultImage(imageEntity)
            Else
                _bookVaultDal.Value.UpdateBookVaultImage(imageEntity)
            End If
        End Sub

        ''' <summary>
        ''' Every image returned by GetImagesByParent goes through DeleteImage, so each loses both
        ''' its row and its file under resourcePath.
        ''' </summary>
        Public Sub DeleteListingImages(ByVal criteria As BookVaultCriteria, ByVal resourcePath As String)
            Dim images = _bookVaultDal.Value.GetImagesByParent(criteria)

            For Each image In images
                DeleteImage(image, resourcePath)
            Next

        End Sub

        ''' <summary>
        ''' The row is deleted first; File.Delete does nothing for a missing file but throws if a
        ''' folder on the path is missing, and by then the row is already gone. Example:
        ''' resourcePath C:\Res, RelativePath A\B and FileName x.tif give C:\Res\Images\A\B\x.tif.
        ''' </summary>
        Public Sub DeleteImage(ByRef imageEntity As BookVaultImageEntity, resourcePath As String)
            _bookVaultDal.Value.DeleteImage(imageEntity)
            System.IO.File.Delete(System.IO.Path.Combine(resourcePath, IMAGE_DIRECTORY, imageEntity.RelativePath, imageEntity.FileName))
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Function GetVaultCount() As Integer
            Return _bookVaultDal.Value.GetVaultCount()
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.DatabaseConnection)>
        Public Sub ExportBookVault(args As ExportBookVaultArgs)
            ' The restricted and inactive filters from args are copied into every child query
            ' below, which keeps the export and GetExportMax looking at the same items.
            Dim bvCriteria = New BookVaultCriteria With {.IncludeRestricted = args.IncludeRestricted, .IncludeInactive = args.IncludeInactive}

            ' A chosen item is fetched on its own and its ID stays in bvCriteria, where the first
            ' recursive call picks it up as the fallback image source; with no item chosen, the
            ' walk starts from top-level items only.
            If args.BookVaultId IsNot Nothing Then
                bvCriteria.BookVaultID = args.BookVaultId
            Else
                bvCriteria.OnlyTopLevelItems = True
            End If

            Dim bookVaultEntities = _bookVaultDal.Value.GetBookVaultEntities(bvCriteria)
            ' Only the first entity's ancestry is used. When one nested item is exported, its
            ' ancestors' names become folders above it, so parents Library then Fiction give
            ' Library\Fiction. Top-level items have no ParentID, so the path stays empty.
            Dim parentPath = If(bookVaultEntities.Any AndAlso bookVaultEntities(0).ParentID.HasValue, _GetBookVaultParentPath(bookVaultEntities(0).ParentID.Value), String.Empty)
            ' Reassigns args.ExportPath, so everything after this line, including the zip step,
            ' works inside book_vault.
            args.ExportPath = System.IO.Path.Combine(args.ExportPath, "book_vault")
            Dim di As DirectoryInfo
            ' A previous export in this folder is cleared first; _TraverseDirectory can remove the
            ' folder itself, which is why it is created again just after.
            If System.IO.Directory.Exists(args.ExportPath) Then
                di = New DirectoryInfo(args.ExportPath)
                _TraverseDirectory(di)
            End If
            System.IO.Directory.CreateDirectory(args.ExportPath)
            di = New DirectoryInfo(args.ExportPath)
            ' From here on, the shared criteria lists children by ParentIdFilter instead of
            ' top-level items.
            bvCriteria.OnlyTopLevelItems = False
            For Each vaultEntity In bookVaultEntities
                ' The same bvCriteria object goes into the recursion, which changes its
                ' ParentIdFilter and clears its BookVaultID, so the filter is reset for each
                ' starting item.
                bvCriteria.ParentIdFilter = vaultEntity.BookVaultID

                Dim directoryEntries = _bookVaultDal.Value.GetBookVaultEntities(New BookVaultCriteria With {.ParentIdFilter = bvCriteria.ParentIdFilter,
                                                                                                            .IncludeInactive = bvCriteria.IncludeInactive,
                                                                                                            .IncludeRestricted = bvCriteria.IncludeRestricted})

                Dim directoryPath As String
                ' Both branches build the same folder. Directory.CreateDirectory also creates any
                ' missing parentPath folders and does nothing when the folder already exists, so
                ' every starting item gets its own folder whether or not it has children.
                If directoryEntries.Any() Then
                    directoryPath = System.IO.Path.Combine(args.ExportPath, parentPath, vaultEntity.Name.ReplaceInvalidWindowsCharacters("_"))
                    System.IO.Directory.CreateDirectory(directoryPath)
                Else
                    directoryPath = System.IO.Path.Combine(args.ExportPath, parentPath, vaultEntity.Name.ReplaceInvalidWindowsCharacters("_"))
                    If Not System.IO.Directory.Exists(directoryPath) Then System.IO.Directory.CreateDirectory(directoryPath)
                End If

                _RecurseBookVaultEntitiesForExport(bvCriteria, directoryPath)
            Next

            If args.CreateZip Then
                Using zipFile As New ZipFile
                    ' The name carries the current date, so a second export on the same day saves
                    ' to the same file name.
                    Dim zipFileName As String = String.Format("BookVaultExport_{0}.zip", Now.ToString("yyyyMMdd"))

                    ' Names of .zip files already at the top of the export folder are gathered
                    ' before the folder is added, then passed to RemoveEntries.
                    Dim filesToRemove = di.GetFiles().Where(Function(fileInfo) fileInfo.Extension.Equals(".zip", StringComparison.OrdinalIgnoreCase)).Select(Function(fileInfo) fileInfo.Name).ToList()
                    ' Entries are placed under a book_vault folder inside the archive.
                    zipFile.AddDirectory(args.ExportPath, "book_vault")
                    zipFile.RemoveEntries(filesToRemove)
                    zipFile.Save(Path.Combine(args.ExportPath, zipFileName))

                    ' Once the zip is saved, each subfolder has its TIFF files (*.tif* matches
                    ' .tif and .tiff) deleted and is then removed recursively, followed by the
                    ' top-level TIFF files, leaving the zip in the export folder.
                    For Each dir As DirectoryInfo In di.GetDirectories()
                        For Each file As FileInfo In dir.GetFiles("*.tif*")
                            file.Delete()
                        Next
                        dir.Delete(True)
                    Next

                    For Each file As FileInfo In di.GetFiles("*.tif*")
                        file.Delete()
                    Next
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Repeats ExportBookVault's criteria setup and walk, but sums image entities instead of
        ''' copying them. Example: two top-level items whose walks find 3 and 5 images return 8.
        ''' </summary>
        Public Function GetExportMax(args As ExportBookVaultArgs) As Integer
            Dim total As Integer
            Dim bvCriteria = New BookVaultCriteria With {.IncludeRestricted = args.IncludeRestricted, .IncludeInactive = args.IncludeInactive}

            If args.BookVaultId IsNot Nothing Then
                bvCriteria.BookVaultID = args.BookVaultId
            Else
                bvCriteria.OnlyTopLevelItems = True
            End If
            Dim bookVaultEntities = _bookVaultDal.Value.GetBookVaultEntities(bvCriteria)
            ' Cleared after the first query so recursive calls list children by ParentIdFilter.
            bvCriteria.OnlyTopLevelItems = False
            For Each bookEntity In bookVaultEntities
                bvCriteria.ParentIdFilter = bookEntity.BookVaultID
                total += _RecurseBookVaultEntitiesForExportMaxCount(bvCriteria)
            Next

            Return total

        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Function GetImagesCount() As Integer
            Return _bookVaultDal.Value.GetImagesCount()
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Function HasActiveChildren(bookVaultId As Integer) As Boolean
            Return _bookVaultDal.Value.HasActiveChildren(bookVaultId)
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Function IsNameUsed(parentID As Integer?, bookVaultID As Integer, nameToCheck As String) As Boolean
            Return _bookVaultDal.Value.IsNameUsed(parentID, bookVaultID, nameToCheck)
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Sub TruncateTables()
            _bookVaultDal.Value.TruncateTables()
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Sub UpdateRemovedFlag(bookVaultID As Integer, removed As Boolean)
            _bookVaultDal.Value.UpdateRemovedFlag(bookVaultID, removed)
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Sub UpdateRestrictedFlag(bookVaultId As Integer, isPrivate As Boolean)
            _bookVaultDal.Value.UpdateRestrictedFlag(bookVaultId, isPrivate)
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.SimpleDelegate)>
        Public Sub UpdateBookVaultItemName(bookVaultID As Integer, name As String)
            _bookVaultDal.Value.UpdateBookVaultItemName(bookVaultID, name)
        End Sub


#Region "Private Methods"
        ''' <summary>
        ''' Climbs from parentId toward the root one lookup at a time, putting each ancestor's name
        ''' in front of the path built so far. Example: Fiction, whose parent Library has no
        ''' ParentID, yields Fiction, then Library\Fiction. A missing entity stops the climb and
        ''' keeps the path found so far.
        ''' </summary>
        Private Function _GetBookVaultParentPath(parentId As Integer) As String
            Dim path As String = String.Empty
            Dim pId As Integer? = parentId

            While pId.HasValue
                Dim bookVaultEntity = _bookVaultDal.Value.GetBookVaultEntity(pId.Value)
                If bookVaultEntity Is Nothing Then
                    Exit While
                Else
                    pId = bookVaultEntity.ParentID
                    path = System.IO.Path.Combine(bookVaultEntity.Name.ReplaceInvalidWindowsCharacters("_"), path)
                End If
            End While

            Return path
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Sub _InitializeDals()
            _bookVaultDal = New Lazy(Of BookVaultDal)(Function() _LoadBookVaultDal())
            _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Function _LoadBookVaultDal() As BookVaultDal
            ' A blank or whitespace-only string counts as no connection string.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New BookVaultDal()
            Else
                Return New BookVaultDal(_connectionString)
            End If
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Function _LoadOptionsDal() As OptionsDal
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New OptionsDal()
            Else
                Return New OptionsDal(_connectionString)
            End If
        End Function


        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.DatabaseConnection)>
        Private Sub _RecurseBookVaultEntitiesForExport(criteria As BookVaultCriteria, basePath As String)
            Dim parentFilter As Integer = criteria.ParentIdFilter
            ' The resource path is read again on every call, including each recursive one.
            Dim resourcePath As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("resource_path"))
            Dim imagePath As String = Path.Combine(resourcePath, IMAGE_DIRECTORY)
            ' A BookVaultID left in criteria is kept as the fallback image source and then
            ' cleared, so the next query lists children rather than one item; recursive calls
            ' therefore find Nothing here.
            Dim parentId = criteria.BookVaultID
            criteria.BookVaultID = Nothing

            Dim bookVaultEntities = _bookVaultDal.Value.GetBookVaultEntities(criteria)

            For Each bookVaultEntity In bookVaultEntities
                Dim exportPath As String
                Dim directoryEntries = _bookVaultDal.Value.GetBookVaultEntities(New BookVaultCriteria With {.ParentIdFilter = bookVaultEntity.BookVaultID,
                                                                                                            .IncludeInactive = criteria.IncludeInactive,
                                                                                                            .IncludeRestricted = criteria.IncludeRestricted})

                ' A child with no children of its own gets no folder at this point.
                If directoryEntries.Any Then
                    exportPath = Path.Combine(basePath, bookVaultEntity.Name.ReplaceInvalidWindowsCharacters("_"))
                    Directory.CreateDirectory(exportPath)
                    criteria.ParentIdFilter = bookVaultEntity.BookVaultID
                    _RecurseBookVaultEntitiesForExport(criteria, exportPath)
                End If
            Next

            ' Restores the filter that the recursive calls replaced, so images are fetched for
            ' this level and not for the last child visited.
            criteria.ParentIdFilter = parentFilter
            Dim bookVaultImageEntities = _bookVaultDal.Value.GetImagesByParent(criteria)

            ' When nothing is found by parent and an item ID was captured, that item's own images
            ' are used instead.
            If bookVaultImageEntities.Count = 0 AndAlso parentId IsNot Nothing Then
                bookVaultImageEntities = _bookVaultDal.Value.GetImagesByBookVault(parentId)
            End If

            For Each bookVaultImageEntity In bookVaultImageEntities
                Dim imageFile = Path.Combine(imagePath, bookVaultImageEntity.RelativePath, bookVaultImageEntity.FileName)
                Dim bookVaultName = _bookVaultDal.Value.GetBookVaultName(bookVaultImageEntity.BookVaultID)
                Dim fileInfo = New FileInfo(imageFile)
                ' The copy is named after its vault item plus the source extension, so item
                ' Chapter 1 with source scan.tif becomes Chapter 1.tif in basePath; File.Copy
                ' without overwrite throws if that name already exists there.
                Dim exportDestination = Path.Combine(basePath, String.Format("{0}{1}", bookVaultName.ReplaceInvalidWindowsCharacters("_"), fileInfo.Extension))

                If Not Directory.Exists(basePath) Then
                    Directory.CreateDirectory(basePath)
                End If

                ' A missing source file is skipped, but the event below still fires, so the event
                ' count stays equal to GetExportMax.
                If File.Exists(imageFile) Then
                    File.Copy(imageFile, exportDestination)
                End If

                ' One event per image entity, always carrying 0.
                DocuProEventAggregator.GetEvent(Of BookVaultExportProgressChanged).Publish(0)
            Next
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.DatabaseConnection)>
        Private Sub _TraverseDirectory(di As DirectoryInfo)

            For Each directory As DirectoryInfo In di.GetDirectories()
                _TraverseDirectory(directory)
            Next

            CleanAllFilesInDirectory(di)

            If di.GetFiles().Count = 0 Then
                Try
                    di.Delete(True)
                Catch ex As Exception

                End Try
            End If

        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Sub CleanAllFilesInDirectory(DirectoryToClean As DirectoryInfo)
            Dim files As FileInfo()

            files = DirectoryToClean.GetFiles()

            For Each file As FileInfo In files

                file.IsReadOnly = False
                file.Delete()

                Threading.Thread.Sleep(50)

            Next

        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.DatabaseConnection)>
        Private Function _RecurseBookVaultEntitiesForExportMaxCount(criteria As BookVaultCriteria) As Integer
            Dim total As Integer
            Dim parentFilter As Integer = criteria.ParentIdFilter
            Dim resourcePath As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("resource_path"))
            Dim parentId = criteria.BookVaultID
            criteria.BookVaultID = Nothing

            Dim bookVaultEntities = _bookVaultDal.Value.GetBookVaultEntities(criteria)

            For Each bookVaultEntity In bookVaultEntities
                Dim directoryEntries = _bookVaultDal.Value.GetBookVaultEntities(New BookVaultCriteria With {.ParentIdFilter = bookVaultEntity.BookVaultID,
                                                                                                            .IncludeInactive = criteria.IncludeInactive,
                                                                                                            .IncludeRestricted = criteria.IncludeRestricted})

                If directoryEntries.Any Then

                    criteria.ParentIdFilter = bookVaultEntity.BookVaultID
                    total += _RecurseBookVaultEntitiesForExportMaxCount(criteria)
                End If
            Next

            ' Restored before the image query, as in the export recursion, so the counts line up
            ' with the published events.
            criteria.ParentIdFilter = parentFilter
            Dim bookVaultImageEntities = _bookVaultDal.Value.GetImagesByParent(criteria)

            If bookVaultImageEntities.Count = 0 AndAlso parentId IsNot Nothing Then
                bookVaultImageEntities = _bookVaultDal.Value.GetImagesByBookVault(parentId)
            End If

            total += bookVaultImageEntities.Count

            Return total

        End Function

#End Region

    End Class
End Namespace
