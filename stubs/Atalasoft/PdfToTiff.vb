' STUB (see Imaging.vb): the PDF-to-TIFF converter class the processors name, under both its names. Rendering PDF
' pages is a renderer's work: it hands on to Ghostscript (the "gs" program, Debian's ghostscript package).
Namespace IxroliaAtalasoft
    Public Class IxroliaAtalasoft
        ''' <summary>
        ''' Renders every page of the PDF into one multipage Group 4 TIFF at 300 dpi; throws when Ghostscript fails.
        ''' </summary>
        Public Sub ConvertPdfToTiff(sourcePdfPath As String, outputTiffPath As String)
            ' Ghostscript reads a % in the output name as a page-number format.
            Dim arguments = $"-q -dNOPAUSE -dBATCH -dSAFER -sDEVICE=tiffg4 -r300 ""-sOutputFile={outputTiffPath.Replace("%", "%%")}"" ""{sourcePdfPath}"""
            Dim startInfo As New Diagnostics.ProcessStartInfo("gs", arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True}
            Using process = Diagnostics.Process.Start(startInfo)
                Dim output = process.StandardOutput.ReadToEndAsync()
                Dim errors = process.StandardError.ReadToEnd()
                process.WaitForExit()
                If process.ExitCode <> 0 Then
                    Throw New IO.IOException($"Ghostscript could not convert {sourcePdfPath} (exit code {process.ExitCode}): {errors}{output.Result}")
                End If
            End Using
        End Sub
    End Class
End Namespace

Namespace TylerAtalasoft
    ''' <summary>
    ''' The same converter under the name ERecordingProcessor uses.
    ''' </summary>
    Public Class TylerAtalasoft
        Inherits Global.IxroliaAtalasoft.IxroliaAtalasoft
    End Class
End Namespace
