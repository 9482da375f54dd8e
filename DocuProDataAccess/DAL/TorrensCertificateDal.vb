Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Like the other DAL classes, each method uses a fresh context that is disposed before it
    ''' returns.
    ''' </summary>
    Public Class TorrensCertificateDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Sub AddTorrensCertificateEntity(certificateToAdd As TorrensCertificateEntity)
            SaveEntity(certificateToAdd, EntityState.Added)
        End Sub

        Public Function GetCertificateTypesForSelection() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' The sort by name runs in the database, then the items are projected in memory,
                ' since each item is built through its constructor.
                Return context.Set(Of TorrensCertificateTypeEntity)().OrderBy(Function(t) t.Name).AsEnumerable().
                    Select(Function(t) New StandardComboBoxItem(t.CertificateTypeId, t.Name)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The id of the certificate with that number, 0 when there is none.
        ''' </summary>
        Public Function GetCertificateID(certificateNumber As String) As Integer
            Using context = CreateContext()
                ' Only the id column is selected, so no certificate entity is materialized.
                Return context.Set(Of TorrensCertificateEntity)().Where(Function(c) c.CertificateNumber = certificateNumber).Select(Function(c) c.CertificateId).FirstOrDefault()
            End Using
        End Function

        Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes
            Using context = CreateContext()
                ' An unknown type id leaves FirstOrDefault with its default, which the cast turns
                ' into the enum member whose value is 0.
                Return CType(context.Set(Of TorrensCertificateTypeEntity)().Where(Function(t) t.CertificateTypeId = certificateTypeId).
                    Select(Function(t) t.InternalType).FirstOrDefault(), TorrensCertificateInternalTypes)
            End Using
        End Function
    End Class
End Namespace
