' Passes checkout, check-in, listing and deletion requests straight through to a CheckoutDal and
' returns its results unchanged. The DAL is created lazily on first use. The connection string
' given to the constructor, if any, decides which CheckoutDal constructor the factory calls.
Imports DocuProDataAccess.DAL
Imports DocuProCommon.POCO
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
Public Class CheckoutProcessor
    Private _checkoutDal As Lazy(Of CheckoutDal)
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which makes the factory fall back
    ''' to the default CheckoutDal.
    ''' </summary>
    Private ReadOnly _connectionString As String

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Public Sub New(connectionString As String)
        ' Stored before the Lazy is set up; the factory reads this field only when Value is first
        ' accessed.
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Private Sub _InitializeDals()
        _checkoutDal = New Lazy(Of CheckoutDal)(AddressOf _LoadCheckoutDal)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Private Function _LoadCheckoutDal() As CheckoutDal
        ' Nothing, an empty string or whitespace alone all select the parameterless CheckoutDal
        ' constructor; any other text is passed through as the connection string.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New CheckoutDal()
        Else
            Return New CheckoutDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function IsCheckedOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As CheckoutResponse
        Return _checkoutDal.Value.IsCheckedOut(itemId, itemType, userId, workstation, applicationId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Sub CheckIn(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        _checkoutDal.Value.CheckIn(itemId, itemType, userId, workstation, applicationId)
    End Sub

    ''' <summary>
    ''' Overload that checks an item in by its id and type alone, without the user, workstation or
    ''' application identifiers that the longer overload passes.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Sub CheckIn(itemId As Integer, itemType As Integer)
        _checkoutDal.Value.CheckIn(itemId, itemType)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function GetCheckouts() As List(Of CheckOutItem)
        Return _checkoutDal.Value.GetCheckouts()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Sub CheckOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
        _checkoutDal.Value.CheckOut(itemId, itemType, userId, workstation, applicationId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Sub DeleteCheckout(checkoutId As Integer)
        _checkoutDal.Value.DeleteCheckout(checkoutId)
    End Sub
End Class
End Namespace
