' Looks up a business registration id for a document id through a business registration data
' access object that is created lazily. Both constructors call _InitializeDals, which only sets up
' the Lazy wrapper. The data access object is built on the first
' GetBusinessRegistrationIdByDocumentId call, using the connection string if one was supplied.
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
    Public Class BusinessRegistrationProcessor
        ''' <summary>
        ''' Not ReadOnly because it is assigned inside _InitializeDals rather than directly in a
        ''' constructor.
        ''' </summary>
        Private _businessRegistrationDal As Lazy(Of BusinessRegistrationDal)

        ''' <summary>
        ''' Stays Nothing with the parameterless constructor, so the data access object's default
        ''' constructor is used.
        ''' </summary>
        Private ReadOnly _connectionString As String
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Public Sub New()

            ' Initializes data access layers
            _InitializeDals()

        End Sub


        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Public Sub New(connectionString As String)
            _connectionString = connectionString

            ' Initializes data access layers
            _InitializeDals()

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CodedButDontTest)>
        Public Function GetBusinessRegistrationIdByDocumentId(documentId As Integer) As Integer

            Return _businessRegistrationDal.Value.GetBusinessRegistrationIdByDocumentId(documentId)

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Private Sub _InitializeDals()

            ' The lambda reads _connectionString at first use, not at this point.
            _businessRegistrationDal = New Lazy(Of BusinessRegistrationDal)(Function() _LoadBusinessRegistrationDal())


        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Private Function _LoadBusinessRegistrationDal() As BusinessRegistrationDal

            ' Null, empty and whitespace-only strings all fall back to the parameterless
            ' constructor.
            Return If(String.IsNullOrWhiteSpace(_connectionString), New BusinessRegistrationDal(), New BusinessRegistrationDal(_connectionString))

        End Function

    End Class
End Namespace
