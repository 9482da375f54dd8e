Imports DocuProCommon
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
    ''' <summary>
    ''' Manages print queues and computes public printing fees from the configured formulas. The
    ''' data access objects are created lazily, as in the other processors.
    ''' </summary>
    Public Class PrintQueueProcessor

#Region "Declarations"
        ''' <summary>
        ''' PrintQueue Data Access Layer (DAL) for database connectivity and data retrieval.
        ''' </summary>
        Private _printQueueDal As Lazy(Of PrintQueueDal)

        ''' <summary>
        ''' Department Data Access Layer (DAL) for database connectivity and data retrieval.
        ''' </summary>
        Private _departmentDal As Lazy(Of DepartmentDal)

        ''' <summary>
        ''' Stores the connection string for the database connection
        ''' </summary>
        Private ReadOnly _connectionString As String

#End Region

#Region "Constructors"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New(ByVal connectionString As String)
            'we need to have the constructor so that we can inject the connection string...since we don't know (at this level) what 
            'environment we are running under, we could hardcode something in here, but it would have to be something like prod each time
            'when in actuality, we want this processor to run on whatever the conn string says to run on
            _connectionString = connectionString
            _InitializeDals()
        End Sub
#End Region

#Region "Initializers"
        ''' <summary>
        ''' Initializes the lazy database access layer objects.
        ''' </summary>
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Sub _InitializeDals()
            _printQueueDal = New Lazy(Of PrintQueueDal)(Function() _LoadPrintQueueDal())
            _departmentDal = New Lazy(Of DepartmentDal)(Function() _LoadDepartmentDal())
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadDepartmentDal() As DepartmentDal
            Dim dal As DepartmentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New DepartmentDal()
            Else
                dal = New DepartmentDal(_connectionString)
            End If

            Return dal
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadPrintQueueDal() As PrintQueueDal
            Dim dal As PrintQueueDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New PrintQueueDal()
            Else
                dal = New PrintQueueDal(_connectionString)
            End If

            Return dal
        End Function
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' This method exists primarily so we can perform some logic on this prior to send it to the plugin for calculation.  For example, the public printing dept 
        ''' is free for all of the instruments there.  We need to intercept that value here, or we will end up having to modify the formula.  If that formula 
        ''' is ever changed, the calculation would soon not be accurate again.  This method will hide that logic from the calling client (e.g. Docupro).
        ''' </summary>
        ''' <param name="args"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CalculatePublicPrintingFeesForPrintJob(args As CalculatePublicPrintingFeeArgs) As Decimal
            'we need to run through each person and their docs they need printed and calculate accordingly
            Dim retTotal As Decimal

            ' With no fee structure for this department and instrument, the method returns 0 and
            ' leaves every document's PublicPrintingFeeAmount untouched.
            Dim feeStructure As FeeStructure = _departmentDal.Value.GetFeeStructureForDepartmentAndInstrument(args.PublicPrintingDepartmentId, args.PublicPrintingInstrumentId)
            Dim formula As String
            ' One evaluator is reused for every formula in the job.
            Dim expCalc As New ExpEval.mcCalc 'used for mathematical calculations
            If feeStructure IsNot Nothing Then
                For Each printingDoc In args.DocumentsToPrint
                    Dim docTotal As Decimal = 0
                    For Each feeItem In feeStructure.FeeItems
                        ' The placeholders are plain text replacements. For example, "[pages] *
                        ' 0.25" with 8 pages becomes "8 * 0.25", which is 2.00. "[desc]" is
                        ' removed entirely. The page count is turned into text by implicit
                        ' conversion.
                        formula = feeItem.Formula.Replace("[pages]", printingDoc.PagesToPrintCount).Replace("[desc]", String.Empty)

                        'need to handle it a little differently for certified values
                        If formula.ToLower().Contains("certified") Then
                            If args.Certified Then
                                formula = formula.Replace("[certified]", "1=1")
                            Else
                                ' The Boolean is inserted as its text form, "False".
                                formula = formula.Replace("[certified]", args.Certified) ' In this context, * [certified] as application to false will result in a zero cost.
                            End If
                        End If

                        'add to total
                        retTotal += If(String.IsNullOrWhiteSpace(formula), 0, expCalc.evaluate(formula))

                        'add to document total, in case we need this later
                        docTotal += If(String.IsNullOrWhiteSpace(formula), 0, expCalc.evaluate(formula))
                    Next

                    'save this so that we can add payment items to receipts for this later
                    printingDoc.PublicPrintingFeeAmount = docTotal
                Next

                'round it
                retTotal = Math.Round(retTotal, 2)
            End If

            Return retTotal
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub DeletePrintQueue(printQueueId As Long)
            _printQueueDal.Value.DeletePrintQueue(printQueueId)
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub DeletePrintQueueItem(printQueueItem As PrintQueueItemEntity)
            _printQueueDal.Value.DeletePrintQueueItem(printQueueItem)
        End Sub

        Public Sub DeletePrintQueueItemById(printQueueItemId As Integer)
            _printQueueDal.Value.DeletePrintQueueItemById(printQueueItemId)
        End Sub

        ''' <summary>
        ''' Never returns Nothing. When no open queue exists, a fresh entity is returned. If its
        ''' PrintQueueID stays zero, SavePrintQueueEntity inserts it rather than updating it.
        ''' </summary>
        Public Function GetOpenPrintQueueEntity(userId As Integer, workstation As String) As PrintQueueEntity
            Dim pq As PrintQueueEntity = _printQueueDal.Value.GetOpenPrintQueueEntity(userId, workstation)

            If pq Is Nothing Then
                pq = New PrintQueueEntity
            End If

            Return pq
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetPrintQueue(printQueueId As Long) As PrintQueueEntity
            Return _printQueueDal.Value.GetPrintQueue(printQueueId)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetPrintQueues(criteria As PrintQueueCriteria) As List(Of PrintQueue)
            Return _printQueueDal.Value.GetPrintQueues(criteria)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetPrintQueueItems(printQueueId As Long) As List(Of PrintQueueItemEntity)
            Return _printQueueDal.Value.GetPrintQueueItems(printQueueId)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetPrintQueueTotal(printQueueId As Long) As Decimal
            Return _printQueueDal.Value.GetPrintQueueTotal(printQueueId)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetPrintQueueItemsRelatedToDocument(documentId As Integer) As List(Of PrintQueueItemEntity)
            Return _printQueueDal.Value.GetPrintQueueItemsRelatedToDocument(documentId)
        End Function

        Public Sub SavePrintQueueEntity(printQueueEntity As PrintQueueEntity)
            ' An ID of zero marks an entity that has not been stored yet. Any other value is
            ' treated as an existing row.
            If printQueueEntity.PrintQueueID = 0 Then
                _printQueueDal.Value.AddPrintQueueEntity(printQueueEntity)
            Else
                _printQueueDal.Value.UpdatePrintQueueEntity(printQueueEntity)
            End If
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub UpdatePrintQueue(printItem As PrintQueue)
            _printQueueDal.Value.UpdatePrintQueue(printItem)
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub UpdatePrintQueueEntity(printItem As PrintQueueEntity)
            _printQueueDal.Value.UpdatePrintQueueEntity(printItem)

        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub UpdatePrintQueueItemEntity(printQueueItemEntity As PrintQueueItemEntity)
            _printQueueDal.Value.UpdatePrintQueueItemEntity(printQueueItemEntity)
        End Sub

        Public Sub UpdatePrintQueueItem(printQueueItem As PrintQueueItem)
            _printQueueDal.Value.UpdatePrintQueueItem(printQueueItem)
        End Sub
#End Region

    End Class
End Namespace
