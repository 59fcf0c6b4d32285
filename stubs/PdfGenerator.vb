' Stand-in for the maker's PDF library, which can't be had here: it hands the HTML to wkhtmltopdf.
Imports System.Diagnostics
Imports System.IO
Imports System.Text
Imports System.Threading.Tasks

Namespace Cylaza.Sysatro.PdfGenerator

    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""
        Public Property DebugMode As Boolean

        ''' <summary>
        ''' Turns SourceHtmlString into a PDF. With sendToResponse, the PDF is sent as the current
        ''' response, whole and with nothing after it, and "" is returned; on a failure nothing is
        ''' sent and ErrorString says why.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal sendToResponse As Boolean) As String
            ErrorString = ""
            Try
                Dim start As New ProcessStartInfo("wkhtmltopdf", "-q --encoding utf-8 - -") With {
                    .UseShellExecute = False, .RedirectStandardInput = True,
                    .RedirectStandardOutput = True, .RedirectStandardError = True}
                Dim pdf As New MemoryStream
                Using process As Process = Process.Start(start)
                    Dim reading As Task = process.StandardOutput.BaseStream.CopyToAsync(pdf)
                    Dim errors As Task(Of String) = process.StandardError.ReadToEndAsync()
                    Dim html As Byte() = Encoding.UTF8.GetBytes(SourceHtmlString)
                    process.StandardInput.BaseStream.Write(html, 0, html.Length)
                    process.StandardInput.Close()
                    reading.Wait()
                    process.WaitForExit()
                    If process.ExitCode <> 0 OrElse pdf.Length = 0 Then
                        ErrorString = "wkhtmltopdf exited with " & process.ExitCode & ": " & errors.Result
                        Return ""
                    End If
                End Using
                If sendToResponse Then
                    Dim response As HttpResponse = HttpContext.Current.Response
                    response.Clear()
                    response.ContentType = "application/pdf"
                    response.BinaryWrite(pdf.ToArray())
                    response.Flush()
                    response.SuppressContent = True
                    HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If
            Catch ex As Exception
                ErrorString = ex.Message
            End Try
            Return ""
        End Function
    End Class

End Namespace
