Namespace DocuProCommon.Events
    ''' <summary>
    ''' The user cancelled the background job (payload True).
    ''' </summary>
    Public Class DataIntegrationWorkerBackgroundWorkerCancelled
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Boolean)
    End Class

    ''' <summary>
    ''' The background job finished one more item (payload: the progress increment or count).
    ''' </summary>
    Public Class DataIntegrationWorkerBackgroundWorkerReportedProgress
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Integer)
    End Class
End Namespace
