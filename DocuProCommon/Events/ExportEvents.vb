Namespace DocuProCommon.Events
    ''' <summary>
    ''' The historical index export made one more step (payload 0).
    ''' </summary>
    Public Class HistoricalIndexExportProgressChanged
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Integer)
    End Class

    ''' <summary>
    ''' The book vault export handled one more image (payload 0).
    ''' </summary>
    Public Class BookVaultExportProgressChanged
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Integer)
    End Class
End Namespace
