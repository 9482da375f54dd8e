Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' An option (setting): global, or for one workstation, or for one user.
    ''' </summary>
    Public Class OptionEntity
        Public Property OptionId As Integer
        Public Property OptionKey As String
        Public Property OptionValue As String
        Public Property WorkstationName As String
        Public Property UserId As Long?
        ''' <summary>Set on the options of one department.</summary>
        Public Property DepartmentId As Integer?
    End Class

    Public Class DocumentClassEntity
        Public Property ClassId As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A registrar's term of office; EndDate is empty for the one in office.
    ''' </summary>
    Public Class RegistrarEntity
        Public Property RegistrarId As Integer
        Public Property Name As String
        Public Property StartDate As Date
        Public Property EndDate As Date?
    End Class

    ''' <summary>
    ''' The licence of a module for one server and database, up to its expiration date.
    ''' </summary>
    Public Class LicenseEntity
        Public Property LicenseId As Integer
        Public Property ModuleKey As String
        Public Property ServerName As String
        Public Property DatabaseName As String
        Public Property ExpirationDate As Date
    End Class

    Public Class ServerInfoEntity
        Public Property ServerInfoId As Integer
        Public Property CountyID As String
        Public Property ServerName As String
        Public Property SQLServerVersion As String
        Public Property UpdatedDate As Date
    End Class

    Public Class WorkstationDetailEntity
        Public Property WorkstationDetailId As Integer
        Public Property CustomerId As String
        Public Property WindowsUser As String
        Public Property WorkstationName As String
        Public Property CPU As String
        Public Property CPUArchitechture As String
        Public Property Memory As String
        Public Property OperatingSystem As String
        Public Property Domain As String
        Public Property ComputerDescription As String
        Public Property ScreenResolution As String
        Public Property IsInternetConnected As String
        Public Property DocuProVersion As String
        Public Property MaxDotNetVersion As String
        Public Property ShellVersion As String
        Public Property UpdatedDate As Date
    End Class

    Public Class UserDepartmentEntity
        Public Property UserDepartmentId As Integer
        Public Property UserId As Integer
        Public Property DepartmentId As Integer
    End Class

    ''' <summary>
    ''' An address in a user's e-mail address book.
    ''' </summary>
    Public Class UserEmailAddressEntity
        Public Property UserEmailAddressId As Integer
        Public Property UserId As Integer
        Public Property EmailAddress As String
        Public Property LastUsed As Date
    End Class

    Public Class UserEmailSignatureEntity
        Public Property UserId As Integer
        Public Property Signature As String
    End Class

    Public Class CustomerGroupEntity
        Public Property GroupId As Integer
        Public Property Name As String
    End Class

    Public Class CustomerGroupMemberEntity
        Public Property CustomerGroupMemberId As Integer
        Public Property CustomerId As Integer
        Public Property GroupId As Integer
    End Class

    ''' <summary>
    ''' A charge (positive) or payment (negative) on a customer's account.
    ''' </summary>
    Public Class CustomerLedgerEntity
        Public Property CustomerLedgerId As Integer
        Public Property CustomerId As Integer
        Public Property EntryDate As Date
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' An item (of a type) that a user holds open in an application on a workstation.
    ''' </summary>
    Public Class CheckoutEntity
        Public Property CheckoutId As Integer
        Public Property ItemId As Integer
        Public Property ItemType As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property ApplicationId As String
        Public Property CheckoutDate As Date
    End Class

    Public Class UserRoleEntity
        Public Property UserRoleId As Integer
        Public Property UserId As Integer
        Public Property RoleId As Long
    End Class

    ''' <summary>
    ''' A security key (permission) that a role grants.
    ''' </summary>
    Public Class RolePermissionEntity
        Public Property RolePermissionId As Integer
        Public Property RoleId As Long
        Public Property SecurityKey As String
    End Class
End Namespace
