Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    Public Class ReceiptItemReturnToDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Inserts the address and returns its new id.
        ''' </summary>
        Public Function AddReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity) As Integer
            ' The returned id is read back from the entity after SaveEntity has run, so the caller
            ' gets whatever value SaveEntity leaves in ReceiptItemReturnToId.
            SaveEntity(returnEntity, EntityState.Added)
            Return returnEntity.ReceiptItemReturnToId
        End Function

        Public Function GetByReceiptItemId(receiptItemId As Integer) As ReceiptItemReturnToEntity
            Using context = CreateContext()
                ' Yields Nothing when the receipt item has no row; if several rows share the id,
                ' only one comes back, and no ordering picks which. The result is detached from
                ' the disposed context.
                Return context.Set(Of ReceiptItemReturnToEntity)().AsNoTracking().FirstOrDefault(Function(r) r.ReceiptItemId = receiptItemId)
            End Using
        End Function

        Public Sub UpdateReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity)
            SaveEntity(returnEntity, EntityState.Modified)
        End Sub

        Public Sub DeleteReceiptItemReturnTo(receiptItemId As Integer)
            Using context = CreateContext()
                Dim table = context.Set(Of ReceiptItemReturnToEntity)()
                ' Every row for the receipt item is removed, not just one. With no matching rows,
                ' SaveChanges has nothing to delete.
                table.RemoveRange(table.Where(Function(r) r.ReceiptItemId = receiptItemId))
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
