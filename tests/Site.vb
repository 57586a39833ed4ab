Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>A browser session on the running site: signs in through the stand-in, then asks for the print page.</summary>
Public Class Site
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080")
    Private ReadOnly client As HttpClient

    Public Sub New(Optional ByVal signIn As String = "HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C1&OutletCode=O1&PHOUTLET=Main Outlet")
        client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
        If signIn <> "" Then Assert.Equal("OK", client.GetStringAsync(BaseUrl & "/SignIn.axd?" & signIn).Result)
    End Sub

    Public Function Send(ByVal query As String, Optional ByVal form As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Dim url As String = BaseUrl & "/Pharmacy/PrintPharmacy.aspx?" & query
        If form Is Nothing Then Return client.GetAsync(url).Result
        Return client.PostAsync(url, New FormUrlEncodedContent(form)).Result
    End Function

    Public Function Page(ByVal query As String) As String
        Dim response As HttpResponseMessage = Send(query)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the page back as a click of btPrint would, with hfbmcslno holding slno.</summary>
    Public Function ClickPrintButton(ByVal reqType As String, ByVal slno As String) As HttpResponseMessage
        Dim html As String = Page("ReqType=none")
        Dim field = Function(name As String) Regex.Match(html, "id=""" & name & """ value=""([^""]*)""").Groups(1).Value
        Return Send("ReqType=" & reqType, New Dictionary(Of String, String) From {
            {"__VIEWSTATE", field("__VIEWSTATE")}, {"__EVENTVALIDATION", field("__EVENTVALIDATION")},
            {"__EVENTTARGET", "btPrint"}, {"__EVENTARGUMENT", ""}, {"hfbmcslno", slno}})
    End Function

    ''' <summary>The Session value that the API requests want for message: its HMAC-SHA256 under "ElAPISession", in hex.</summary>
    Public Shared Function ApiSession(ByVal message As String) As String
        Using hmac As New HMACSHA256(Text.Encoding.UTF8.GetBytes("ElAPISession"))
            Return BitConverter.ToString(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(message))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>The stored print count of bill slno.</summary>
    Public Shared Function BillPrintCount(ByVal slno As Integer) As Integer
        Return CInt(Query("SELECT bmn_printcount FROM ph_bill WHERE bmc_slno = " & slno))
    End Function

    ''' <summary>What the page put into PrintAreaDiv, trimmed.</summary>
    Public Shared Function PrintArea(ByVal html As String) As String
        Dim m As Match = Regex.Match(html, "<div id=""PrintAreaDiv""[^>]*>(.*)</div>\s*<div id=""divconfirmation""", RegexOptions.Singleline)
        Assert.True(m.Success, "no PrintAreaDiv")
        Return m.Groups(1).Value.Trim()
    End Function

    ''' <summary>The text of a PDF response, through pdftotext, or Nothing when the body is no PDF.</summary>
    Public Shared Function PdfText(ByVal response As HttpResponseMessage) As String
        Dim bytes As Byte() = response.Content.ReadAsByteArrayAsync().Result
        If bytes.Length < 5 OrElse Text.Encoding.ASCII.GetString(bytes, 0, 5) <> "%PDF-" Then Return Nothing
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, bytes)
        Dim info As New ProcessStartInfo("pdftotext", "-layout """ & file & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using proc As Process = Process.Start(info)
            Dim text As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            IO.File.Delete(file)
            Return text
        End Using
    End Function

    ''' <summary>One value from the site's database, through psql.</summary>
    Public Shared Function Query(ByVal sql As String) As String
        Dim info As New ProcessStartInfo("psql", "-tA -h 127.0.0.1 -U pharmacy pharmacy -c """ & sql & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("PGPASSWORD") = "pharmacy"
        Using proc As Process = Process.Start(info)
            Dim text As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return text.Trim()
        End Using
    End Function
End Class
