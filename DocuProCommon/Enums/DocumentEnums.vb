Imports System.ComponentModel

Namespace DocuProCommon.Enums
    Public Enum PartyTypes
        Grantor = 1
        Grantee = 2
    End Enum

    ''' <summary>
    ''' The reports an instrument type has a form (report definition) for.
    ''' </summary>
    Public Enum ReportTypes
        CPLData = 1
        BusinessRegistrationData = 2
        BusinessRegistrationRenewalData = 3
    End Enum

    Public Enum TorrensCertificateInternalTypes
        None = 0
        Certificate = 1
        OwnersDuplicate = 2
    End Enum

    ''' <summary>
    ''' The data types of custom fields; the name is stored as the field's FieldType.
    ''' </summary>
    Public Enum DataTypes
        <Description("Text")> Text
        <Description("Number")> Number
        <Description("Currency")> Currency
        <Description("Date")> [Date]
        <Description("Check Box")> BooleanCheckBox
        <Description("List")> List
        <Description("Document List")> DocumentList
        <Description("Multi-Select List")> MultiList
        <Description("Date and Time")> DateTime
        <Description("Date Range")> DateRange
    End Enum
End Namespace
