Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' A line of a receipt: a document recorded or another charge, with the fee structure it was charged by.
    ''' </summary>
    Public Class ReceiptItemEntity
        Public Property ReceiptItemId As Integer
        ''' <summary>
        ''' ReceiptId ties the line to its receipt. DocumentId, InstrumentId and FeeStructureId are
        ''' nullable, so a charge that is not a recorded document leaves them Nothing and they are
        ''' stored as NULL.
        ''' </summary>
        Public Property ReceiptId As Integer
        Public Property DocumentId As Integer?
        Public Property InstrumentId As Integer?
        Public Property FeeStructureId As Integer?
        Public Property Description As String
        ''' <summary>
        ''' Amount has no precision configured, so EF6's default decimal mapping of precision 18 and
        ''' scale 2 applies to the values it sends to the column.
        ''' </summary>
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' A user allowed to take receipts on a cash drawer.
    ''' </summary>
    Public Class UserCashDrawerEntity
        ''' <summary>
        ''' UserCashDrawerId is a surrogate key. Each row pairs one UserId with one CashDrawerId, so
        ''' a user allowed on three drawers has three rows.
        ''' </summary>
        Public Property UserCashDrawerId As Integer
        Public Property UserId As Integer
        Public Property CashDrawerId As Integer
    End Class

    Public Class RevenueAccountEntity
        Public Property RevenueAccountId As Integer
        Public Property Name As String
        ''' <summary>
        ''' AccountNumber is text, so leading zeros and separators survive as entered. Sorting is by
        ''' characters, not numeric value, so "10" sorts before "9".
        ''' </summary>
        Public Property AccountNumber As String
        ''' <summary>The group the revenue summary totals the account under.</summary>
        Public Property AccountGroupId As Integer?
    End Class

    ''' <summary>
    ''' A receipt layout the county designed.
    ''' </summary>
    Public Class CustomReceiptReportEntity
        Public Property CustomReceiptReportId As Integer
        Public Property Name As String
        Public Property Layout As String
        ''' <summary>
        ''' IsActive is a plain Boolean, so an entity built in code without setting it is saved as
        ''' False.
        ''' </summary>
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Maps CashDrawer, a class from the DocuProCommon assembly rather than this namespace, so the
    ''' mapped properties are the ones that class exposes to its other users.
    ''' </summary>
    Public Class CashDrawerConfiguration
        Inherits EntityTypeConfiguration(Of CashDrawer)
        Public Sub New()
            ToTable("CashDrawers")
            HasKey(Function(e) e.CashDrawerId)
        End Sub
    End Class

    Public Class PaymentTypeConfiguration
        Inherits EntityTypeConfiguration(Of PaymentType)
        Public Sub New()
            ToTable("PaymentTypes")
            ' PaymentTypeID uses a capital ID. EF6's key convention ignores case, and HasKey fixes
            ' the key regardless of that convention.
            HasKey(Function(e) e.PaymentTypeID)
        End Sub
    End Class

    Public Class ReceiptAdjustmentTypeConfiguration
        Inherits EntityTypeConfiguration(Of ReceiptAdjustmentTypeEntity)
        Public Sub New()
            ToTable("ReceiptAdjustmentTypes")
            HasKey(Function(e) e.ReceiptAdjustmentTypeID)
        End Sub
    End Class

    Public Class TransactionConfiguration
        Inherits EntityTypeConfiguration(Of TransactionEntity)
        Public Sub New()
            ToTable("Transactions")
            HasKey(Function(e) e.TransactionId)
        End Sub
    End Class

    Public Class ReceiptItemConfiguration
        Inherits EntityTypeConfiguration(Of ReceiptItemEntity)
        Public Sub New()
            ToTable("ReceiptItems")
            HasKey(Function(e) e.ReceiptItemId)
        End Sub
    End Class

    Public Class ReceiptInputConfiguration
        Inherits EntityTypeConfiguration(Of ReceiptInputEntity)
        Public Sub New()
            ToTable("ReceiptInputs")
            HasKey(Function(e) e.ReceiptInputId)
        End Sub
    End Class

    Public Class EventLogReceiptDetailsConfiguration
        Inherits EntityTypeConfiguration(Of EventLogReceiptDetailsEntity)
        Public Sub New()
            ToTable("EventLogReceiptDetails")
            HasKey(Function(e) e.EventLogReceiptDetailId)
        End Sub
    End Class

    Public Class SourceConfiguration
        Inherits EntityTypeConfiguration(Of SourceEntity)
        Public Sub New()
            ToTable("Sources")
            ' SourceEntity's key SourceId matches neither Id nor SourceEntityId under EF6's
            ' convention, so this HasKey is what gives the Sources mapping a key.
            HasKey(Function(e) e.SourceId)
        End Sub
    End Class

    Public Class ReturnMethodConfiguration
        Inherits EntityTypeConfiguration(Of ReturnMethodEntity)
        Public Sub New()
            ToTable("ReturnMethods")
            HasKey(Function(e) e.ReturnMethodId)
        End Sub
    End Class

    Public Class UserCashDrawerConfiguration
        Inherits EntityTypeConfiguration(Of UserCashDrawerEntity)
        Public Sub New()
            ToTable("UserCashDrawers")
            ' Maps the user-to-drawer rows defined above. No relationship to users or drawers is
            ' declared here, so UserId and CashDrawerId are plain columns that EF does not join by
            ' itself.
            HasKey(Function(e) e.UserCashDrawerId)
        End Sub
    End Class

    Public Class RevenueAccountConfiguration
        Inherits EntityTypeConfiguration(Of RevenueAccountEntity)
        Public Sub New()
            ToTable("RevenueAccounts")
            HasKey(Function(e) e.RevenueAccountId)
        End Sub
    End Class

    Public Class CustomReceiptReportConfiguration
        Inherits EntityTypeConfiguration(Of CustomReceiptReportEntity)
        Public Sub New()
            ToTable("CustomReceiptReports")
            HasKey(Function(e) e.CustomReceiptReportId)
        End Sub
    End Class
End Namespace
