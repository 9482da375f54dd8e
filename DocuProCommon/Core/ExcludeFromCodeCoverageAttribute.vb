Imports DocuProCommon.Enums

Namespace DocuProCommon.Core.Attributes
    ''' <summary>
    ''' Marks a member that code coverage leaves out, with the reason it is left out.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Constructor Or AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=True)>
    Public Class ExcludeFromCodeCoverageAttribute
        Inherits Attribute

        Public ReadOnly Property Reason As ExcludeFromCodeCoverageReasons?

        Public Sub New()
        End Sub

        Public Sub New(reason As ExcludeFromCodeCoverageReasons)
            Me.Reason = reason
        End Sub
    End Class
End Namespace
