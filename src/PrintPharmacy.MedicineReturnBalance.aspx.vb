' Builds a printable medicine-return balance bill from one bill serial and one return serial, then
' sends it both to a PDF download and to the browser's print dialog. PrintMedicineReturnBalance
' reads an HTML template from the Html folder and fills its bracketed placeholders from the first
' row of the return-balance query. It replaces [item List] with a table built from every row. The
' MHC_GST pharmacy parameter decides the tax columns, so the header, body and footer branches must
' change together. Per-row amounts are summed into payable, net, gross, tax and claim figures, and
' the payable and claim figures are also written out in words.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator
Imports System.Math
Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Fills the MedicineReturnBalance.htm template with header fields, an item table and totals,
    ''' and generates a PDF named MedicineReturnBalance.pdf. bmcSlno may arrive wrapped in single
    ''' quotes, which are stripped; mrcslno is passed to the query unchanged. Any exception is only
    ''' written to the log file.
    ''' </summary>
    Private Sub PrintMedicineReturnBalance(ByVal bmcSlno As String, ByVal mrcslno As String)
        Dim PreamblDt As New DataTable
        Dim CurrencyDT As DataTable
        Dim Str_HtmlPrintString As String = ""
        Dim intsino As Integer = 0
        Dim Medicinereturn As New MedicineReturnBLL
        Dim Dt_ForReturn As New DataTable
        Dim sb As New StringBuilder
        Dim pharm As New PharmacyBLL
        Dim decgsttotal As Decimal = 0.0
        ' Left uninitialised, so as a Decimal it starts at zero before the loop adds each row's
        ' discount.
        Dim decdisctotal As Decimal

        Dim decTotalRoundOff As Decimal = Decimal.Zero

        Dim strPayMode As String = ""
        Dim dtparm As New DataTable
        Dim pharmbal As New PharmacyBLL
        Dim str_Currency As String = ""
        Dim str_Currencycoinnotation As String = ""
        sb.Append("")
        Dim str_ClaimInWords As String
        Dim str_Payable As String
        Dim cancelled As String = ""
        Dim StrPrintBilltype As String

        Dim DtUserInfo As DataTable
        Dim objMenuBLL As MenuBLL

        Dim age As String = ""

        Dim strGst As String


        Try

            str_ClaimInWords = ""

            Dim obj As New OPBillBLL
            ' The first currency row supplies the currency name and coin notation that
            ' NumberToWords uses; with no rows, both stay empty strings.
            CurrencyDT = obj.GetCurrencyAsDt

            If (CurrencyDT.Rows.Count > 0) Then
                str_Currency = CurrencyDT.Rows(0).Item("CURRANCY") & ""
                str_Currencycoinnotation = CurrencyDT.Rows(0).Item("COINNOTATION") & ""
            End If

            ' Template folder under the application root; the file name is appended when the
            ' FileInfo is built.
            Dim path As String = Server.MapPath("~") & "\Html\"
            Dim objStreamReader_input_html As StreamReader

            Dim Fi_InputHtml As New FileInfo(path & "MedicineReturnBalance.htm")

            spTitle.InnerText = ""
            ' Hides the page title and removes the top margin so the filled bill is the only
            ' visible content when printed.
            RunScript("$('.TitleDisplay').hide();", True)
            RunScript("$('#PGBorder').css({'margin-top': '0px'});", True)

            dtparm = pharmbal.GetParamDetails(Session.Item("HoCode").ToString, Session.Item("PHCode").ToString)
            ' strGst picks the tax layout used in the header, rows and footer: "V" gives one
            ' Tax%/Tax Amt pair, "Y" gives CGST and SGST columns, and any other value gives no tax
            ' columns. Rows(0) expects at least one parameter row.
            strGst = dtparm.Rows(0).Item("MHC_GST").ToString

            objStreamReader_input_html = Fi_InputHtml.OpenText()
            ' The template is HTML-decoded once, before any Replace, so all placeholders below are
            ' matched against the decoded text.
            Str_HtmlPrintString = Server.HtmlDecode(objStreamReader_input_html.ReadToEnd())
            objStreamReader_input_html.Close()
            _genfun.HospitalInformation(Str_HtmlPrintString, "")

            ' Removes leading and trailing single quotes only, e.g. "'1024'" becomes "1024";
            ' quotes inside the value stay.
            bmcSlno = bmcSlno.TrimStart("'"c)
            bmcSlno = bmcSlno.TrimEnd("'"c)
            PreamblDt = Medicinereturn.GetMedicineReturnBalanceDetails(bmcSlno, mrcslno, "")

            ' An empty result skips all printing and only shows the "no balance item" warning in
            ' the Else branch.
            If PreamblDt.Rows.Count > 0 Then
                cancelled = ""
                If PreamblDt.Rows(0).Item("BMC_CANCEL").ToString() = "Y" Then
                    cancelled = "CANCELLED"
                End If

                ' Maps the bill's cash/credit code to a title, with "CANCELLED" appended when
                ' BMC_CANCEL is "Y"; any other code leaves [Billtype] unreplaced in the output.
                Select Case PreamblDt.Rows(0).Item("BMC_CACR").ToString()
                    Case "O"
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Billtype]", "OP CREDIT BILL  " & cancelled)
                    Case "C"
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Billtype]", "CASH BILL  " & cancelled)

                    Case "R"
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Billtype]", "CREDIT BILL  " & cancelled)
                    Case "M"
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelled)
                    Case "I"
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Billtype]", "IP CREDIT BILL  " & cancelled)

                End Select


                DtUserInfo = New DataTable
                objMenuBLL = New MenuBLL

                Dim allowOriginalBillPrint As Boolean = False

                ' Fetches the user's menu rows; the loop below sets the flag if any row carries
                ' the ALLOW_ORIGINAL_BILL_PRINT unique ID.
                DtUserInfo = objMenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")

                Dim I As Integer

                If DtUserInfo.Rows.Count > 0 Then
                    For I = 0 To DtUserInfo.Rows.Count - 1
                        If DtUserInfo.Rows(I).Item("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            allowOriginalBillPrint = True
                        End If
                    Next
                End If
                ' The count is looked up by bill serial alone. For example, a count of 2 prints
                ' "Duplicate Bill" for users without the permission and a blank for users with it;
                ' a count of 0 or 1 always prints a blank.
                Dim printcount As Integer = Medicinereturn.GetPrintCount(bmcSlno)
                Dim BmCNo As String = ""
                If printcount > 1 Then
                    If allowOriginalBillPrint = False Then
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[DuplicateBill]", "")

                    End If
                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[DuplicateBill]", "")
                End If

                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Patient Id]", PreamblDt.Rows(0).Item("PT_NO").ToString())
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[contactno]", "")

                ' IIf evaluates both branches, but only the non-null value is substituted.
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[PatientName]", IIf(IsDBNull(PreamblDt.Rows(0).Item("ptc_ptname")), "", PreamblDt.Rows(0).Item("ptc_ptname")))

                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[department]", PreamblDt.Rows(0).Item("DPC_DESC"))
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Bill No]", PreamblDt.Rows(0).Item("BM_NO"))
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Bill Date]", PreamblDt.Rows(0).Item("BMD_DATE"))


                age = ""


                ' Shows one age unit only, preferring years, then months, then days, and skips
                ' zero values. For example, year 0, month 5 and day 12 gives "5 M". If all are
                ' zero or null, [Age] becomes empty.
                If Not IsDBNull(PreamblDt.Rows(0).Item("bmn_yearage")) Then
                    If Val(PreamblDt.Rows(0).Item("bmn_yearage")) > 0 Then
                        age = PreamblDt.Rows(0).Item("bmn_yearage") & " Y"
                    End If
                End If
                If Not IsDBNull(PreamblDt.Rows(0).Item("bmn_monthage")) And age = "" Then
                    If Val(PreamblDt.Rows(0).Item("bmn_monthage")) > 0 Then
                        age = PreamblDt.Rows(0).Item("bmn_monthage") & " M"
                    End If
                End If


                If Not IsDBNull(PreamblDt.Rows(0).Item("bmn_dayage")) And age = "" Then
                    If Val(PreamblDt.Rows(0).Item("bmn_dayage")) > 0 Then
                        age = PreamblDt.Rows(0).Item("bmn_dayage") & " D"
                    End If
                End If
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Age]", age)
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Ptype]", IIf(IsDBNull(PreamblDt.Rows(0).Item("pattype")), "", PreamblDt.Rows(0).Item("pattype")))

                If Not (IsDBNull(PreamblDt.Rows(0).Item("fulladdress"))) Then

                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Address]", PreamblDt.Rows(0).Item("fulladdress"))
                Else
                    ' With no address, the placeholder and its colon are removed first, and then
                    ' every remaining "Address" text in the whole template is removed.
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace(": [Address]", "")
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("Address", "")
                End If
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[doctor]", PreamblDt.Rows(0).Item("DOC_NAME"))
                ' The customer name is shown only for credit ("R") and IP credit ("I") bills. A
                ' null name, and every other bill type, prints "0".
                If PreamblDt.Rows(0).Item("BMC_CACR").ToString() = "R" Then
                    If (Not IsDBNull(PreamblDt.Rows(0).Item("CUC_NAME"))) Then
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Cusname]", PreamblDt.Rows(0).Item("CUC_NAME").ToString())
                    Else
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Cusname]", "0")
                    End If
                ElseIf PreamblDt.Rows(0).Item("BMC_CACR") = "I" Then
                    If (Not IsDBNull(PreamblDt.Rows(0).Item("cuc_name"))) Then
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Cusname]", PreamblDt.Rows(0).Item("cuc_name").ToString())
                    Else
                        Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Cusname]", "0")
                    End If
                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Cusname]", "0")
                End If
                Dim dtgstin As DataTable = New DataTable
                ' Re-reads the parameter row for GSTIN and currency, keyed by PHCode when it is
                ' set and otherwise by CAPHOuCode.
                If Session.Item("PHCode") <> Nothing Then
                    dtgstin = pharm.GetParamDetails(Session("HoCode").ToString(), Session("PHCode").ToString())
                ElseIf Session.Item("CAPHOuCode") <> Nothing Then
                    dtgstin = pharm.GetParamDetails(Session("HoCode").ToString(), Session("CAPHOuCode"))
                End If

                If Not IsNothing(dtgstin.Rows(0).Item("MHC_GSTIN")) Then
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[gstin]", dtgstin.Rows(0).Item("MHC_GSTIN").ToString())
                Else

                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[gstin]", "")
                End If
                Dim dtDLNo As DataTable = New DataTable

                If Session.Item("PHCode") <> Nothing Then
                    dtDLNo = pharm.GetDrugLICNo(Session.Item("PHCode").ToString)

                ElseIf Session.Item("CAPHOuCode") <> Nothing Then
                    dtDLNo = pharm.GetDrugLICNo(Session.Item("CAPHOuCode").ToString)
                End If

                ' When no licence row comes back, the placeholder is blanked rather than left in
                ' the bill.
                If dtDLNo.Rows.Count > 0 Then
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Drug Lic No]", dtDLNo.Rows(0).Item("PHD_DLDATE").ToString)


                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Drug Lic No]", "")


                End If

                If Not IsDBNull(dtgstin.Rows(0).Item("CURRANCY")) Then
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[currency]", dtgstin.Rows(0).Item("CURRANCY"))
                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[currency]", "")
                End If

                Dim igstAMt As Decimal = 0.0
                Dim decgsttotalamt As Decimal = 0.0

                Dim decdisctotalAmt As Decimal = 0.0
                ' The header has twelve fixed columns, plus two tax columns for "V" or four for
                ' "Y". Each row and the footer must emit the same number of cells.
                sb.AppendLine("        <table id='tblproList' class='FullWidth' cellpadding='2'>")
                sb.AppendLine("    <thead>")
                sb.AppendLine("      <tr style='background-color :#4FCDFF; height:20px;' >")
                sb.AppendLine("        <th align='left' style=width: 20px;>Sl#</th>")
                sb.AppendLine("        <th align='left' style='width: 10%;'>Description</th>")
                sb.AppendLine("        <th align='left' style='width: 10%'>Manf.</th>")
                sb.AppendLine("        <th align='left' style='width: 5%;'>HSN</th>")
                sb.AppendLine("        <th align='left' style='width: 6%;' >Batch #</th>")
                sb.AppendLine("        <th align='left' style='width: 60px;'>Exp.Date</th>")
                sb.AppendLine("        <th align='right' style='width: 5%;'>Qty</th>")
                sb.AppendLine("        <th align='right' style='width: 5%;'>L.Qty</th>")
                sb.AppendLine("        <th align='right' style='width: 5%;'>Rate</th>")
                sb.AppendLine("        <th align='right' style='width: 6.5%;'>Discount</th>")
                sb.AppendLine("        <th align='right' style='width: 5%;' >MRP</th>")
                sb.AppendLine("        <th align='right' style='width: 6%;' >Amount</th>")
                If strGst = "V" Then
                    sb.AppendLine("        <th align='right' style='width: 5%;' >Tax%</th>")
                    sb.AppendLine("        <th align='right' style='width: 6%;' >Tax Amt</th>")
                ElseIf strGst = "Y" Then
                    sb.AppendLine("        <th align='right' style='width: 5%;' >Cgst%</th>")
                    sb.AppendLine("        <th align='right' style='width: 5%;' >CGST Amt</th>")
                    sb.AppendLine("        <th align='right' style='width: 5%;' >Sgst%</th>")
                    sb.AppendLine("        <th align='right' style='width: 5%;' >SGST Amt</th>")
                End If

                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")
                sb.AppendLine("     <tbody >")
                Dim TotalCGST As Decimal = Decimal.Zero
                Dim TotalSGST As Decimal = Decimal.Zero
                Dim totalunitamt As Decimal = Decimal.Zero
                Dim Totalamount As Decimal = Decimal.Zero
                Dim Totaldiscount As Decimal = Decimal.Zero
                Dim decMcotamt As Decimal = Decimal.Zero
                Dim decCopayment As Decimal = Decimal.Zero
                Dim totalch As Decimal = Decimal.Zero
                Dim totalcr As Decimal = Decimal.Zero
                ' Select with no filter returns every row in table order; intsino numbers them
                ' from 1.
                For Each dr As DataRow In PreamblDt.Select
                    intsino = intsino + 1
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='text-align:left; width: 20px; '>" & intsino & "</td>")
                    ' Angle brackets in the item description are escaped so the name cannot break
                    ' the table markup.
                    sb.AppendLine("<td style='text-align:left;width: 8%;'>" & dr("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                    ' Each ampersand in the manufacturer name is padded with spaces; other
                    ' characters pass through unchanged.
                    sb.AppendLine("<td style='text-align:left; width: 8%; '>" & dr("mfc_desc").ToString.Replace("&", " & ") & "</td>")
                    sb.AppendLine("<td style='text-align:right;width: 5%; '>" & dr("itc_hsncode") & "</td>")
                    sb.AppendLine("<td style='text-align:left; width: 5%; '>" & dr("itc_batchno") & "</td>")
                    sb.AppendLine("<td style='text-align:left; width: 60px; '>" & dr("ITD_EXPDATE") & "</td>")
                    sb.AppendLine("<td style='text-align:right; width:5%;'>" & dr("qty") & "</td>")
                    sb.AppendLine("<td style='text-align:right; width:5%;'>" & dr("looseqty") & "</td>")
                    ' The Rate column shows ITN_MRP with InvDecimal digits; money columns use
                    ' decimalCount and the GST percentages use a fixed 2 digits.
                    sb.AppendLine("<td style='text-align:right; width: 5%;'>" & FormatNumber(dr("ITN_MRP"), Convert.ToInt32(InvDecimal), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                    sb.AppendLine("<td style='text-align:right; width: 6.5%;'>" & FormatNumber(dr("bmn_disamt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")

                    ' MRP prefers itn_originalmrp when it is present and positive, and otherwise
                    ' falls back to itemmrpwithtax, e.g. an original MRP of 0 shows the with-tax
                    ' MRP.
                    If Not IsDBNull(dr("itn_originalmrp")) Then
                        If dr("itn_originalmrp") > 0 Then
                            sb.AppendLine("<td style='white-space:nowrap; width: 5%;' align='right'>" & FormatNumber(dr("itn_originalmrp"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        Else
                            sb.AppendLine("<td style='white-space:nowrap; width: 5%;' align='right'>" & FormatNumber(dr("itemmrpwithtax"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        End If

                    Else
                        sb.AppendLine("<td style='white-space:nowrap; width: 5%;' align='right'>" & FormatNumber(dr("itemmrpwithtax"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                    End If

                    sb.AppendLine("<td style='text-align:right; width: 6%;'>" & FormatNumber(dr("amount"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")


                    If strGst = "V" Then
                        ' A null TXN_SALPER gives an empty string through ToString, so the cell
                        ' shows a formatted 0.
                        sb.AppendLine("<td style='text-align:right; width: 5%;'>" & IIf(dr("TXN_SALPER").ToString() <> "", FormatNumber(dr("TXN_SALPER"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)) & "</td>")
                        ' The row's tax amount is totalch + totalcr, the same pair summed later
                        ' into [GstAmt].
                        sb.AppendLine("<td style='text-align:right; width: 6%'>" & FormatNumber((dr("totalch") + dr("totalcr")), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                    ElseIf strGst = "Y" Then
                        sb.AppendLine("<td style='text-align:right; width: 5%;'>" & FormatNumber(dr("BDN_CGSTPER"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        sb.AppendLine("<td style='text-align:right; width: 5%;'>" & FormatNumber(dr("bdn_cgstamt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        sb.AppendLine("<td style='text-align:right; width: 5%;'>" & FormatNumber(dr("BDN_SGSTPER"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                        sb.AppendLine("<td style='text-align:right; width: 5%;'>" & FormatNumber(dr("bdn_sgstamt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")

                    End If

                    sb.AppendLine("</tr>")
                    ' These running totals feed the summary placeholders after the loop. A DBNull
                    ' in any summed column fails the conversion and ends in the Catch, so no bill
                    ' is printed.
                    decgsttotal = decgsttotal + Convert.ToDouble(dr("BMN_SALETAX"))
                    decdisctotal = decdisctotal + Convert.ToDouble(dr("bmn_disamt"))


                    decTotalRoundOff = decTotalRoundOff + Convert.ToDouble(dr("balamt"))
                    TotalCGST = TotalCGST + Convert.ToDecimal(dr("bdn_cgstamt"))
                    TotalSGST = TotalSGST + Convert.ToDecimal(dr("bdn_sgstamt"))
                    totalunitamt = totalunitamt + Convert.ToDecimal(dr("itemmrpwithtax"))
                    Totalamount = Totalamount + Convert.ToDecimal(dr("amount"))
                    totalch = totalch + Convert.ToDecimal(dr("totalch"))
                    totalcr = totalcr + Convert.ToDecimal(dr("totalcr"))
                    ' Only rows whose rpc_scheme is "N" add their amount to decMcotamt, the figure
                    ' printed as [noninsamt] and subtracted from the claim.
                    If dr("rpc_scheme") = "N" Then
                        decMcotamt = decMcotamt + Convert.ToDecimal(dr("AMOUNT"))
                    End If
                    decCopayment = decCopayment + Convert.ToDecimal(dr("copayment"))

                Next
                sb.AppendLine("        </tbody>")
                sb.AppendLine("        <tfoot>")
                sb.AppendLine("<tr>")
                ' colspan 11 covers Sl# through MRP, so the total lines up under the Amount
                ' column.
                sb.AppendLine("<td style='text-align:right;' colspan='11'>Total</td>")
                sb.AppendLine("<td style='text-align:right;'>" & FormatNumber(Totalamount, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")

                ' The footer tax cells mirror the header. For "Y", the percentage cells stay blank
                ' beside the CGST and SGST totals. For "V", one two-column blank cell covers Tax%
                ' and Tax Amt.
                If strGst = "Y" Then
                    sb.AppendLine("<td style='text-align:right;'></td>")

                    sb.AppendLine("<td style='text-align:right;'>" & FormatNumber(TotalCGST, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                    sb.AppendLine("<td style='text-align:right;'></td>")

                    sb.AppendLine("<td style='text-align:right;'>" & FormatNumber(TotalSGST, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                ElseIf strGst = "V" Then
                    sb.AppendLine("<td style='text-align:right;' colspan = '2'></td>")

                End If

                sb.AppendLine("</tr>")
                sb.AppendLine("        </tfoot></table>")
                ' The finished table replaces every [item List] occurrence in the template.
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[item List]", sb.ToString)
                Dim billableamt As Decimal = 0.0

                ' decMcotamt is a sum of row amounts, so a total of zero or less prints as a
                ' formatted 0.
                If decMcotamt > 0 Then

                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[noninsamt]", FormatNumber(decMcotamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[noninsamt]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If
                strPayMode = ""
                If strPayMode = "M" Then
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Payable Amount]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else

                    ' Payable is non-scheme amount + copayment + totalch, e.g. 100 + 20 + 5 = 125.
                    ' billableamt takes this value after formatting to decimalCount digits, so the
                    ' amount in words matches the printed figure.
                    billableamt = FormatNumber(decMcotamt + decCopayment + totalch, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)

                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Payable Amount]", FormatNumber((decMcotamt + decCopayment + totalch), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If

                ' The payable amount in words uses the currency name and coin notation read at the
                ' start.
                str_Payable = _genfun.NumberToWords(billableamt, decimalCount, str_Currency, str_Currencycoinnotation, "")
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[rupees]", str_Payable)
                ' Net equals the summed row amounts, and gross adds back the total discount, e.g.
                ' net 450 + discount 50 = gross 500.
                Dim Dec_NetPayable As Decimal = Totalamount


                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Net Amount]", FormatNumber(Dec_NetPayable, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[gross]", FormatNumber((Dec_NetPayable + decdisctotal), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' [GstAmt] shows totalch + totalcr. This overwrites the BMN_SALETAX sum built in
                ' the loop.
                decgsttotal = totalch + totalcr
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[GstAmt]", FormatNumber(decgsttotal, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Discount]", FormatNumber(decdisctotal, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                ' Claim = net − (non-scheme + copayment) + totalcr, e.g. 500 − (100 + 20) + 5 =
                ' 385. The value is held as a formatted string and converted back for each
                ' comparison.
                Dim decclaimamount As String = FormatNumber(Dec_NetPayable - (decMcotamt + decCopayment) + totalcr, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                If Convert.ToDecimal(decclaimamount) > 0 Then
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[ClaimedAmount]", FormatNumber(decclaimamount, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If
                If CDbl(decclaimamount) > 0 Then

                    str_ClaimInWords = _genfun.NumberToWords(CDec(decclaimamount), decimalCount, str_Currency, str_Currencycoinnotation, "")
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Crupees]", str_ClaimInWords)
                Else
                    ' With no positive claim, the "Rupees :" and "Crupees :" labels and the
                    ' [Crupees] placeholder are removed so no empty words line prints.
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("Rupees :", "")
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("Crupees :", "")
                    Str_HtmlPrintString = Str_HtmlPrintString.Replace("[Crupees]", "")
                End If

                ' The print date is always today's date in dd/MM/yyyy format, not the bill date.
                Str_HtmlPrintString = Str_HtmlPrintString.Replace("[PrintDate]", _genfun.GetDateString(DateTime.Today, "dd/MM/yyyy"))

                Dim objPDFGene As New PDFGenerator
                Dim OutputFileName As String = "MedicineReturnBalance.pdf"
                objPDFGene.SourceHtmlString = Str_HtmlPrintString
                ' The PDF is generated and downloaded before the page markup is set. A non-empty
                ' ErrorString aborts the rest of the method.
                objPDFGene.GenerateAndDownloadPdf(OutputFileName, False, False)
                If objPDFGene.ErrorString.Length > 0 Then
                    If objPDFGene.DebugMode = True Then
                        Dim ObjFileStream As FileStream = Nothing
                        ' The log name uses a 12-hour clock down to seconds, so a matching name
                        ' can already exist; in that case the HTML is appended to it instead of
                        ' creating a new file.
                        Dim strFileName As String = Server.MapPath("../Errorlog/") & "PharmMedRet_" & DateTime.Now.ToString("dd-MM-yyyy hh-mm-ss") & ".html"
                        If Not File.Exists(strFileName) Then
                            ObjFileStream = File.Create(strFileName)
                        Else
                            ObjFileStream = File.Open(strFileName, FileMode.Append)
                        End If
                        Dim ObjStreamWriter As StreamWriter
                        ObjStreamWriter = New StreamWriter(ObjFileStream)
                        ObjStreamWriter.Write(Str_HtmlPrintString)
                        ObjStreamWriter.Close()
                        ObjFileStream.Dispose()
                    End If
                    ' The generator's error text is rethrown so that the Catch below logs it.
                    Throw New Exception(objPDFGene.ErrorString)
                End If
                ' On success, the same HTML fills the print area, and the browser print dialog
                ' opens once the window has loaded.
                PrintAreaDiv.InnerHtml = Str_HtmlPrintString
                RunScript(" $(window).load(function () { window.print(); });", True)

            Else
                RunScript("ShowError('Warning', 'There is no balance item.');", True)
            End If

        Catch ex As Exception
            ' Logs the method name, exception message and request URL. No error script is run, so
            ' the page gets no message from this method.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

        End Try
    End Sub
End Class
