' Gives callers one entry point for user data. It holds a user data layer and a customer data
' layer, both built together in each constructor. Most methods pass straight through to the user
' layer. A few add their own logic: merging a user's e-mail addresses with customer addresses,
' prepending an "All" choice to a selection list, adding a role only when it is missing, and
' recording used addresses by refreshing them or adding them.
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Namespace Processors
Public Class UserProcessor

    Private ReadOnly _userDal As DocuProDataAccess.DAL.UserDal
    ''' <summary>
    ''' Used only by GetUserEmailAddressListing, to fetch every customer e-mail address.
    ''' </summary>
    Private ReadOnly _customerDal As DocuProDataAccess.DAL.CustomerDal

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ContainerCreation)>
    Public Sub New()
        ' Both data layers use their own default connection setup; the overload below hands both
        ' the same connection string.
        _userDal = New DocuProDataAccess.DAL.UserDal
        _customerDal = New DocuProDataAccess.DAL.CustomerDal
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ContainerCreation)>
    Public Sub New(ByVal connectionString As String)
        _userDal = New DocuProDataAccess.DAL.UserDal(connectionString)
        _customerDal = New DocuProDataAccess.DAL.CustomerDal(connectionString)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Sub AddUserEmailAddress(userId As Integer, emailAddress As String)
        _userDal.AddUserEmailAddress(userId, emailAddress)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetUserDepartments(username As String) As List(Of Integer)
        Return _userDal.GetUserDepartments(username)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetUser(userName As String) As UserEntity
        Return _userDal.GetUser(userName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
        Return _userDal.GetUserDepartments(userId)
    End Function

    ''' <summary>
    ''' Builds one sorted list from the user's own addresses plus all customer addresses, where a
    ''' customer entry replaces any user entry with the same text.
    ''' </summary>
    Public Function GetUserEmailAddressListing(userID As Integer) As List(Of EmailAddress)
        Dim userEmailAddresses As List(Of EmailAddress) = _userDal.GetUserEmailAddressListing(userID)
        Dim customerAddresses = _customerDal.GetAllCustomerEmailAddresses()
        userEmailAddresses.RemoveAll(Function(userAddress) customerAddresses.Exists(Function(customerAddress) customerAddress.EmailAddress.Equals(userAddress.EmailAddress, StringComparison.OrdinalIgnoreCase)))
        ' Union also drops items that compare equal under EmailAddress's default equality. The
        ' result is then ordered by address text using the default string comparer.
        Return userEmailAddresses.Union(customerAddresses).OrderBy(Function(x) x.EmailAddress).ToList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetUserId(username As String) As Integer
        Return _userDal.GetUserId(username)
    End Function

    Public Function GetUsersForSelection(userCriteria As UserCriteria) As List(Of StandardComboBoxItem)
        Dim users As List(Of StandardComboBoxItem) = _userDal.GetUsersForSelection(userCriteria)
        ' IncludeAllUserEntry is nullable, so Nothing behaves like False and leaves the list
        ' exactly as the data layer returned it.
        If (userCriteria.IncludeAllUserEntry IsNot Nothing AndAlso userCriteria.IncludeAllUserEntry.Value = True) Then
            ' Index 0 puts the "All" entry (Value 0) ahead of every user row.
            users.Insert(0, New StandardComboBoxItem() With {
                             .DisplayText = "All",
                             .Value = 0})
        End If
        Return users
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetUsersWithRoles() As List(Of UserWithRoles)
        Return _userDal.GetUsersWithRoles()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function IsPublicPrintingUser(userID As Long) As Boolean
        Return _userDal.IsPublicPrintingUser(userID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Sub RemoveUserEmailAddress(userId As Integer, emailAddressToRemove As String)
        _userDal.RemoveUserEmailAddress(userId, emailAddressToRemove)
    End Sub

    Public Sub SaveUserRole(userId As Integer, roleId As Long, hasRole As Boolean)
        If (hasRole) Then
            ' Checking first means repeated calls with hasRole True add the role once rather than
            ' once per call.
            Dim exists = _userDal.DoesUserRoleExist(userId, roleId)
            If Not (exists) Then
                Call _userDal.AddUserRole(userId, roleId)
            End If
        Else
            ' Removal is requested whether or not the role is currently assigned.
            _userDal.RemoveUserRole(userId, roleId)
        End If
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Sub UpdateUserEmailAddressLastUsed(userId As Integer, emailAddress As String)
        _userDal.UpdateUserEmailAddressLastUsed(userId, emailAddress)
    End Sub

    Public Sub UpdateUserEmailAddressList(usedAddresses As List(Of String), userId As Integer)
        ' A Nothing list throws in Where. Null, empty or whitespace-only entries are skipped, so
        ' none is stored or refreshed.
        For Each address In usedAddresses.Where(Function(address1) Not String.IsNullOrWhiteSpace(address1))
            Dim exists As Boolean = _userDal.DoesUserEmailAddressExist(userId, address)
            If exists Then
                _userDal.UpdateUserEmailAddressLastUsed(userId, address)
            Else
                _userDal.AddUserEmailAddress(userId, address.Trim())
            End If
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Function GetEmailSignature(userId As Integer) As String
        Return _userDal.GetEmailSignature(userId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PureProxy)>
    Public Sub SaveEmailSignature(userId As Integer, signature As String)
        _userDal.SaveEmailSignature(userId, signature)
    End Sub

End Class
End Namespace
