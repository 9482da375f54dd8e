Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' eRecording: rejection reasons, vendors (submitters), ePackages and their rejections, images and documents,
    ''' and the temporary field values of package documents being indexed.
    ''' </summary>
    Public Class ERecordingDal
        Inherits DalBase

        ''' <summary>The status of a package not yet reviewed.</summary>
        Public Const NewPackageStatusId As Integer = 1

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "eRejection reasons"
        ''' <summary>
        ''' The reasons (all, or the one of criteria.ERejectionReasonId) in sort order.
        ''' </summary>
        Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of ERejectionReason)
            Dim id = If(criteria Is Nothing, Nothing, criteria.ERejectionReasonId)
            Using context = CreateContext()
                Dim reasons = context.Set(Of ERejectionReason)().AsNoTracking()
                If id.HasValue Then reasons = reasons.Where(Function(r) r.ERejectionReasonId = id.Value)
                Return reasons.OrderBy(Function(r) r.SortOrder).ThenBy(Function(r) r.Reason).ToList()
            End Using
        End Function

        Public Sub AddERejectionReason(reason As ERejectionReason)
            SaveEntity(reason, EntityState.Added)
        End Sub

        Public Sub UpdateERejectionReason(reason As ERejectionReason)
            SaveEntity(reason, EntityState.Modified)
        End Sub

        Public Sub DeleteERejectionReason(eRejectionReasonId As Integer)
            Using context = CreateContext()
                Dim table = context.Set(Of ERejectionReason)()
                table.RemoveRange(table.Where(Function(r) r.ERejectionReasonId = eRejectionReasonId))
                context.SaveChanges()
            End Using
        End Sub

        Public Function IsERejectionReasonUsedOnEPackage(eRejectionReasonId As Integer) As Boolean
            Return AnyRow(Of EPackageRejectionEntity)(Function(r) r.ERejectionReasonId = eRejectionReasonId)
        End Function

        ''' <summary>
        ''' True when another reason (another id) has the sort order.
        ''' </summary>
        Public Function IsRejectionReasonSortUsed(sortOrder As Integer, eRejectionReasonId As Integer) As Boolean
            Return AnyRow(Of ERejectionReason)(Function(r) r.SortOrder = sortOrder AndAlso r.ERejectionReasonId <> eRejectionReasonId)
        End Function
#End Region

#Region "eVendors"
        Public Function GetEVendorList() As List(Of EVendor)
            Using context = CreateContext()
                Return context.Set(Of EVendor)().AsNoTracking().OrderBy(Function(v) v.VendorName).ToList()
            End Using
        End Function

        Public Function GetEVendorName(vendorCode As String) As String
            Using context = CreateContext()
                Return context.Set(Of EVendor)().Where(Function(v) v.VendorCode = vendorCode).Select(Function(v) v.VendorName).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The id of the vendor with the code, 0 when there is none.
        ''' </summary>
        Public Function GetEVendorID(vendorCode As String) As Integer
            Using context = CreateContext()
                Return context.Set(Of EVendor)().Where(Function(v) v.VendorCode = vendorCode).Select(Function(v) v.EVendorID).FirstOrDefault()
            End Using
        End Function

        Public Function IsEVendorCodeValid(vendorCode As String) As Boolean
            If String.IsNullOrWhiteSpace(vendorCode) Then Return False
            Return AnyRow(Of EVendor)(Function(v) v.VendorCode = vendorCode)
        End Function

        Public Sub AddEVendor(vendor As EVendor)
            SaveEntity(vendor, EntityState.Added)
        End Sub

        Public Sub UpdateEVendor(vendor As EVendor)
            SaveEntity(vendor, EntityState.Modified)
        End Sub

        Public Sub DeleteEVendor(eVendorID As Integer)
            Using context = CreateContext()
                Dim table = context.Set(Of EVendor)()
                table.RemoveRange(table.Where(Function(v) v.EVendorID = eVendorID))
                context.SaveChanges()
            End Using
        End Sub

        Public Function IsVendorUsedInAnyPackages(eVendorID As Integer) As Boolean
            Return AnyRow(Of EPackageEntity)(Function(p) p.EVendorId = eVendorID)
        End Function

        ''' <summary>
        ''' True when another vendor (another id) has the name; a blank name is never used.
        ''' </summary>
        Public Function DoesEVendorNameExist(vendorName As String, eVendorID As Integer) As Boolean
            If String.IsNullOrWhiteSpace(vendorName) Then Return False
            Return AnyRow(Of EVendor)(Function(v) v.VendorName = vendorName AndAlso v.EVendorID <> eVendorID)
        End Function

        Public Function DoesEVendorCodeExist(vendorCode As String, eVendorID As Integer) As Boolean
            If String.IsNullOrWhiteSpace(vendorCode) Then Return False
            Return AnyRow(Of EVendor)(Function(v) v.VendorCode = vendorCode AndAlso v.EVendorID <> eVendorID)
        End Function

        Public Function DoesEVendorUsernameExist(username As String, eVendorID As Integer) As Boolean
            If String.IsNullOrWhiteSpace(username) Then Return False
            Return AnyRow(Of EVendor)(Function(v) v.Username = username AndAlso v.EVendorID <> eVendorID)
        End Function
#End Region

#Region "ePackages"
        Public Function IsPackageNumberUsed(packageNumber As String) As Boolean
            Return AnyRow(Of EPackageEntity)(Function(p) p.PackageNumber = packageNumber)
        End Function

        ''' <summary>
        ''' The id of the vendor's package with the number, 0 when there is none.
        ''' </summary>
        Public Function GetPackageId(packageNumber As String, vendorCode As String) As Integer
            Using context = CreateContext()
                Return (From p In context.Set(Of EPackageEntity)()
                        Join v In context.Set(Of EVendor)() On p.EVendorId Equals v.EVendorID
                        Where p.PackageNumber = packageNumber AndAlso v.VendorCode = vendorCode
                        Select p.EPackageId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The county document the package's document at the sequence became, 0 when none.
        ''' </summary>
        Public Function GetDocumentId(packageId As Integer, sequence As Integer) As Integer
            Using context = CreateContext()
                Return If(context.Set(Of EPackageDocumentEntity)().Where(Function(d) d.EPackageId = packageId AndAlso d.Sequence = sequence).
                    Select(Function(d) d.DocumentId).FirstOrDefault(), 0)
            End Using
        End Function

        Public Sub UpdatePackageStatus(ePackageID As Integer, statusId As Integer)
            Using context = CreateContext()
                For Each package In context.Set(Of EPackageEntity)().Where(Function(p) p.EPackageId = ePackageID)
                    package.StatusId = statusId
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Records the G2G submission on the package the plugin service created under the identifier: its vendor
        ''' and the archived image file.
        ''' </summary>
        Public Sub UpdateG2GFields(packageIdentifier As String, eVendorId As Integer, imageFileName As String)
            Using context = CreateContext()
                For Each package In context.Set(Of EPackageEntity)().Where(Function(p) p.PackageNumber = packageIdentifier)
                    package.EVendorId = eVendorId
                    package.G2GImageFileName = imageFileName
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Deletes the image pages of the packages with the number; with ignoreNewPackages, packages still new keep theirs.
        ''' </summary>
        Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)
            Using context = CreateContext()
                Dim packageIds = context.Set(Of EPackageEntity)().
                    Where(Function(p) p.PackageNumber = ePackageNumber AndAlso Not (ignoreNewPackages AndAlso p.StatusId = NewPackageStatusId)).
                    Select(Function(p) p.EPackageId)
                Dim images = context.Set(Of EPackageImageEntity)()
                images.RemoveRange(images.Where(Function(i) packageIds.Contains(i.EPackageId)))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The page numbers users added to the image of the vendor's package document, in order, as "2,5".
        ''' </summary>
        Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorID As Integer) As String
            Using context = CreateContext()
                Dim pages = (From p In context.Set(Of EPackageEntity)()
                             Join i In context.Set(Of EPackageImageEntity)() On p.EPackageId Equals i.EPackageId
                             Where p.PackageNumber = packageNumber AndAlso p.EVendorId = eVendorID AndAlso i.DocumentSequence = documentSequence AndAlso
                                 i.ImageType = imageType AndAlso i.IsUserAdded
                             Order By i.PageNumber
                             Select i.PageNumber).ToList()
                Return String.Join(",", pages)
            End Using
        End Function

        ''' <summary>
        ''' The number of the package that the package with this number replaced; "" or Nothing at the chain's start.
        ''' </summary>
        Public Function GetPriorRejection(packageNumber As String) As String
            Return GetPriorPackageListing(packageNumber)?.PriorPackageNumber
        End Function

        ''' <summary>
        ''' The package with the number and the number it replaced, Nothing when there is no such package.
        ''' </summary>
        Public Function GetPriorPackageListing(packageNumber As String) As PriorPackage
            Using context = CreateContext()
                Return context.Set(Of EPackageEntity)().Where(Function(p) p.PackageNumber = packageNumber).OrderBy(Function(p) p.EPackageId).
                    Select(Function(p) New PriorPackage With {.EPackageId = p.EPackageId, .PackageNumber = p.PackageNumber, .PriorPackageNumber = p.PriorPackageNumber}).FirstOrDefault()
            End Using
        End Function
#End Region

#Region "ePackage rejections"
        Public Sub AddEPackageRejection(rejection As EPackageRejectionEntity)
            SaveEntity(rejection, EntityState.Added)
        End Sub

        ''' <summary>
        ''' The user name of whoever rejected the package last, Nothing when it was never rejected.
        ''' </summary>
        Public Function GetRejectedByUser(ePackageId As Integer) As String
            Using context = CreateContext()
                Return (From r In context.Set(Of EPackageRejectionEntity)()
                        Join u In context.Users On r.UserId Equals u.UserId
                        Where r.EPackageId = ePackageId
                        Order By r.RejectionDate Descending, r.EPackageRejectionId Descending
                        Select u.UserName).FirstOrDefault()
            End Using
        End Function
#End Region

#Region "Indexing"
        ''' <summary>
        ''' The number of documents waiting at the workflow task.
        ''' </summary>
        Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer
            Using context = CreateContext()
                Return context.Set(Of PendingWorkflowEventEntity)().Count(Function(e) e.TaskId = workflowTaskId)
            End Using
        End Function

        Public Function GetTempERecordingDocumentField(ePackageId As Integer, sequence As Integer, fieldType As ERecordingDocTempFieldTypes) As TemporaryERecordingDocumentFieldEntity
            Using context = CreateContext()
                Return context.Set(Of TemporaryERecordingDocumentFieldEntity)().AsNoTracking().
                    FirstOrDefault(Function(f) f.EPackageId = ePackageId AndAlso f.Sequence = sequence AndAlso f.FieldType = fieldType)
            End Using
        End Function

        ''' <summary>
        ''' Inserts the field (id 0; its new id is written back) or updates it.
        ''' </summary>
        Public Sub SaveTemporaryERecordingDocumentField(tempField As TemporaryERecordingDocumentFieldEntity)
            SaveEntity(tempField, If(tempField.TemporaryERecordingDocumentFieldId = 0, EntityState.Added, EntityState.Modified))
        End Sub
#End Region
    End Class
End Namespace
