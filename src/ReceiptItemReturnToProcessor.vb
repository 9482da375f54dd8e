' Forwards receipt-item return-to operations straight to a ReceiptItemReturnToDal, with no logic
' of its own. Unlike the lazy pattern used elsewhere, the DAL is created eagerly in whichever
' constructor runs. Arguments and results pass through unchanged.
Imports DocuProCommon.Entities
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon

Namespace Processors
    Public Class ReceiptItemReturnToProcessor
        ''' <summary>
        ''' ReadOnly and set only in the constructors, so each processor keeps one DAL for its whole
        ''' life.
        ''' </summary>
        Private ReadOnly _receiptItemReturnToDal As ReceiptItemReturnToDal

#Region "Constructors"
        ''' <summary>
        ''' Creates a new ReceiptItemReturnToProcessor and loads the Data Access Layer (DAL)
        ''' with its default connectivity.
        ''' </summary>
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New()
            _receiptItemReturnToDal = New ReceiptItemReturnToDal()
        End Sub

        ''' <summary>
        ''' Creates a new ReceiptItemReturnToProcessor and injects the database connection
        ''' string into the DAL.
        ''' </summary>
        ''' <param name="connectionString">Database connection information</param>
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New(connectionString As String)
            ' The connection string is handed over as given, with no blank check, so an empty or
            ' whitespace value reaches the DAL unchanged.
            _receiptItemReturnToDal = New ReceiptItemReturnToDal(connectionString)
        End Sub
#End Region

#Region "Public Methods"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function AddReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity) As Integer
            Return _receiptItemReturnToDal.AddReceiptItemReturnTo(returnEntity)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetByReceiptItemId(receiptItemId As Integer) As ReceiptItemReturnToEntity
            Return _receiptItemReturnToDal.GetByReceiptItemId(receiptItemId)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub UpdateReceiptItemReturnTo(returnEntity As ReceiptItemReturnToEntity)
            _receiptItemReturnToDal.UpdateReceiptItemReturnTo(returnEntity)
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub DeleteReceiptItemReturnTo(receiptItemId As Integer)
            ' Deletes by receipt item id, the same key GetByReceiptItemId looks up, not by the
            ' return-to record's own id.
            _receiptItemReturnToDal.DeleteReceiptItemReturnTo(receiptItemId)
        End Sub
#End Region

    End Class
End Namespace
