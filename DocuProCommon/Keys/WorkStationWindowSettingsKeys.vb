Namespace DocuProCommon.Keys
    ''' <summary>
    ''' Option keys of the window positions kept per workstation.
    ''' </summary>
    Public Class WorkStationWindowSettingsKeys
        Public Const MainWindowLocationX As String = "main_window_location_x"
        Public Const MainWindowLocationY As String = "main_window_location_y"
        Public Const ImageViewerLocationX As String = "image_viewer_location_x"
        Public Const ImageViewerLocationY As String = "image_viewer_location_y"
    End Class
End Namespace
