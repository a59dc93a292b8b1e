Imports System.IO
Imports System.Text
Imports System.Web

Namespace Cylaza.Mediware.PdfGenerator
    ''' <summary>Converts an HTML string to PDF with wkhtmltopdf (HTML on standard input, PDF on standard output).</summary>
    Public Class PDFGenerator
        Public Property SourceHtmlString As String
        Public Property ErrorString As String = ""
        Public Property DebugMode As Boolean

        ''' <summary>
        ''' Converts SourceHtmlString. With toResponse the PDF is written to the current response,
        ''' which then takes nothing more, and "" is returned; otherwise the PDF comes back in
        ''' Base64. On failure ErrorString holds wkhtmltopdf's message and "" is returned.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal toResponse As Boolean) As String
            Dim info As New ProcessStartInfo("wkhtmltopdf", "--quiet --encoding utf-8 - -")
            info.UseShellExecute = False
            info.RedirectStandardInput = True
            info.RedirectStandardOutput = True
            info.RedirectStandardError = True
            Dim pdf As New MemoryStream()
            Using p As Process = Process.Start(info)
                Dim errors = p.StandardError.ReadToEndAsync()
                Dim output = p.StandardOutput.BaseStream.CopyToAsync(pdf)
                Dim html() As Byte = Encoding.UTF8.GetBytes(SourceHtmlString & "")
                p.StandardInput.BaseStream.Write(html, 0, html.Length)
                p.StandardInput.Close()
                output.Wait()
                p.WaitForExit()
                If pdf.Length = 0 Then
                    ErrorString = "wkhtmltopdf exit code " & p.ExitCode & ": " & errors.Result
                    Return ""
                End If
            End Using
            If Not toResponse Then
                Return Convert.ToBase64String(pdf.ToArray())
            End If
            Dim response As HttpResponse = HttpContext.Current.Response
            response.BinaryWrite(pdf.ToArray())
            response.Flush()
            response.SuppressContent = True
            Return ""
        End Function
    End Class
End Namespace
