Namespace DocuProCommon.Enums
    Public Enum ErrorSeverity
        Critical
        [Error]
        Warning
        UserError
        BlockSave
        Information
        ''' <summary>A problem that stops the save or delete.</summary>
        Blocker
    End Enum

    ''' <summary>
    ''' What an event-log row is about; its ItemId is the id of that kind of item.
    ''' </summary>
    Public Enum EventItemTypes
        Receipt = 1
        Document = 2
        MarriageLicense = 3
    End Enum

    ''' <summary>
    ''' How a full name is written. The two names are one format: "Last, First Middle Suffix".
    ''' </summary>
    Public Enum NameFormats
        Normal = 0
        LastNameFirstNameMiddleNameSuffix = 0
    End Enum

    ''' <summary>
    ''' The menu items of the shell; the values are the MenuItemID of the menu-item rows.
    ''' </summary>
    Public Enum MenuItems
        None = 0
    End Enum

    ''' <summary>
    ''' The kinds of menu item; the values are the MenuItemTypeID of the menu-item rows.
    ''' </summary>
    Public Enum MenuItemTypes
        None = 0
        Form = 1
        Report = 2
        Utility = 3
    End Enum

    ''' <summary>
    ''' The option keys whose values are stored encrypted: each member's name is the key.
    ''' </summary>
    Public Enum EncryptedOptions
        smtp_password
        erecording_password
    End Enum
End Namespace

Namespace DocuProCommon
    ''' <summary>
    ''' The image viewers whose default zoom is kept per workstation; each pair of names is one viewer.
    ''' </summary>
    Public Enum DefaultZoomTypes
        Normal = 0
        DocuPro = 0
        Bwb = 1
        DocuProBV = 1
        Color = 2
        DocuProHI = 2
    End Enum
End Namespace

Namespace DocuProCommon.Enums
    Public Enum AccountTypes
        None = 0
        Cash = 1
        Charge = 2
    End Enum
End Namespace
