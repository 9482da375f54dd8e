Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    Public Class InstrumentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
            Using context = CreateContext()
                Return context.Instruments.AsNoTracking().FirstOrDefault(Function(i) i.InstrumentId = instrumentId)
            End Using
        End Function
    End Class
End Namespace
