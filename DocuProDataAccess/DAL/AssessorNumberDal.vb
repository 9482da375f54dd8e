Namespace DocuProDataAccess.DAL
    Public Class AssessorNumberDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class
End Namespace
