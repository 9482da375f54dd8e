' Every public method forwards its arguments to the matching method of one RelatedDocumentDal and
' returns that result unchanged. Any validation, empty-list handling or database behavior
' therefore comes from the data-access class. The constructor used decides which connection that
' object works with.
Imports DocuProCommon
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Enums

Namespace Processors
Public Class RelatedDocumentProcessor

    ''' <summary>
    ''' Set once by whichever constructor runs and shared by all methods; the class keeps no other
    ''' state.
    ''' </summary>
    Private ReadOnly _relatedDocumentDal As RelatedDocumentDal

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Framework)>
    Public Sub New()

        ' Connection choice is left to RelatedDocumentDal's parameterless constructor.
        _relatedDocumentDal = New RelatedDocumentDal()

    End Sub

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Framework)>
    Public Sub New(ByVal connectionString As String)

        _relatedDocumentDal = New RelatedDocumentDal(connectionString)

    End Sub

#Region "Methods"

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Calls_DB)>
    Public Sub AddRelatedDocumentEntity(ByVal relatedDocument As RelatedDocumentEntity)

        _relatedDocumentDal.AddRelatedDocumentEntity(relatedDocument)

    End Sub

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Calls_DB)>
    Public Function GetRelatedFromDocumentsByDocumentId(ByVal documentIds As List(Of Integer)) As List(Of RelatedFromDocument)

        ' The DAL's list is returned as is; the From and To lookups differ only in which DAL query
        ' they call.
        Return _relatedDocumentDal.GetRelatedFromDocumentsByDocumentId(documentIds)

    End Function

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Calls_DB)>
    Public Function GetRelatedToDocumentsByDocumentId(ByVal documentIds As List(Of Integer)) As List(Of RelatedToDocument)

        Return _relatedDocumentDal.GetRelatedToDocumentsByDocumentId(documentIds)

    End Function

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Calls_DB)>
    Public Function RelatedExists(ByVal documentId As Integer, ByVal relatedId As Integer) As Boolean

        ' The DAL receives the document id first and the related id second, in that order.
        Return _relatedDocumentDal.RelatedExists(documentId, relatedId)

    End Function

    <DocuProCommon.Core.Attributes.ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Calls_DB)>
    Public Sub RemoveRelatedDocumentRecord(ByVal documentId As Integer, ByVal relatedDocNumber As String)

        ' Removal is keyed by the related document's number string, unlike RelatedExists, which
        ' takes an integer id.
        _relatedDocumentDal.RemoveRelatedDocumentRecord(documentId, relatedDocNumber)

    End Sub

#End Region

End Class
End Namespace
