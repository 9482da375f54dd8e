Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProDataAccess.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Manages departments, their links to instruments with fee structures, and the per-department
    ''' counter of the next document number. Each method works in a context of its own.
    ''' </summary>
    Public Class DepartmentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Departments"
        ''' <summary>
        ''' The department with its instrument links, Nothing when there is none.
        ''' </summary>
        Public Function GetDepartment(departmentId As Integer) As Department
            Using context = CreateContext()
                ' The instrument links are filled only when the department exists, through
                ' GetDepartmentInstruments, which opens a second context.
                Dim department = context.Departments.AsNoTracking().FirstOrDefault(Function(d) d.DepartmentId = departmentId)
                If department IsNot Nothing Then department.Instruments = GetDepartmentInstruments(departmentId)
                Return department
            End Using
        End Function

        Public Function GetDepartmentName(departmentId As Integer) As String
            Using context = CreateContext()
                ' Nothing when no department has the id.
                Return context.Departments.Where(Function(d) d.DepartmentId = departmentId).Select(Function(d) d.Name).FirstOrDefault()
            End Using
        End Function

        Public Function GetDepartmentsList() As List(Of DepartmentListItem)
            Using context = CreateContext()
                Return context.Departments.OrderBy(Function(d) d.Name).Select(Function(d) New DepartmentListItem With {
                    .DepartmentId = d.DepartmentId, .Name = d.Name, .UseAutoNumbering = d.UseAutoNumbering}).ToList()
            End Using
        End Function

        Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' AsEnumerable moves the Select into memory, so the StandardComboBoxItem
                ' constructor is not translated to SQL. The ordering by name still runs in the
                ' database.
                Return context.Departments.OrderBy(Function(d) d.Name).AsEnumerable().Select(Function(d) New StandardComboBoxItem(d.DepartmentId, d.Name)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' One row per department, telling whether the instrument is linked to it and by which fee structure.
        ''' </summary>
        Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentId As Integer) As Object
            Using context = CreateContext()
                ' This is a left outer join. Group Join gathers the instrument's links per
                ' department, and DefaultIfEmpty keeps departments with none, with link then being
                ' Nothing. DepartmentId is cast to Integer? so both sides of Equals have the
                ' link's nullable type. For example, with departments A and B and the instrument
                ' linked to B with fee structure 4, A gives Selected False with no fee structure,
                ' and B gives Selected True with 4. The rows are of an anonymous type, hence the
                ' Object return type.
                Return (From d In context.Departments
                        Group Join link In context.DepartmentInstruments.Where(Function(l) l.InstrumentId = instrumentId)
                            On CType(d.DepartmentId, Integer?) Equals link.DepartmentId Into links = Group
                        From link In links.DefaultIfEmpty()
                        Order By d.Name
                        Select New With {d.DepartmentId, d.Name, .Selected = link IsNot Nothing, .FeeStructureId = link.FeeStructureId}).ToList()
            End Using
        End Function

        Public Function IsDepartmentNameUsed(name As String, departmentIdToIgnore As Integer) As Boolean
            ' For a new department, pass an id that no row has, so every name is checked.
            Return AnyRow(Of Department)(Function(d) d.Name = name AndAlso d.DepartmentId <> departmentIdToIgnore)
        End Function

        Public Function IsDepartmentAssociatedWithDocuments(departmentId As Integer) As Boolean
            ' This check and the two below tell whether documents, users or instrument links still
            ' refer to the department. DeleteDepartment does not look at them.
            Return AnyRow(Of DocumentEntity)(Function(d) d.DepartmentId = departmentId)
        End Function

        Public Function IsDepartmentAssociatedWithUsers(departmentId As Integer) As Boolean
            Return AnyRow(Of UserDepartmentEntity)(Function(d) d.DepartmentId = departmentId)
        End Function

        Public Function IsDepartmentAssociatedWithInstruments(departmentId As Integer) As Boolean
            Return AnyRow(Of DepartmentInstrument)(Function(d) d.DepartmentId = departmentId)
        End Function

        ''' <summary>
        ''' Inserts the department (not its instrument links); its new id is written back.
        ''' </summary>
        Public Sub AddDepartment(department As Department)
            ' After this call, the new id can be given to AddDepartmentInstruments to save the
            ' links.
            SaveEntity(department, EntityState.Added)
        End Sub

        Public Sub UpdateDepartment(department As Department)
            SaveEntity(department, EntityState.Modified)
        End Sub

        Public Sub DeleteDepartment(departmentId As Integer)
            ' Removes only the department row. Rows that refer to it are not touched here.
            DeleteRows(Of Department)(Function(d) d.DepartmentId = departmentId)
        End Sub
#End Region

#Region "Instrument links and fee structures"
        Public Function GetDepartmentInstruments(departmentId As Integer) As List(Of DepartmentInstrument)
            Using context = CreateContext()
                ' Detached rows, ordered by InstrumentId.
                Return context.DepartmentInstruments.AsNoTracking().Where(Function(l) l.DepartmentId = departmentId).OrderBy(Function(l) l.InstrumentId).ToList()
            End Using
        End Function

        Public Sub AddDepartmentInstruments(departmentId As Integer, instruments As List(Of DepartmentInstrument))
            For Each link In instruments
                ' Overwrites DepartmentId on each of the caller's link objects, and each link is
                ' then saved by its own SaveEntity call.
                link.DepartmentId = departmentId
                SaveEntity(link, EntityState.Added)
            Next
        End Sub

        Public Sub AddDepartmentInstrument(departmentId As Integer, instrumentId As Integer)
            SaveEntity(New DepartmentInstrument With {.DepartmentId = departmentId, .InstrumentId = instrumentId}, EntityState.Added)
        End Sub

        Public Sub RemoveDepartmentInstrument(link As DepartmentInstrument)
            ' Matches on DepartmentInstrumentId alone; the link's other fields are ignored.
            DeleteRows(Of DepartmentInstrument)(Function(l) l.DepartmentInstrumentId = link.DepartmentInstrumentId)
        End Sub

        ''' <summary>
        ''' The fee structure, with its fee items, that the instrument is charged by in the department; Nothing when none.
        ''' </summary>
        Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
            Using context = CreateContext()
                ' The first query reads only the fee-structure id from the link. With several
                ' links for the same pair, whichever the database returns first is used.
                Dim feeStructureId = context.DepartmentInstruments.Where(Function(l) l.DepartmentId = departmentId AndAlso l.InstrumentId = instrumentId).
                    Select(Function(l) l.FeeStructureId).FirstOrDefault()
                ' Include loads FeeItems eagerly, so they are filled before the context is
                ' disposed.
                Return context.FeeStructures.AsNoTracking().Include(Function(f) f.FeeItems).FirstOrDefault(Function(f) f.FeeStructureId = feeStructureId)
            End Using
        End Function
#End Region

#Region "Document-number counters"
        Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
            Using context = CreateContext()
                ' Only the names are returned, sorted, for the departments flagged to reset.
                Return context.Departments.Where(Function(d) d.ResetIncrementalAtStartOfYear).OrderBy(Function(d) d.Name).Select(Function(d) d.Name).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Starts the document numbers of the departments that reset yearly again at 1.
        ''' </summary>
        Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
            Using context = CreateContext()
                ' Each flagged department is loaded, tracked and set to 1, and one SaveChanges
                ' stores them all. Departments that are not flagged keep their counters.
                For Each department In context.Departments.Where(Function(d) d.ResetIncrementalAtStartOfYear)
                    department.NextIncremental = 1
                Next
                context.SaveChanges()
            End Using
        End Sub

        Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
            Using context = CreateContext()
                ' Find looks the department up by primary key. A missing department makes the call
                ' a silent no-op.
                Dim department = context.Departments.Find(departmentId)
                If department Is Nothing Then Return
                ' A null counter is taken as 0, so null becomes 1 and 7 becomes 8.
                department.NextIncremental = If(department.NextIncremental, 0) + 1
                context.SaveChanges()
            End Using
        End Sub
#End Region
    End Class
End Namespace
