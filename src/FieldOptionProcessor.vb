' Passes field option reads and saves for a form straight through to FieldOptionDal. That object
' is created lazily on first use, either from the connection string given at construction or with
' its parameterless constructor when none or a blank one was given.
Imports DocuProCommon.POCO
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core.Attributes

Namespace Processors
Public Class FieldOptionProcessor
#Region "Class Variables"
    Private _fieldOptionDal As Lazy(Of FieldOptionDal)
    Private ReadOnly _connectionString As String


#End Region


#Region "Constructors"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub
#End Region
#Region "Public Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
    Public Function GetFieldOptions(formID As Integer) As List(Of FieldOption)
        Return _fieldOptionDal.Value.GetFieldOptions(formID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
    Public Sub SaveFieldOptions(options As List(Of FieldOption))
        _fieldOptionDal.Value.SaveFieldOptions(options)
    End Sub
#End Region

#Region "Supporting Methods"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Private Sub _InitializeDals()
        ' Deferring construction means building the processor creates no FieldOptionDal. The
        ' loader reads _connectionString only when Value is first read, after the constructor has
        ' set it.
        _fieldOptionDal = New Lazy(Of FieldOptionDal)(Function() _LoadFieldOptionDal)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Private Function _LoadFieldOptionDal() As FieldOptionDal
        ' A whitespace-only connection string is treated like Nothing and selects the
        ' parameterless constructor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New FieldOptionDal()
        Else
            Return New FieldOptionDal(_connectionString)
        End If
    End Function
#End Region
End Class
End Namespace
