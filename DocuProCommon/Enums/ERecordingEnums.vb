Imports System.ComponentModel

Namespace DocuProCommon.Enums
    ''' <summary>
    ''' The standard eRecording submitters offered when a vendor is set up: the name is the vendor code, the
    ''' description its display name.
    ''' </summary>
    Public Enum EVendors
        <Description("Simplifile")> SIMPLIFILE = 1
        <Description("Corporation Service Company")> CSC = 2
        <Description("ePN (eRecording Partners Network)")> EPN = 3
        <Description("Government to Government")> G2G = 4
    End Enum

    ''' <summary>
    ''' The image of an ePackage document: as submitted, or as recorded (stamped).
    ''' </summary>
    Public Enum eRecordingImageTypes
        Original = 1
        Recorded = 2
    End Enum

    ''' <summary>
    ''' The fields whose values are kept for an ePackage document while it is being indexed.
    ''' </summary>
    Public Enum ERecordingDocTempFieldTypes
        Grantors = 1
        Grantees = 2
        Legals = 3
    End Enum
End Namespace
