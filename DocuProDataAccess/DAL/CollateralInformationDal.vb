Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Reads the collateral rows recorded for documents.
    ''' </summary>
    Public Class CollateralInformationDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The collateral of the documents, by document and entry.
        ''' </summary>
        Public Function GetCollateralInformationByDocumentId(documentIds As List(Of Integer)) As List(Of CollateralInformation)
            Using context = CreateContext()
                ' Contains becomes an SQL IN list, so an empty list returns no rows. Ordering by
                ' id keeps each document's rows in insertion order.
                Return context.Set(Of CollateralInformation)().AsNoTracking().Where(Function(c) documentIds.Contains(c.DocumentId)).
                    OrderBy(Function(c) c.DocumentId).ThenBy(Function(c) c.CollateralInformationId).ToList()
            End Using
        End Function
    End Class
End Namespace
