Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The shared helpers of the print pages.</summary>
    Public Class GenFunction

        ''' <summary>Appends a line, with the exception's stack when given, to ~/Errorlog/Log_yyyyMMdd.txt.</summary>
        Public Sub AddToLogFile(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal moduleName As String = "", Optional ByVal userCode As String = "")
            Try
                Dim folder As String = Path.Combine(HttpRuntime.AppDomainAppPath, "Errorlog")
                Directory.CreateDirectory(folder)
                Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & moduleName & " " & userCode & " " & message
                If ex IsNot Nothing Then line &= Environment.NewLine & ex.ToString()
                File.AppendAllText(Path.Combine(folder, "Log_" & DateTime.Today.ToString("yyyyMMdd") & ".txt"), line & Environment.NewLine)
            Catch
                ' Logging never breaks a print.
            End Try
        End Sub

        ''' <summary>The appSettings value of key, or "" when it is not set.</summary>
        Public Function GetConfiguration(ByVal key As String) As String
            Return ConfigurationManager.AppSettings(key) & ""
        End Function

        ''' <summary>value as a date in format, or "" when it holds no date.</summary>
        Public Function GetDateString(ByVal value As Object, ByVal format As String) As String
            Dim dateValue As Date
            If Not ConvertToDate(value, dateValue, "dd/MM/yyyy") Then Return ""
            Return dateValue.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Puts value into result: a date as it is, text read in format (or any date form). False when it holds no date.</summary>
        Public Function ConvertToDate(ByVal value As Object, ByRef result As Date, ByVal format As String) As Boolean
            If TypeOf value Is Date Then
                result = CDate(value)
                Return True
            End If
            Dim text As String = Convert.ToString(value).Trim()
            Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result) _
                OrElse Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

        ''' <summary>The HMAC-SHA256 of message under key, as lower-case hex when asHex, else Base64.</summary>
        Public Function GetHMACSHA256(ByVal message As String, ByVal key As String, ByVal asHex As Boolean) As String
            Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
                Dim hash As Byte() = hmac.ComputeHash(Encoding.UTF8.GetBytes(message))
                If Not asHex Then Return Convert.ToBase64String(hash)
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

        ''' <summary>
        ''' Fills the hospital placeholders [HospitalName], [HospitalAddress] and [HospitalPhone]
        ''' of html in place, from the hospital ouCode, or the first hospital when it is blank.
        ''' </summary>
        Public Sub HospitalInformation(ByRef html As String, ByVal ouCode As String)
            Dim crit As New Criteria
            If ouCode <> "" Then crit.Add("HoCode", "=", ouCode, "")
            Dim hospitals As List(Of HospitalDto) = New HospitalBLL().Retrieve(crit)
            If hospitals.Count = 0 Then Return
            html = html.Replace("[HospitalName]", HttpUtility.HtmlEncode(hospitals(0).HospitalName)) _
                       .Replace("[HospitalAddress]", HttpUtility.HtmlEncode(hospitals(0).HospitalAddress)) _
                       .Replace("[HospitalPhone]", HttpUtility.HtmlEncode(hospitals(0).HospitalPhone))
        End Sub

        ''' <summary>
        ''' The amount in words: "Currency Words and Coins Coin Only", the coins being the first
        ''' decimals digits after the point. lowerCase "Y" gives it in lower case.
        ''' </summary>
        Public Function NumberToWords(ByVal amount As Decimal, ByVal decimals As Integer, ByVal currency As String, ByVal coin As String, Optional ByVal lowerCase As String = "") As String
            amount = Math.Abs(Math.Round(amount, decimals))
            Dim whole As Decimal = Decimal.Truncate(amount)
            Dim coins As Decimal = Decimal.Truncate((amount - whole) * CDec(10 ^ decimals))
            Dim words As String = (currency & " " & If(whole = 0, "Zero", WholeToWords(whole))).Trim()
            If coins > 0 Then words &= " and " & (WholeToWords(coins) & " " & coin).Trim()
            words &= " Only"
            Return If(lowerCase = "Y", words.ToLower(), words)
        End Function

        Private Function WholeToWords(ByVal number As Decimal) As String
            Dim ones As String() = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
                "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
            Dim tens As String() = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
            Dim scales As String() = {"", " Thousand", " Million", " Billion", " Trillion"}
            Dim parts As New List(Of String)
            Dim scale As Integer = 0
            While number > 0
                Dim group As Integer = CInt(number Mod 1000)
                If group > 0 Then
                    Dim text As String = If(group >= 100, ones(group \ 100) & " Hundred ", "")
                    Dim rest As Integer = group Mod 100
                    text &= If(rest < 20, ones(rest), tens(rest \ 10) & " " & ones(rest Mod 10))
                    parts.Insert(0, text.Trim() & scales(scale))
                End If
                number = Decimal.Truncate(number / 1000)
                scale += 1
            End While
            Return String.Join(" ", parts)
        End Function

        ''' <summary>
        ''' The print tables of a template: each &lt;!--[PrintTableStart] ... [PrintTableEnd]--&gt;
        ''' section holds one PrintTable element whose attributes give its name and styles, and whose
        ''' Fields elements give its columns. A section that does not parse is left out.
        ''' </summary>
        Public Function GetPrintTable(ByVal html As String) As PrintTableList
            Dim tables As New PrintTableList
            Dim startAt As Integer = html.IndexOf("<!--[PrintTableStart]")
            While startAt >= 0
                Dim endAt As Integer = html.IndexOf("[PrintTableEnd]-->", startAt)
                If endAt < 0 Then Exit While
                Try
                    Dim xmlDoc As New XmlDocument
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.LoadXml(html.Substring(startAt + 21, endAt - startAt - 21).Trim())
                    Dim node As XmlElement = xmlDoc.DocumentElement
                    Dim table As New PrintTable With {
                        .Name = node.GetAttribute("Name"),
                        .TableStyle = node.GetAttribute("TableStyle"),
                        .HeaderRowStyle = node.GetAttribute("HeaderRowStyle"),
                        .HeaderDefaultCellStyle = node.GetAttribute("HeaderDefaultCellStyle"),
                        .ItemRowStyle = node.GetAttribute("ItemRowStyle"),
                        .ItemDefaultCellStyle = node.GetAttribute("ItemDefaultCellStyle"),
                        .FooterRowStyle = node.GetAttribute("FooterRowStyle"),
                        .FooterDefaultCellStyle = node.GetAttribute("FooterDefaultCellStyle"),
                        .ItemSubDetails = node.GetAttribute("ItemSubDetails"),
                        .ItemSubTotal = node.GetAttribute("ItemSubTotal") = "True"}
                    For Each fieldNode As XmlElement In node.SelectNodes("Fields")
                        table.Fields.Add(New PrintField With {
                            .Id = fieldNode.GetAttribute("id"),
                            .Title = fieldNode.GetAttribute("Title"),
                            .Visible = fieldNode.GetAttribute("Visible") = "True",
                            .HeaderStyle = fieldNode.GetAttribute("HeaderStyle"),
                            .ItemStyle = fieldNode.GetAttribute("ItemStyle"),
                            .FooterStyle = fieldNode.GetAttribute("FooterStyle")})
                    Next
                    tables.Add(table)
                Catch ex As XmlException
                    AddToLogFile("GetPrintTable: " & ex.Message, Nothing, "", "")
                End Try
                startAt = html.IndexOf("<!--[PrintTableStart]", endAt)
            End While
            Return tables
        End Function

    End Class

End Namespace
