' Customer business logic that sits on one lazily created CustomerDal. Most public methods forward
' straight to that DAL. The rest add rules around the calls: delete checks report why a delete is
' blocked, list methods can add a placeholder first entry, saves can be validated first, and
' nullable flags on loaded entities are given defaults. The constructor decides which connection
' string the DAL is built with, and the DAL is only built when a method first touches it.
Option Explicit On

Imports System.Collections.Generic
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Validators
Imports DocuProDataAccess.DAL
Imports System.Linq

Namespace Processors
    Public Class CustomerProcessor

        ''' <summary>
        ''' No database object is built until the first Value access. Every method reads through
        ''' this field, so one processor always uses one DAL instance.
        ''' </summary>
        Private _customerDal As Lazy(Of CustomerDal)
        ''' <summary>
        ''' Stays Nothing when the parameterless constructor is used, which makes _LoadCustomerDal
        ''' pick the default CustomerDal constructor.
        ''' </summary>
        Private ReadOnly _connectionString As String

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
        Public Sub New(connectionString As String)
            _connectionString = connectionString
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
        Private Sub _InitializeDals()
            ' The factory only runs on the first Value access, so it reads _connectionString after
            ' the constructor has finished assigning it.
            _customerDal = New Lazy(Of CustomerDal)(Function() _LoadCustomerDal())
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
        Private Function _LoadCustomerDal() As CustomerDal
            ' Nothing, an empty string or whitespace only all fall back to the default DAL. For
            ' example, "   " gives New CustomerDal rather than a DAL with a blank connection.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New CustomerDal
            End If

            Return New CustomerDal(_connectionString)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Sub AddCustomerGroup(customerId As Integer, groupId As Integer)
            _customerDal.Value.AddCustomerGroup(customerId, groupId)
        End Sub

        ''' <summary>
        ''' Only a warning is returned here. The caller decides whether to go ahead, and an empty
        ''' list means no customer uses this return method as a default.
        ''' </summary>
        Public Function CanDeleteReturnMethod(returnMethodId As Integer) As List(Of ValidationItem)
            Dim vil As New List(Of ValidationItem) From {}
            Dim countOfCustomersWithDefaultAsThisReturnMethod As Integer = _customerDal.Value.GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodId)

            If countOfCustomersWithDefaultAsThisReturnMethod > 0 Then
                ' The wording follows the count. A count of 1 gives "associated with 1 customer.
                ' Do you want to delete the default on this customer record?", and a count of 3
                ' gives "3 customers" and "these customers records".
                Dim message = $"This Return Method is associated with {countOfCustomersWithDefaultAsThisReturnMethod} {If(countOfCustomersWithDefaultAsThisReturnMethod = 1, "customer", "customers")}. Do you want to delete the default on {If(countOfCustomersWithDefaultAsThisReturnMethod = 1, "this", "these")} {If(countOfCustomersWithDefaultAsThisReturnMethod = 1, "customer", "customers")} {If(countOfCustomersWithDefaultAsThisReturnMethod = 1, "record", "records")}?"

                vil.Add(New ValidationItem(message, ErrorSeverity.Warning, 0))
            End If

            Return vil
        End Function

        ''' <summary>
        ''' This mirrors CanDeleteReturnMethod but counts customers whose default is this source,
        ''' with the same singular and plural wording.
        ''' </summary>
        Public Function CanDeleteSource(sourceID As Integer) As List(Of ValidationItem)
            Dim vil As New List(Of ValidationItem) From {}
            Dim countOfCustomersWithDefaultAsThisSource As Integer = _customerDal.Value.GetNumberOfCustomersUsingSourceAsDefault(sourceID)

            If countOfCustomersWithDefaultAsThisSource > 0 Then
                Dim message = $"This Source Type is associated with {countOfCustomersWithDefaultAsThisSource} {If(countOfCustomersWithDefaultAsThisSource = 1, "customer", "customers")}. Do you want to delete the default on {If(countOfCustomersWithDefaultAsThisSource = 1, "this", "these")} {If(countOfCustomersWithDefaultAsThisSource = 1, "customer", "customers")} {If(countOfCustomersWithDefaultAsThisSource = 1, "record", "records")}?"
                vil.Add(New ValidationItem(message, ErrorSeverity.Warning, 0))
            End If

            Return vil
        End Function

        ''' <summary>
        ''' Both association checks always run, so a customer tied to both receipts and documents
        ''' gets two errors back instead of only the first one found.
        ''' </summary>
        Public Function DeleteCustomer(customerId As Integer) As List(Of ValidationItem)
            Dim returnList = New List(Of ValidationItem)

            Dim isCustomerAttachedToReceipts = _customerDal.Value.IsCustomerAssociatedWithReceipts(customerId)
            Dim isCustomerAttachedToDocuments = _customerDal.Value.IsCustomerAssociatedWithDocuments(customerId)

            If isCustomerAttachedToReceipts Then
                returnList.Add(New ValidationItem("This customer is associated with previous receipts and cannot be deleted.", ErrorSeverity.Error, 0))
            End If

            If isCustomerAttachedToDocuments Then
                returnList.Add(New ValidationItem("This customer is associated with previous documents and cannot be deleted.", ErrorSeverity.Error, 0))
            End If

            ' The delete only happens when neither check added an item. A non-empty return
            ' therefore means nothing was deleted.
            If Not returnList.Any Then
                _customerDal.Value.DeleteCustomer(customerId)
            End If

            Return returnList
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Sub DeleteCustomerGroup(customerId As Integer, groupId As Integer)
            _customerDal.Value.DeleteCustomerGroup(customerId, groupId)
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetCustomer(customerId As Integer) As Customer
            Return _customerDal.Value.GetCustomer(customerId)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetSelectionNameFromCustomerName(customerName As String) As String
            Return _customerDal.Value.GetSelectionNameFromCustomerName(customerName)
        End Function

        Public Function GetCustomers(criteria As CustomerCriteria) As List(Of Customer)
            Dim customers = _customerDal.Value.GetCustomers(criteria)
            ' The blank entry goes in at index 0 with CustomerId 0 and empty strings for the
            ' displayed text fields. Any other fields keep their default values. This relies on
            ' the DAL returning a list, not Nothing.
            If criteria.IncludeBlankItemAtTop Then
                customers.Insert(0, New Customer With {.CustomerId = 0, .Name = String.Empty, .SelectionName = String.Empty, .AddressLine1 = String.Empty, .AddressLine2 = String.Empty, .City = String.Empty, .State = String.Empty})
            End If
            Return customers
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetCustomerBalance(customerId As Integer, asOfDate As Date) As Decimal
            Return _customerDal.Value.GetCustomerBalance(customerId, asOfDate)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetCustomerDropDownItems(criteria As CustomerCriteria) As List(Of StandardComboBoxItem)
            Return _customerDal.Value.GetCustomerDropDownItems(criteria)
        End Function

        Public Function GetGroupsForSelection(includeInitialEntry As Boolean, Optional initialEntryText As String = "") As List(Of StandardComboBoxItem)
            Dim groups As List(Of StandardComboBoxItem) = _customerDal.Value.GetGroupsForSelection()

            If includeInitialEntry Then
                ' The placeholder group uses id -1, so it cannot be confused with a real group id.
                ' Its text defaults to an empty string when initialEntryText is left out.
                Dim initialBlankEntry As StandardComboBoxItem = New StandardComboBoxItem(-1, initialEntryText)
                groups.Insert(0, initialBlankEntry)
            End If

            Return groups
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodID As Integer) As Integer
            Return _customerDal.Value.GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodID)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetNumberOfCustomersUsingSourceAsDefault(sourceId As Integer) As Integer
            Return _customerDal.Value.GetNumberOfCustomersUsingSourceAsDefault(sourceId)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function IsCustomerNameUsed(customerNameToCheck As String, customerIdToExclude As Integer) As Boolean
            Return _customerDal.Value.IsCustomerNameUsed(customerNameToCheck, customerIdToExclude)
        End Function

        ''' <summary>
        ''' When doValidation is False the list stays empty, so the save always goes ahead without
        ''' checks.
        ''' </summary>
        Public Function SaveCustomer(customer As Customer, doValidation As Boolean) As List(Of ValidationItem)
            Dim vil As New List(Of ValidationItem)
            If doValidation Then
                vil = _ValidateCustomer(customer)
            End If

            ' Any item at all, warning or error, stops the save. For example, the password warning
            ' from _ValidateCustomer alone prevents the add or update.
            If Not vil.Any Then
                ' CustomerId 0 marks a customer that has not been stored yet, so it is inserted.
                ' Any other id updates the existing row.
                If customer.CustomerId = 0 Then
                    _customerDal.Value.AddCustomer(customer)
                Else
                    _customerDal.Value.UpdateCustomer(customer)
                End If
            End If

            Return vil
        End Function


        ''' <summary>
        ''' The customer lookup is trimmed down to limit standard reads
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetCustomerLookup(userId As Integer) As List(Of CustomerLookup)
            Return _customerDal.Value.GetCustomerLookup(userId)
        End Function
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetById(customerId As Integer) As CustomerEntity
            ' A missing customer comes back as Nothing, unchanged.
            Dim customer = _customerDal.Value.GetById(customerId)
            If customer IsNot Nothing Then
                ' Each nullable flag that has no value is set to False, so callers get a definite
                ' True or False. Flags that already have a value keep it.
                customer.EmailReceipts = If(customer.EmailReceipts.HasValue, customer.EmailReceipts, False)
                customer.Credit = If(customer.Credit.HasValue, customer.Credit, False)
                customer.Debit = If(customer.Debit.HasValue, customer.Debit, False)
                customer.IsActive = If(customer.IsActive.HasValue, customer.IsActive, False)
                customer.PrintReturnLabels = If(customer.PrintReturnLabels.HasValue, customer.PrintReturnLabels, False)
            End If
            Return customer
        End Function
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
        Public Function GetAuthenticatedCustomer(email As String, password As String) As CustomerEntity
            Return _customerDal.Value.GetAuthenticatedCustomer(email, password)
        End Function
        ''' <summary>
        ''' Every rule is checked, and every failure is collected, so the user sees all problems at
        ''' once rather than one at a time.
        ''' </summary>
        Private Function _ValidateCustomer(customer As Customer) As List(Of ValidationItem)
            Dim vil As New List(Of ValidationItem)
            ' The balance is only looked up for stored customers, as of the current time. New
            ' customers count as a zero balance without a DAL call.
            Dim customerBalance As Decimal = If(customer.CustomerId <> 0, GetCustomerBalance(customer.CustomerId, Now), 0)

            If String.IsNullOrWhiteSpace(customer.Name) Then
                vil.Add(New ValidationItem("Customer must have a name. Please enter a name for this customer.", ErrorSeverity.Error, 0))
            End If

            If String.IsNullOrWhiteSpace(customer.SelectionName) Then
                vil.Add(New ValidationItem("Customer must have a selection name. Please enter a selection name for this customer.", ErrorSeverity.Error, 0))
            Else
                ' Passing the customer's own id keeps an update from flagging the selection name
                ' the customer already has.
                Dim isCustomerSelectionNameTaken = _customerDal.Value.IsCustomerSelectionNameUsed(customer.SelectionName, customer.CustomerId)
                If isCustomerSelectionNameTaken Then
                    vil.Add(New ValidationItem("Customer selection name is already used. Please enter a unique selection name for this customer.", ErrorSeverity.Error, 0))
                End If
            End If

            ' AndAlso binds tighter than OrElse, so this reads as (blank email and EmailReceipts
            ' set) or (non-blank email that EmailValidator rejects). A blank email without
            ' EmailReceipts passes.
            If String.IsNullOrWhiteSpace(customer.EMail) AndAlso customer.EmailReceipts OrElse (Not String.IsNullOrWhiteSpace(customer.EMail) AndAlso Not EmailValidator.IsEmailValid(customer.EMail)) Then
                vil.Add(New ValidationItem("You must enter a valid email address for this customer. Please enter a valid email address.", ErrorSeverity.Error, 0))
            End If

            ' This check is separate from the one above, so a customer with a password and a
            ' rejected email gets both the error and this warning. Here the email is passed to the
            ' validator even when it is blank.
            If Not String.IsNullOrWhiteSpace(customer.Password) AndAlso Not EmailValidator.IsEmailValid(customer.EMail) Then
                vil.Add(New ValidationItem("You must enter a valid email address before using customer login with a password.", ErrorSeverity.Warning, 0))
            End If
            If customer.AccountType = AccountTypes.None Then
                vil.Add(New ValidationItem("No account type selected. Please select an account type for this customer.", ErrorSeverity.Error, 0))
            End If

            ' A cash account is only allowed at a zero balance, whether the balance is positive or
            ' negative. For example, a balance of 12.50 or -3 with AccountTypes.Cash is an error.
            ' New customers skip this check because their balance was taken as 0.
            If customer.CustomerId <> 0 Then
                If customerBalance <> 0 Then
                    If customer.AccountType = AccountTypes.Cash Then
                        vil.Add(New ValidationItem("Customer must have a $0.00 balance to be a cash account type.", ErrorSeverity.Error, 0))
                    End If
                End If
            End If

            ' A blank zip is accepted. Otherwise only a minimum length is enforced: "1234" fails,
            ' while "12345" and "12345-6789" pass. There is no upper limit and no check on the
            ' characters used.
            If Not String.IsNullOrWhiteSpace(customer.Zip) Then
                If customer.Zip.Length < 5 Then
                    vil.Add(New ValidationItem("Customer zip code must be at least 5 characters.", ErrorSeverity.Error, 0))
                End If
            End If

            Return vil
        End Function

    End Class
End Namespace
