' Serves Torrens certificate screens by forwarding certificate and option queries to two
' data-access objects that are created only on first use. Each is wrapped in Lazy(Of T), and its
' factory picks the connection-string constructor when one was supplied and is not blank,
' otherwise the parameterless one. Two methods add logic of their own: reading the auto document
' indexing option with a default of true, and prepending an optional placeholder to the
' certificate type list.
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Enums
Imports System
Imports System.Collections.Generic
Imports DocuProDataAccess.DAL

Namespace Processors
Public Class TorrensCertificateProcessor
    Private _torrensCertificateDal As Lazy(Of TorrensCertificateDal)
    Private _optionsDal As Lazy(Of OptionsDal)

    Private ReadOnly _connectionString As String

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Sub _InitializeDals()
        ' A Lazy(Of T) built with only a factory runs it at most once, even across threads, and
        ' every later Value returns the same DAL instance.
        _torrensCertificateDal = New Lazy(Of TorrensCertificateDal)(Function() As TorrensCertificateDal
                                                                        Return _LoadTorrensCertificateDal()
                                                                    End Function)

        _optionsDal = New Lazy(Of OptionsDal)(Function() As OptionsDal
                                                  Return _LoadOptionsDal()
                                              End Function)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Function _LoadOptionsDal() As OptionsDal
        ' A Nothing, empty or whitespace-only connection string, including the one left by the
        ' parameterless constructor, falls back to the DAL's own parameterless constructor.
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New OptionsDal()
        End If

        Return New OptionsDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Function _LoadTorrensCertificateDal() As TorrensCertificateDal
        ' Same fallback rule as for OptionsDal, so both DALs always share one connection choice.
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New TorrensCertificateDal()
        End If

        Return New TorrensCertificateDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub AddTorrensCertificateEntity(certificateToAdd As TorrensCertificateEntity)
        _torrensCertificateDal.Value.AddTorrensCertificateEntity(certificateToAdd)
    End Sub

    Public Function GetAutoDocumentIndexingOption() As Boolean
        Dim autoDocumentIndexing As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("torrens_AutoDocumentIndexing"))

        ' Defaults to True, so a missing, blank or unrecognised value enables indexing. Only "no"
        ' or "false", in any case, turns it off, so "False" gives False while "0" gives True.
        Dim autoDocumentIndexingOption As Boolean = True

        If (Not String.IsNullOrWhiteSpace(autoDocumentIndexing)) Then

            If (autoDocumentIndexing.Equals("no", StringComparison.OrdinalIgnoreCase) OrElse autoDocumentIndexing.Equals("false", StringComparison.OrdinalIgnoreCase)) Then

                autoDocumentIndexingOption = False

            End If
        End If

        Return autoDocumentIndexingOption
    End Function


    Public Function GetCertificateTypesForSelection(criteria As TorrensCertificateLookupItemCriteria) As List(Of StandardComboBoxItem)
        Dim certificateTypes As List(Of StandardComboBoxItem) = _torrensCertificateDal.Value.GetCertificateTypesForSelection()

        ' A Nothing IncludeDummyFirstItem counts as False. The placeholder has id 0 and empty text
        ' unless FirstItemText is non-blank, and it goes at index 0 ahead of the DAL's items.
        If (criteria.IncludeDummyFirstItem.GetValueOrDefault()) Then
            Dim firstItem As New StandardComboBoxItem(0, String.Empty)

            If (Not String.IsNullOrWhiteSpace(criteria.FirstItemText)) Then
                firstItem.DisplayText = criteria.FirstItemText
            End If

            certificateTypes.Insert(0, firstItem)
        End If

        Return certificateTypes
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetCertificateID(certificateNumber As String) As Integer
        Return _torrensCertificateDal.Value.GetCertificateID(certificateNumber)
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes
        Return _torrensCertificateDal.Value.GetCertificateInternalTypeForCertificateType(certificateTypeId)
    End Function

End Class
End Namespace
