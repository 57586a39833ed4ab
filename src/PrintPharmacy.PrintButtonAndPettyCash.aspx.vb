' Backs the pharmacy print page in two ways: the print button raises a stored print count for the
' current bill, and PrintPettyCash renders a petty cash voucher into PrintAreaDiv. The bill number
' comes from the hfbmcslno hidden field, and the request's ReqType decides which business object
' updates the count. The voucher is built by loading an HTML template, filling its bracketed
' placeholders from one petty cash query, and adding a generated item table. Failures in either
' path are written to the log file and not rethrown, so the page still renders.
Imports System.IO
Imports System.Data
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Text
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Drawing

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    Protected Sub btPrint_ServerClick(sender As Object, e As EventArgs) Handles btPrint.ServerClick

        Try

            ' An empty hidden field means no bill is loaded, so the click changes nothing.
            If hfbmcslno.Value <> "" Then
                ' Medicine-return bills keep their count through MedicineReturnBLL. Any other
                ' ReqType, including none, uses PharmacyBLL.
                If Request("ReqType") = "BL_PrintMedicineReturn" Then
                    Dim MedReturnbll As New Cylaza.Mediware.CAS.Domain.MedicineReturnBLL
                    Dim cnt As Integer = 0
                    Dim bmcslno As String = hfbmcslno.Value.ToString
                    cnt = MedReturnbll.GetPrintCount(bmcslno)
                    ' The count is read, raised by one, then written back, so a bill with a stored
                    ' count of 2 is saved as 3.
                    cnt = cnt + 1
                    MedReturnbll.UpdateBillForPrint(bmcslno, cnt)
                Else
                    Dim phbll As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
                    Dim cnt As Integer = 0
                    Dim bmcslno As String = hfbmcslno.Value.ToString
                    cnt = phbll.GetPrintCount(bmcslno)
                    cnt = cnt + 1
                    phbll.UpdateBillForPrint(bmcslno, cnt)
                End If
            End If
        Catch ex As Exception
            _genfun.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' pccslno selects the petty cash record. Header fields come from the first returned row, and
    ''' every row becomes one item line. If no rows come back, PrintAreaDiv keeps its earlier
    ''' content.
    ''' </summary>
    Private Sub PrintPettyCash(ByVal pccslno As String)
        Dim dt As New DataTable
        Dim dt_currency As DataTable
        Dim content As String = ""
        Dim rowCount As Integer = 0
        Dim pettybll As New Cylaza.Mediware.CAS.Domain.PhPettyCashBLL

        Dim sb = New StringBuilder
        Dim total As Double = 0.0
        Dim sr2 As StreamReader
        Dim fs1 As FileInfo
        Dim htmlFolderPath As String
        Dim Currency As String = ""
        Dim CurrencyCoin As String = ""
        sb.Append("")

        Try

            Dim opbillsbll1 As New OPBillBLL
            dt_currency = opbillsbll1.GetCurrencyAsDt()
            ' Without a currency row, both names stay empty and the amount in words is built with
            ' empty currency strings.
            If dt_currency.Rows.Count > 0 Then
                ' Appending an empty string turns a DBNull column into an empty string instead of
                ' failing.
                Currency = dt_currency.Rows(0)("CURRANCY") & ""
                CurrencyCoin = dt_currency.Rows(0)("COINNOTATION") & ""
            End If


            spTitle.InnerText = ""
            htmlFolderPath = Server.MapPath("~") + "\Html\"
            fs1 = New System.IO.FileInfo(htmlFolderPath + "OPPettyCash.htm")
            sr2 = fs1.OpenText
            content = Server.HtmlDecode(sr2.ReadToEnd())
            sr2.Close()
            _genfun.HospitalInformation(content, "")
            dt = pettybll.PettyCashPrintPharmacy(pccslno)
            If dt.Rows.Count > 0 Then
                content = content.Replace("[pettycashno]", Server.HtmlEncode(dt.Rows(0)("PC_NO").ToString()))
                content = content.Replace("[date]", Server.HtmlEncode(dt.Rows(0)("PCD_DATE").ToString()))
                content = content.Replace("[Ptype]", Server.HtmlEncode(dt.Rows(0)("CASHTYPE").ToString()))
                ' A PCC_CANCEL value of C marks the voucher as (Cancelled). Any other value blanks
                ' the placeholder.
                content = content.Replace("[Cancel]", IIf(dt.Rows(0)("PCC_CANCEL").ToString() = "C", "(Cancelled)", ""))

                sb.AppendLine("        <table id='tblproList' style='width:80%;margin-left: 8%;'>")
                sb.AppendLine("    <thead>")
                sb.AppendLine("      <tr style='background-color :#4FCDFF ;height:20px;' >")
                sb.AppendLine("        <th align='left' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                sb.AppendLine("        <th  align='left' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>Description</th>")
                sb.AppendLine("        <th  align='right' style='width:3px;color:white;padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody >")

                For Each dr As DataRow In dt.Select()
                    rowCount += 1
                    ' Each row's totamt feeds the grand total. For example, rows of 100.5 and 49.5
                    ' give 150, which prints as 150.00 when decimalCount is 2.
                    total += Convert.ToDouble(dr("totamt"))
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & rowCount & "</td>")
                    sb.AppendLine("<td style='width:5px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Server.HtmlEncode(Convert.ToString(dr("pcc_desc"))) & "</td>")
                    ' A zero amount prints as 0 formatted to decimalCount places, so the line is
                    ' not left blank.
                    sb.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(IIf(Convert.ToDouble(dr("totamt")) <> 0, dr("totamt").ToString, 0), decimalCount) & "</td>")
                    sb.AppendLine("</tr>")
                Next
                sb.AppendLine("        </tbody></table>")
                ' The whole table replaces the single [item List] marker, so the template decides
                ' where the list appears.
                content = content.Replace("[item List]", sb.ToString())
                ' The total is the sum of the listed lines. A zero value still prints, formatted to
                ' decimalCount places.
                content = content.Replace("[Total]", FormatNumber(total, decimalCount))
                content = content.Replace("[PrintDate]", Date.Today)
                content = content.Replace("[user]", Server.HtmlEncode(Session("UserName").ToString))
                content = content.Replace("[counter]", Server.HtmlEncode(dt.Rows(0)("PHC_NAME").ToString))
                ' The same running total is converted to Decimal for the words form, so the
                ' figures and the words describe one value.
                Dim words As String = _genfun.NumberToWords(CDec(total), decimalCount, Currency, CurrencyCoin, "")
                content = content.Replace("[rupees]", Server.HtmlEncode(words))
                PrintAreaDiv.InnerHtml = content
            End If

        Catch ex As Exception
            _genfun.AddToLogFile("Method : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
