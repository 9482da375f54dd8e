' Holds a private constant that names LZW-compressed TIFF as the imaging processor's output
' format; the class as shown declares no methods or other state that works with it.
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.ImageProcessing.Transforms
Imports DocuProCommon.Exceptions
Imports DocuProSecUtil
Imports DocuProDataAccess.DAL
Imports Atalasoft.Imaging.ImageProcessing
Imports Atalasoft.Imaging.WinControls
Imports Atalasoft.Imaging.Codec.Pdf
Imports DocuProCommon.Enums
Imports DocuProDataAccess.Entities
Imports DocuProCommon.Core.Logger
Imports DocuProDataAccess.Core.Enums
Imports System.Drawing.Imaging
Imports Atalasoft.Imaging.AtalaImage
Imports DocuProCommon.Entities
Imports System.Management

Namespace Processors
Public Class ImagingProcessor
    Private Const TIF_OUTPUT_FORMAT As String = "tifflzw"

End Class
End Namespace
