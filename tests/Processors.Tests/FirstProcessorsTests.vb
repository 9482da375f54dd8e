Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' AreAnyEmailAddressesInvalid returns True when any one address in the list fails its check.
    ''' So each case here pairs a valid address with the form under test.
    ''' </summary>
    Public Class EmailProcessorTests
        <Fact>
        Public Sub ValidAddressesAreNotInvalid()
            Assert.False(New EmailProcessor().AreAnyEmailAddressesInvalid(New List(Of String) From {"clerk@county.gov", "a.b@mail.example.org"}))
        End Sub

        ''' <summary>
        ''' Each case alone spoils the list: no at sign, nothing after the at sign, a display-name
        ''' form wrapped around an otherwise valid address, and the empty string.
        ''' </summary>
        <Theory>
        <InlineData("clerk.county.gov")>
        <InlineData("clerk@")>
        <InlineData("Clerk <clerk@county.gov>")>
        <InlineData("")>
        Public Sub OneInvalidAddressMakesTheListInvalid(address As String)
            Assert.True(New EmailProcessor().AreAnyEmailAddressesInvalid(New List(Of String) From {"clerk@county.gov", address}))
        End Sub

        <Fact>
        Public Sub EmptyListIsNotInvalidAndNothingThrows()
            ' An empty list holds no bad address, so the result is False. A Nothing list is not
            ' treated as empty: it raises ArgumentNullException.
            Dim processor As New EmailProcessor("ignored")
            Assert.False(processor.AreAnyEmailAddressesInvalid(New List(Of String)))
            Assert.Throws(Of ArgumentNullException)(Sub() processor.AreAnyEmailAddressesInvalid(Nothing))
        End Sub
    End Class

    Public Class DeathRecordsProcessorTests
        <Fact>
        Public Sub MaritalStatusPickListHasEveryMemberWithItsDescription()
            Dim items = New DeathRecordsProcessor().GetMaritalStatusTypes()
            ' The pick list has one item per MaritalStatus member, in ascending value order. Its
            ' display text comes from the member's description, not its name, as Separated shows.
            Assert.Equal([Enum].GetValues(GetType(MaritalStatus)).Length, items.Count)
            Assert.Equal(items.Select(Function(i) i.Value).OrderBy(Function(v) v), items.Select(Function(i) i.Value))
            Dim separated = items.Single(Function(i) i.Value = MaritalStatus.Separated)
            Assert.Equal("Married, but Separated", separated.DisplayText)
        End Sub
    End Class

    ''' <summary>
    ''' Collection("Database") puts these classes in one xUnit collection. They share the injected
    ''' DatabaseFixture and never run in parallel with each other.
    ''' </summary>
    <Collection("Database")>
    Public Class DatabaseProcessorsTests
        Private ReadOnly _db As DatabaseFixture

        Public Sub New(db As DatabaseFixture)
            _db = db
        End Sub

        <Fact>
        Public Sub FieldOptionsAreSavedAndReadBackInOrder()
            Dim processor As New FieldOptionProcessor(_db.ConnectionString)
            Dim options As New List(Of FieldOption) From {
                New FieldOption With {.FormId = 7, .FieldName = "Color", .OptionValue = "Red", .SortOrder = 2},
                New FieldOption With {.FormId = 7, .FieldName = "Color", .OptionValue = "Blue", .SortOrder = 1},
                New FieldOption With {.FormId = 8, .FieldName = "Color", .OptionValue = "Green", .SortOrder = 1}}
            ' Saving new rows assigns each one its key in place, which the next assertion relies
            ' on.
            processor.SaveFieldOptions(options)
            Assert.All(options, Sub(o) Assert.True(o.FieldOptionId > 0))

            ' Resaving a row that already has a key updates it rather than adding a second row, so
            ' form 7 still has two options.
            options(0).OptionValue = "Crimson"
            processor.SaveFieldOptions(New List(Of FieldOption) From {options(0)})

            ' GetFieldOptions(7) keeps only form 7 and orders by SortOrder. So Blue (1) comes
            ' before Crimson (2), and form 8's Green is left out.
            Dim saved = processor.GetFieldOptions(7)
            Assert.Equal({"Blue", "Crimson"}, saved.Select(Function(o) o.OptionValue))
        End Sub

        <Fact>
        Public Sub ErrorLogRowGetsItsIdAndIsMarkedEmailed()
            Dim processor As New ErrorLogProcessor(_db.ConnectionString)
            Dim entry As New ErrorLogEntity With {.ErrorDate = Date.Now, .ErrorMessage = "Disk full", .UserName = "clerk"}
            ' AddErrorLog fills ErrorLogId on the entity passed in.
            processor.AddErrorLog(entry)
            Assert.True(entry.ErrorLogId > 0)

            processor.LogEmail(entry.ErrorLogId)
            ' A fresh context reads the row back from the database, so the checks see what
            ' LogEmail stored: the flag and a stamp date.
            Using context As New DocuProDB(_db.ConnectionString)
                Dim saved = context.ErrorLogs.Find(entry.ErrorLogId)
                Assert.Equal("Disk full", saved.ErrorMessage)
                Assert.True(saved.Emailed)
                Assert.NotNull(saved.EmailedDate)
            End Using
        End Sub

        <Fact>
        Public Sub BusinessRegistrationIdOfDocumentOrZero()
            Dim registration As New BusinessRegistrationEntity With {.DocumentId = 4411, .BusinessName = "Main Street Bakery"}
            Using context As New DocuProDB(_db.ConnectionString)
                context.BusinessRegistrations.Add(registration)
                context.SaveChanges()
            End Using
            ' The registration is written straight through the context. The lookup returns its
            ' key, and 0 for a document with no registration.
            Dim processor As New BusinessRegistrationProcessor(_db.ConnectionString)
            Assert.Equal(registration.BusinessRegistrationId, processor.GetBusinessRegistrationIdByDocumentId(4411))
            Assert.Equal(0, processor.GetBusinessRegistrationIdByDocumentId(4412))
        End Sub
    End Class

    Public Class ProgramTests
        <Fact>
        Public Sub WaitsForTheSumOfItsTwoArguments()
            Dim exe = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Program.exe")
            ' Mono is detected by its runtime type. There the executable is started through the
            ' mono host, with its quoted path as the first argument; elsewhere it runs directly.
            Dim onMono = Type.GetType("Mono.Runtime") IsNot Nothing
            Dim start As New ProcessStartInfo(If(onMono, "mono", exe), If(onMono, $"""{exe}"" 2 -2", "2 -2")) With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using process = System.Diagnostics.Process.Start(start)
                ' Standard output is read to the end before WaitForExit, so a full pipe cannot
                ' block the child while the test waits on it.
                Dim output = process.StandardOutput.ReadToEnd()
                process.WaitForExit()
                ' With arguments 2 and -2, the program reports two parameters and waits their sum,
                ' 2 + -2 = 0 seconds.
                Assert.Contains("this process has 2 parameters", output)
                Assert.Contains("the process will wait 0 seconds", output)
            End Using
        End Sub
    End Class
End Namespace
