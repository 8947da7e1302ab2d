' Stand-in for NReco.PdfGenerator's HtmlToPdfConverter (a commercial wrapper, not served for this
' use): the HTML goes to the system's wkhtmltopdf program through temporary files and the PDF bytes
' come back. License.SetLicenseKey keeps no state.
Imports System.Diagnostics
Imports System.IO

Namespace NReco.PdfGenerator

    Public Class HtmlToPdfConverter

        Public ReadOnly Property License As New LicenseInfo()

        Public Function GeneratePdf(strHtml As String) As Byte()
            Dim strHtmlFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".html")
            Dim strPdfFile As String = Path.ChangeExtension(strHtmlFile, ".pdf")
            Try
                File.WriteAllText(strHtmlFile, strHtml, Text.Encoding.UTF8)
                Dim objStart As New ProcessStartInfo("wkhtmltopdf", "-q --encoding utf-8 """ & strHtmlFile & """ """ & strPdfFile & """")
                objStart.UseShellExecute = False
                objStart.RedirectStandardError = True
                Using objProcess As Process = Process.Start(objStart)
                    Dim strError As String = objProcess.StandardError.ReadToEnd()
                    objProcess.WaitForExit()
                    If Not File.Exists(strPdfFile) Then Throw New Exception("PDF generation failed: " & strError)
                End Using
                Return File.ReadAllBytes(strPdfFile)
            Finally
                File.Delete(strHtmlFile)
                File.Delete(strPdfFile)
            End Try
        End Function

        Public Class LicenseInfo
            Public Sub SetLicenseKey(strOwner As String, strKey As String)
            End Sub
        End Class

    End Class

End Namespace
