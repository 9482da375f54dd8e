Namespace DocuProCommon.Core
    Public Module DocuProCommonModule
        ''' <summary>
        ''' The one event aggregator of the process: background jobs and the screens that run them talk through it.
        ''' </summary>
        Public ReadOnly Property DocuProEventAggregator As Microsoft.Practices.Prism.Events.IEventAggregator = New Microsoft.Practices.Prism.Events.EventAggregator()
    End Module
End Namespace
