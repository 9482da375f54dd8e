Namespace Processors.Tests
    ''' <summary>
    ''' The later version of the iDoc export passes the same tests (see iDocExportTestsBase).
    ''' </summary>
    <Collection("Database")>
    Public Class iDocSyncProcessorTests
        Inherits iDocExportTestsBase

        Public Sub New(db As DatabaseFixture)
            MyBase.New(db, New iDocSyncProcessor(db.ConnectionString))
        End Sub
    End Class
End Namespace
