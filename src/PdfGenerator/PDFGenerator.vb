Imports System.Diagnostics
Imports System.IO

Namespace Cylaza.Mediware.PdfGenerator

    ''' <summary>
    ''' Turns SourceHtmlString into a PDF with the wkhtmltopdf on the PATH and sends it to the
    ''' browser. A failed conversion sends nothing and sets ErrorString.
    ''' </summary>
    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""
        Public Property DebugMode As Boolean

        ''' <summary>
        ''' With writeToResponse, sends the PDF as the whole body of the response, under the headers
        ''' that the caller set, and returns ""; otherwise returns the PDF in Base64.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal writeToResponse As Boolean) As String
            Dim pdf As Byte() = ConvertHtml(False)
            If pdf Is Nothing Then Return ""
            If Not writeToResponse Then Return Convert.ToBase64String(pdf)
            SendPdf(pdf)
            Return ""
        End Function

        ''' <summary>Sends the PDF as a download named fileName (inline when openInline), in landscape when asked.</summary>
        Public Sub GenerateAndDownloadPdf(ByVal fileName As String, ByVal openInline As Boolean, ByVal landscape As Boolean)
            Dim pdf As Byte() = ConvertHtml(landscape)
            If pdf Is Nothing Then Return
            Dim response As HttpResponse = HttpContext.Current.Response
            response.ContentType = "application/pdf"
            response.AddHeader("content-disposition", If(openInline, "inline", "attachment") & ";filename=" & fileName)
            SendPdf(pdf)
        End Sub

        ''' <summary>Replaces what the page has written so far with the PDF, and keeps out what it writes after.</summary>
        Private Sub SendPdf(ByVal pdf As Byte())
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.BinaryWrite(pdf)
            response.Flush()
            response.SuppressContent = True
        End Sub

        Private Function ConvertHtml(ByVal landscape As Boolean) As Byte()
            ErrorString = ""
            Try
                Dim info As New ProcessStartInfo("wkhtmltopdf", "--quiet --encoding utf-8" & If(landscape, " -O Landscape", "") & " - -")
                info.UseShellExecute = False
                info.RedirectStandardInput = True
                info.RedirectStandardOutput = True
                info.RedirectStandardError = True
                Using proc As Process = Process.Start(info)
                    Dim errors = proc.StandardError.ReadToEndAsync()
                    Using input As New StreamWriter(proc.StandardInput.BaseStream, New Text.UTF8Encoding(False))
                        input.Write(SourceHtmlString)
                    End Using
                    Dim pdf As New MemoryStream
                    proc.StandardOutput.BaseStream.CopyTo(pdf)
                    proc.WaitForExit()
                    If proc.ExitCode <> 0 OrElse pdf.Length = 0 Then
                        ErrorString = "wkhtmltopdf exit " & proc.ExitCode & ": " & errors.Result
                        Return Nothing
                    End If
                    Return pdf.ToArray()
                End Using
            Catch ex As Exception
                ErrorString = ex.Message
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
