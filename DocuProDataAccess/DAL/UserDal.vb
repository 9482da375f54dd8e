Namespace DocuProDataAccess.DAL
    Public Class UserDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' True when one of the user's roles grants the security key.
        ''' </summary>
        Public Function IsUserAuthorized(userId As Integer, securityKey As String) As Boolean
            Using context = CreateContext()
                Return context.UserRoles.Where(Function(r) r.UserId = userId).
                    Join(context.RolePermissions, Function(r) r.RoleId, Function(p) p.RoleId, Function(r, p) p).
                    Any(Function(p) p.SecurityKey = securityKey)
            End Using
        End Function
    End Class
End Namespace
