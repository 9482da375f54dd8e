Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    Public Class ExportDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' One row per document: its number, recording time and the name of its primary instrument.
        ''' </summary>
        Public Function GetDataForGrantorGranteeCSVExport(documentIds As List(Of Integer)) As List(Of GrantorGranteeExport)
            Using context = CreateContext()
                ' MySQL cannot see an outer table two levels down, so the instrument names are matched here.
                Dim names = (From di In context.Set(Of DocumentInstrumentEntity)()
                             Join i In context.Instruments On di.InstrumentId Equals i.InstrumentId
                             Where documentIds.Contains(di.DocumentId)
                             Order By di.IsPrimary Descending, di.DocumentInstrumentId
                             Select di.DocumentId, i.Name).ToList()
                Return context.Documents.Where(Function(d) documentIds.Contains(d.DocumentId)).AsEnumerable().
                    Select(Function(d) New GrantorGranteeExport With {.DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber, .RecordDateTime = d.DateRecorded,
                        .InstrumentName = names.Where(Function(n) n.DocumentId = d.DocumentId).Select(Function(n) n.Name).FirstOrDefault()}).ToList()
            End Using
        End Function
    End Class
End Namespace
