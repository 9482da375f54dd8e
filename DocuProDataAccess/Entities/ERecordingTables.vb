Imports DocuProCommon.Enums

Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' A package of documents submitted for recording (created by the eRecording plugin service): its number,
    ''' submitter and status, the package it resubmits after a rejection, and for a G2G submission the archived image.
    ''' </summary>
    Public Class EPackageEntity
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property EVendorId As Integer
        ''' <summary>ERecordingDal.NewPackageStatusId while the package has not yet been reviewed.</summary>
        Public Property StatusId As Integer
        ''' <summary>The number of the rejected package this one replaces; "" or Nothing when none.</summary>
        Public Property PriorPackageNumber As String
        Public Property G2GImageFileName As String
    End Class

    ''' <summary>
    ''' A document of an ePackage, by its sequence in the package, and the county document it became.
    ''' </summary>
    Public Class EPackageDocumentEntity
        Public Property EPackageDocumentId As Integer
        Public Property EPackageId As Integer
        Public Property Sequence As Integer
        Public Property DocumentId As Integer?
    End Class

    ''' <summary>
    ''' A page of an ePackage document's image; IsUserAdded marks pages added by a user during review.
    ''' </summary>
    Public Class EPackageImageEntity
        Public Property EPackageImageId As Integer
        Public Property EPackageId As Integer
        Public Property DocumentSequence As Integer
        Public Property ImageType As eRecordingImageTypes
        Public Property PageNumber As Integer
        Public Property IsUserAdded As Boolean
    End Class
End Namespace
