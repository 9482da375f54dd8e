' Sits in front of a county document data-access object and creates it lazily, from an explicit
' connection string or from the object's own default. Lookups first try the link to a DocumentPro
' id and fall back to natural keys: document number and department, or parent and name. The update
' methods save the parent record first, then read back its stored images and reconcile them
' against the incoming list. Each stored image with no incoming match loses its record and its
' file on disk, and the response reports the count and any file error. Both constructors must run
' _InitializeDals, because every member goes through the lazy holder.
Imports DocuProDataAccess
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Core.Attributes
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Entities.iDocCounty
Imports DocuProCommon.iDocSync
Imports System.IO
Imports System.Transactions
Imports DocuProCommon.Enums
Imports System.Collections.Generic

Namespace Processors
Public Class iDocCountyProcessor

    ''' <summary>
    ''' Leaves _connectionString as Nothing, so the data-access object is built with its
    ''' parameterless constructor.
    ''' </summary>
    <ExcludeFromCodeCoverage()>
    Public Sub New()
        _InitializeDals()
    End Sub
    ''' <summary>
    ''' Not set until _InitializeDals runs. The data-access object is created once, on the first
    ''' .Value read, not in the constructor.
    ''' </summary>
    Private _iDocCountyDal As Lazy(Of iDocCountyDal)
    ''' <summary>
    ''' A value that is empty or only whitespace counts the same as no value in _LoadiDocCountyDal.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' The readonly field can only be set here. The lazy factory reads it when .Value is first
    ''' touched, not when the holder is built.
    ''' </summary>
    <ExcludeFromCodeCoverage()>
    Public Sub New(ByVal connectionString As String)
        Me._connectionString = connectionString
        _InitializeDals()
    End Sub

    ''' <summary>
    ''' Shared by both constructors. Without it, the first .Value access in any member throws a
    ''' NullReferenceException.
    ''' </summary>
    <ExcludeFromCodeCoverage()>
    Private Sub _InitializeDals()
        _iDocCountyDal = New Lazy(Of iDocCountyDal)(Function() _LoadiDocCountyDal())
    End Sub

    ''' <summary>
    ''' Chooses which data-access constructor to use, based on whether a non-blank connection string
    ''' was supplied.
    ''' </summary>
    <ExcludeFromCodeCoverage()>
    Private Function _LoadiDocCountyDal() As iDocCountyDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New iDocCountyDal()
        Else
            Return New iDocCountyDal(_connectionString)
        End If
    End Function

    ''' <summary>
    ''' Tries the link to the DocumentPro id first. It uses number and department only when that
    ''' lookup gives Nothing, so the result can still be Nothing.
    ''' </summary>
    Public Function GetDocument(ByVal documentProDocumentId As Integer, ByVal documentNumber As String, ByVal departmentName As String) As DocumentEntity
        Dim iDocCountyDocument = _iDocCountyDal.Value.GetDocumentByDocumentProID(documentProDocumentId)

        If iDocCountyDocument Is Nothing Then
            iDocCountyDocument = _iDocCountyDal.Value.GetDocument(documentNumber, departmentName)
        End If

        Return iDocCountyDocument
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when no date is given. In that case the data-access
    ''' object is not even created.
    ''' </summary>
    Public Function GetDocumentsForDocumentAlerts(ByVal lastAlertDate As Date?) As List(Of DocumentEntity)
        Dim iDocCountyDocuments As New List(Of DocumentEntity)

        If lastAlertDate.HasValue = True Then
            iDocCountyDocuments = _iDocCountyDal.Value.GetDocumentsForDocumentAlerts(lastAlertDate.Value)
        End If

        Return iDocCountyDocuments
    End Function

    ''' <summary>
    ''' Here 0 means "not found" from the id lookup and sets off the fallback on number and
    ''' department.
    ''' </summary>
    Public Function GetDocumentId(ByVal documentNumber As String, ByVal departmentName As String, ByVal documentProDocumentId As Integer) As Integer
        Dim iDocCountyDocumentId = _iDocCountyDal.Value.GetDocumentIdByDocumentProID(documentProDocumentId)

        If iDocCountyDocumentId = 0 Then
            iDocCountyDocumentId = _iDocCountyDal.Value.GetDocumentId(documentNumber, departmentName)
        End If

        Return iDocCountyDocumentId
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function GetDocumentImages(ByVal iDocDocumentID As Integer) As List(Of ImageEntity)
        Return _iDocCountyDal.Value.GetDocumentImages(iDocDocumentID)
    End Function

    ''' <summary>
    ''' Same two-step lookup as GetDocument. A Nothing parentId is passed on to the fallback
    ''' unchanged.
    ''' </summary>
    Public Function GetHistoricalIndexListing(ByVal documentProListingId As Integer, ByVal parentId As Integer?, ByVal name As String) As HistoricalIndexEntity
        Dim iDocCountyHIListing = _iDocCountyDal.Value.GetHistoricalIndexListingByDocumentProListingId(documentProListingId)

        If iDocCountyHIListing Is Nothing Then
            iDocCountyHIListing = _iDocCountyDal.Value.GetHistoricalIndexListing(parentId, name)
        End If

        Return iDocCountyHIListing
    End Function

    ''' <summary>
    ''' The fallback takes name before parentId, the reverse of the order used in
    ''' GetHistoricalIndexListing.
    ''' </summary>
    Public Function GetHistoricalIndexListingId(ByVal documentProListingId As Integer, ByVal parentId As Integer?, ByVal name As String) As Integer
        Dim iDocCountyHIListingId = _iDocCountyDal.Value.GetHistoricalIndexListingIdByDocumentProID(documentProListingId)

        If iDocCountyHIListingId = 0 Then
            iDocCountyHIListingId = _iDocCountyDal.Value.GetHistoricalIndexListingId(name, parentId)
        End If

        Return iDocCountyHIListingId
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function GetImage(ByVal iDocDocumentId As Integer, ByVal relativePath As String, ByVal filename As String, ByVal pageNumber As Integer) As ImageEntity
        Return _iDocCountyDal.Value.GetImage(iDocDocumentId, relativePath, filename, pageNumber)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function GetHistoricalIndexImage(ByVal historicalIndexId As Integer, ByVal relativePath As String, ByVal filename As String) As HistoricalIndexImageEntity
        Return _iDocCountyDal.Value.GetHistoricalIndexImage(historicalIndexId, relativePath, filename)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub InsertDocument(ByVal iDocDocument As DocumentEntity)
        _iDocCountyDal.Value.InsertDocument(iDocDocument)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub InsertHistoricalIndexListing(ByVal iDocHIListing As HistoricalIndexEntity)
        _iDocCountyDal.Value.InsertHistoricalIndexListing(iDocHIListing)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub InsertImage(ByVal iDocImage As ImageEntity)
        _iDocCountyDal.Value.InsertImage(iDocImage)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub InsertHistoricalIndexImage(ByVal historicalIndexImageEntity As HistoricalIndexImageEntity)
        _iDocCountyDal.Value.InsertHistoricalIndexImage(historicalIndexImageEntity)
    End Sub


    ''' <summary>
    ''' Passes through whatever string the data-access call returns.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function RemoveDocumentAndRelatedRecords(ByVal iDocDocumentID As Integer) As String
        Return _iDocCountyDal.Value.RemoveDocumentAndRelatedRecords(iDocDocumentID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub RemoveImageRecord(ByVal imageId As Integer)
        _iDocCountyDal.Value.RemoveImageRecord(imageId)
    End Sub

    Public Sub SetOption(ByVal optionKey As String, ByVal optionValue As String)
        _iDocCountyDal.Value.SetOption(optionKey, optionValue)
    End Sub

    ''' <summary>
    ''' Only removes stored images. Incoming images that have no stored match are not inserted here.
    ''' For example, with a.tif and b.tif page 1 stored and only a.tif page 1 incoming, the b.tif
    ''' record is removed and ImagesRemoved ends at 1.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function UpdateDocument(ByVal iDocDocument As DocumentEntity, ByVal images As List(Of DocumentImage), ByVal countyImagePath As String) As UpdateIDMParentObjectResponse
        Dim response As New UpdateIDMParentObjectResponse()
        _iDocCountyDal.Value.UpdateDocument(iDocDocument)

        ' Images are read after the document update, so the reconciliation works on what is stored
        ' after the save.
        Dim iDocImages = _iDocCountyDal.Value.GetDocumentImages(iDocDocument.DocumentId)
        For Each iDocImage In iDocImages
            ' A match needs the same file name, compared case-sensitively, and the same page. A
            ' stored image without a page number matches none, and more than one matching
            ' incoming image throws.
            Dim docuProImage = images.SingleOrDefault(Function(image) image.Filename.Equals(iDocImage.Filename) AndAlso iDocImage.PageNumber.Equals(CInt(image.Page)))

            ' The record is removed before the file is deleted. If the deletion fails, the record
            ' stays gone and the loop goes on.
            If docuProImage Is Nothing Then
                _iDocCountyDal.Value.RemoveImageRecord(iDocImage.ImageId)
                response.ImagesRemoved += 1

                ' The full path is built from the county image root, the stored relative path and
                ' the file name.
                Dim fullFilePath = System.IO.Path.Combine(countyImagePath, iDocImage.RelativePath, iDocImage.Filename)
                ' A file already missing from disk is skipped without setting an error.
                If File.Exists(fullFilePath) Then
                    Try
                        File.Delete(fullFilePath)
                    Catch ex As Exception
                        ' Each failure overwrites the previous message, so only the last failed
                        ' deletion is reported.
                        response.ErrorMessage = String.Format("Unable to remove file {0} from file system. Error message: {1}", fullFilePath, ex.ToString())
                    End Try
                End If
            End If
        Next

        Return response
    End Function

    ''' <summary>
    ''' Same reconcile-and-delete flow as UpdateDocument, applied to a historical index listing and
    ''' its images.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Function UpdateHistoricalListing(ByVal hiEntity As HistoricalIndexEntity, ByVal images As List(Of HistoricalIndexImage), ByVal countyImagePath As String) As UpdateIDMParentObjectResponse
        Dim response As New UpdateIDMParentObjectResponse()
        _iDocCountyDal.Value.UpdateHistoricalListing(hiEntity)

        Dim iDocImages = _iDocCountyDal.Value.GeHistoricalIndextImages(hiEntity.HistoricalIndexId)
        For Each iDocImage In iDocImages
            ' Uses the same matching rule as documents: case-sensitive file name plus page. More
            ' than one matching incoming image makes SingleOrDefault throw.
            Dim docuProImage = images.SingleOrDefault(Function(image) image.Filename.Equals(iDocImage.Filename) AndAlso CInt(image.Page) = iDocImage.PageNumber)

            If docuProImage Is Nothing Then
                ' Removed by its historical index image id. The count goes up even if the file
                ' deletion below fails.
                _iDocCountyDal.Value.RemoveHistoricalIndexImageRecord(iDocImage.HistoricalIndexImageId)
                response.ImagesRemoved += 1

                Dim fullFilePath = System.IO.Path.Combine(countyImagePath, iDocImage.RelativePath, iDocImage.Filename)
                If File.Exists(fullFilePath) Then
                    Try
                        File.Delete(fullFilePath)
                    Catch ex As Exception
                        ' As in UpdateDocument, a later failure replaces an earlier message.
                        response.ErrorMessage = String.Format("Unable to remove file {0} from file system. Error message: {1}", fullFilePath, ex.ToString())
                    End Try
                End If
            End If
        Next

        Return response
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub UpdateHistoricalIndexImage(ByVal historicalIndexImageEntity As HistoricalIndexImageEntity)
        _iDocCountyDal.Value.UpdateHistoricalIndexImage(historicalIndexImageEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DalWrapper)>
    Public Sub UpdateImage(ByVal existingImage As ImageEntity)
        _iDocCountyDal.Value.UpdateImage(existingImage)
    End Sub
End Class
End Namespace
