' Builds a printable medicine return bill for one return record. It loads an HTML template from
' the site's Html folder, fills its bracketed placeholders with hospital, patient and bill values,
' and splices in an item table built one row per returned line. Totals, tax headings and the
' amount in words come from the first row of the return data and from sums over all its lines. The
' tax layout follows the pharmacy's GST parameter and the GST request value. The finished HTML
' goes to the PDF generator, is shown in the page's print area, and a client script opens the
' print dialog once the window loads; any exception is caught and logged instead of reaching the
' page.
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core

Partial Public Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

#Region "Original Printing"

    ''' <summary>
    ''' The serial number is the key for both the detail query and the print count. Nothing is
    ''' returned: the results are the print area content, the PDF request and the client scripts.
    ''' </summary>
    Private Sub PrintMedicineReturnold(ByVal billslno As String)
        Dim table As New DataTable
        Dim HtmlString As String = ""
        Dim dtCurrency As DataTable
        Dim bobjMR As New MedicineReturnBLL
        Dim itms As New DataTable
        Dim sbResult As New StringBuilder
        Dim Srno As Integer = 0
        Dim dblQty As Double = 0
        Dim GST As String
        ' Running totals start at zero and grow once per item line: LS sums detlmrnamount, CES
        ' sums MRN_CESS, DIS sums detldiscamt and NT sums MRN_SALETAX. NT feeds the [Vat]
        ' placeholder and DIS feeds the net amount.
        Dim LS As Decimal = 0
        Dim CES As Decimal = 0
        Dim DIS As Decimal = 0
        Dim NT As Decimal = 0
        ' Holds MRC_CACR from the first row; the value "M" later forces the payable amount and its
        ' words to zero.
        Dim CACR As String = ""
        Dim dtsetup As New DataTable
        Dim bllPharmacy As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim mhBLL As New MultiHospitalBLL
        Dim currente As String = ""
        Dim coinname As String = ""
        Dim printcout As Integer
        Dim linedisc As Decimal
        Dim lineamt As Decimal
        Dim totalafterdisc As Decimal
        sbResult.Append("")
        Try
            ' Appending an empty string lets a null column become a String without failing. If the
            ' currency table has no rows, both names keep their initial values and are passed that
            ' way to the amount-in-words call.
            dtCurrency = (New OPBillBLL).GetCurrencyAsDt
            If dtCurrency.Rows.Count > 0 Then
                currente = dtCurrency.Rows(0).Item("CURRANCY") & ""
                coinname = dtCurrency.Rows(0).Item("COINNOTATION") & ""
            End If
            ' These scripts hide the page title and remove the top margin around the print border,
            ' so only the bill shows when printing.
            RunScript("$('.TitleDisplay').hide();", True)
            RunScript("$('#PGBorder').css({'margin-top': '0px'});", True)
            ' The parameter row is read by index with no row check, so an empty result throws here
            ' and the outer Catch logs it before anything is printed.
            dtsetup = bllPharmacy.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)
            ' This value picks the tax columns: "V" adds a tax percent and a tax amount column,
            ' "Y" adds four CGST/SGST columns, and any other value adds none. The header and body
            ' use the same test, so the cells line up with the headings.
            GST = dtsetup.Rows(0).Item("MHC_GST").ToString
            spTitle.InnerText = ""

            ' The template is read from Html\MedicineReturn.htm under the application root. It is
            ' HTML-decoded so that entity-encoded markup in the file becomes real tags before
            ' placeholders are replaced.
            Dim vstrpath As String = Server.MapPath("~") & "\Html\"
            Dim vfileinfo As New System.IO.FileInfo(vstrpath & "MedicineReturn.htm")
            Dim reader As System.IO.StreamReader = vfileinfo.OpenText()
            HtmlString = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()

            _genfun.HospitalInformation(HtmlString, "")
            ' Header values such as patient, bill number and gross are read from the first row
            ' only, while item values are read from every row. With no rows the whole
            ' fill-and-print block is skipped and nothing is printed.
            table = bobjMR.GetMedicineReturnDetailsForPrint(billslno, "")
            If table.Rows.Count > 0 Then
                CACR = table.Rows(0).Item("MRC_CACR").ToString
                HtmlString = HtmlString.Replace("[Patient Id]", Server.HtmlEncode(table.Rows(0).Item("PT_NO").ToString))
                ' Dots are stripped from the alias before ". " is added, so the alias always ends
                ' with exactly one dot before the name. ProperCase then capitalizes the first
                ' letter of each word of the joined text.
                HtmlString = HtmlString.Replace("[PatientName]", Server.HtmlEncode(StrConv(table.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & table.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase)))
                HtmlString = HtmlString.Replace("[Tin No]", Server.HtmlEncode(table.Rows(0).Item("PHC_TINNUMBER").ToString))
                HtmlString = HtmlString.Replace("[Age]", Server.HtmlEncode(table.Rows(0).Item("AGE").ToString))
                ' The second address line is used only when both lines are non-empty; then the two
                ' are joined with a comma. Otherwise only the first line is printed, even when it
                ' is empty and the second is not.
                If table.Rows(0).Item("BMC_LOADD1").ToString <> "" And table.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                    HtmlString = HtmlString.Replace("[Address]", Server.HtmlEncode(table.Rows(0).Item("BMC_LOADD1").ToString & "," & table.Rows(0).Item("BMC_LOADD2").ToString))
                Else
                    HtmlString = HtmlString.Replace("[Address]", Server.HtmlEncode(table.Rows(0).Item("BMC_LOADD1").ToString))
                End If
                ' Contact number, drug licence number and email are always blanked in this bill.
                HtmlString = HtmlString.Replace("[contactno]", "")
                HtmlString = HtmlString.Replace("[Drug Lic No]", "")
                Dim patientype As String = bobjMR.GetPatientType(table.Rows(0).Item("PT_NO").ToString, Session("HoCode").ToString)
                HtmlString = HtmlString.Replace("[Ptype]", Server.HtmlEncode(patientype))
                HtmlString = HtmlString.Replace("[email]", "")
                HtmlString = HtmlString.Replace("[Bill No]", Server.HtmlEncode(table.Rows(0).Item("MR_NO").ToString))
                HtmlString = HtmlString.Replace("[Bill Date]", Server.HtmlEncode(table.Rows(0).Item("MRD_DATE").ToString))
                HtmlString = HtmlString.Replace("[doctor]", Server.HtmlEncode(table.Rows(0).Item("DOC_NAME").ToString))
                HtmlString = HtmlString.Replace("[department]", Server.HtmlEncode(table.Rows(0).Item("DPC_DESC").ToString))

                Dim crsTypeDt As DataTable
                Dim critCR As New Criteria
                critCR.Clear()
                critCR.Add("MH_Code", "=", Session("HoCode").ToString(), "")

                crsTypeDt = mhBLL.RetrieveAsDt(critCR)
                ' Any Mhc_Gst value other than "N" shows the registration number with its label
                ' and colon. "N" blanks all three placeholders, so no stray label or colon
                ' remains. The first row is read without a count check.
                If Not crsTypeDt.Rows(0).Item("Mhc_Gst").ToString = "N" Then
                    HtmlString = HtmlString.Replace("[HocTinValue]", Server.HtmlEncode(crsTypeDt.Rows(0).Item("Mhc_Gstin").ToString))
                    HtmlString = HtmlString.Replace("[HocTin]", "Tax Reg. No.")
                    HtmlString = HtmlString.Replace("[HocCol]", ":")
                Else
                    HtmlString = HtmlString.Replace("[HocTinValue]", "")
                    HtmlString = HtmlString.Replace("[HocTin]", "")
                    HtmlString = HtmlString.Replace("[HocCol]", "")
                End If

                Dim cancelstr As String = ""
                ' Only the value "Y" appends "CANCELLED" after the bill type label. A MRC_CACR
                ' code outside the five cases leaves [Billtype] unreplaced in the output.
                If table.Rows(0).Item("MRC_CANCEL").ToString = "Y" Then
                    cancelstr = "CANCELLED"
                End If
                Select Case table.Rows(0).Item("MRC_CACR").ToString
                    Case "O"
                        HtmlString = HtmlString.Replace("[Billtype]", "OP CREDIT BILL  " & cancelstr)
                    Case "C"
                        HtmlString = HtmlString.Replace("[Billtype]", "CASH BILL  " & cancelstr)
                    Case "R"
                        HtmlString = HtmlString.Replace("[Billtype]", "CREDIT BILL  " & cancelstr)
                    Case "M"
                        HtmlString = HtmlString.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelstr)
                    Case "I"
                        HtmlString = HtmlString.Replace("[Billtype]", "IP CREDIT BILL  " & cancelstr)
                End Select


                Dim dtmenu As New DataTable
                Dim bllMenu As New MenuBLL
                Dim reprinting As Boolean = False
                ' The user's menu rights are scanned for the ALLOW_ORIGINAL_BILL_PRINT entry. If
                ' any row has it, later prints are not marked as duplicates.
                dtmenu = bllMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                If dtmenu.Rows.Count > 0 Then
                    For m As Integer = 0 To dtmenu.Rows.Count - 1
                        If dtmenu.Rows(m).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            reprinting = True
                        End If
                    Next
                End If

                printcout = bobjMR.GetPrintCount(billslno)
                Dim duplipsudo As String = ""
                ' A count above 1 without that right prints "Duplicate Bill". For example, a count
                ' of 2 for a user without the right shows the label, while a count of 1 always
                ' leaves it blank.
                If printcout > 1 Then
                    If reprinting = False Then
                        HtmlString = HtmlString.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        HtmlString = HtmlString.Replace("[DuplicateBill]", "")
                    End If
                Else
                    HtmlString = HtmlString.Replace("[DuplicateBill]", "")
                End If

                Select Case table.Rows(0).Item("MRC_CACR").ToString
                    Case "O"
                        HtmlString = HtmlString.Replace("[Billtype]", "OP CREDIT BILL  " & cancelstr)
                    Case "C"
                        HtmlString = HtmlString.Replace("[Billtype]", "CASH BILL  " & cancelstr)
                    Case "R"
                        HtmlString = HtmlString.Replace("[Billtype]", "CREDIT BILL  " & cancelstr)
                    Case "M"
                        HtmlString = HtmlString.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelstr)
                    Case "I"
                        HtmlString = HtmlString.Replace("[Billtype]", "IP CREDIT BILL  " & cancelstr)
                End Select
                ' The per-line values are reset before the loop, and each iteration overwrites
                ' them from its own row.
                linedisc = 0
                lineamt = 0
                totalafterdisc = 0
                ' The item table is built in its own buffer and inserted into the template as a
                ' whole at [item List]. The base layout has nine columns, plus two for "V" or four
                ' for "Y".
                sbResult.AppendLine("        <table id='tblproList' style='width:100%;  font-size: 11px; border-bottom: 1px solid grey;'>")
                sbResult.AppendLine("    <thead style='border-bottom: 1px solid black;'>")
                sbResult.AppendLine("      <tr style='background-color :rgb(240,240,240) ;height:20px; border-bottom: 1px solid black;' >")
                sbResult.AppendLine("        <th align='left' style='width:2px;padding-top: .5em; padding-bottom: .5em; border-bottom:1px solid black;'>Sl#</th>")
                sbResult.AppendLine("        <th  align='left' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Item</th>")
                sbResult.AppendLine("        <th  align='left' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Exp.Date</th>")
                sbResult.AppendLine("        <th  align='left' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Batch #</th>")
                sbResult.AppendLine("        <th align='right' style='width:2px;padding-top: .5em; padding-bottom: .5em;'>Qty</th>")
                sbResult.AppendLine("        <th align='right' style='width:2px;padding-top: .5em; padding-bottom: .5em;'>L.Qty</th>")
                sbResult.AppendLine("        <th align='right' style='width:3px;padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                sbResult.AppendLine("        <th  align='right' style='width:3px;padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                sbResult.AppendLine("        <th  align='right' style='width:3px;padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                If GST = "V" Then
                    sbResult.AppendLine("        <th  align='right' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")
                    sbResult.AppendLine("        <th  align='right' style='width:3px;padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")
                ElseIf GST = "Y" Then
                    sbResult.AppendLine("        <th  align='right' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Cgst%</th>")
                    sbResult.AppendLine("        <th  align='right' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Cgst Amt</th>")
                    sbResult.AppendLine("        <th  align='right' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Sgst%</th>")
                    sbResult.AppendLine("        <th  align='right' style='width:5px;padding-top: .5em; padding-bottom: .5em;'>Sgst Amt</th>")
                End If
                sbResult.AppendLine("      </tr>")
                sbResult.AppendLine("     </thead>")
                sbResult.AppendLine("     <tbody >")
                ' Select with no filter returns every row of the detail table, so each returned
                ' line gives one table row and adds once to every running total.
                For Each drtab As DataRow In table.Select
                    linedisc = Convert.ToDouble(drtab("detldiscamt"))
                    lineamt = Convert.ToDouble(drtab("detlmrnamount"))
                    ' linedisc holds the line discount and lineamt the line amount, so this is
                    ' amount minus discount. For example, 120.00 - 20.00 gives 100.00 in the
                    ' Amount column.
                    totalafterdisc = lineamt - linedisc
                    ' Srno starts at zero, so the first printed line is numbered 1.
                    Srno = Srno + 1
                    sbResult.AppendLine("<tr style='border-top: 1px solid lightgray;'>")
                    sbResult.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Srno & "</td>")
                    sbResult.AppendLine("<td style='width:5px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Server.HtmlEncode(drtab("ITC_DESC").ToString) & "</td>")
                    sbResult.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Server.HtmlEncode(drtab("ITD_EXPDATE").ToString) & "</td>")
                    sbResult.AppendLine("<td style='width:3px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & Server.HtmlEncode(drtab("ITC_BATCHNO").ToString) & "</td>")
                    ' Quantities and loose quantities are written as raw values, without HTML
                    ' encoding or number formatting.
                    sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & drtab("retqty") & "</td>")
                    sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & drtab("retloose") & "</td>")
                    ' Money values use decimalCount decimal places with the default grouping, so
                    ' they match the totals formatted below.
                    sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("ITN_MRP"), decimalCount, , , ) & "</td>")
                    sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("detldiscamt"), decimalCount, , , ) & "</td>")
                    sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(totalafterdisc, decimalCount, , , ) & "</td>")
                    If GST = "V" Then
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf(drtab("TXN_SALPER").ToString <> "", FormatNumber(drtab("TXN_SALPER"), decimalCount, , , ), FormatNumber(0, decimalCount, , , )) & "</td>")
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("MRN_SALETAX"), decimalCount, , , ) & "</td>")
                    ElseIf GST = "Y" Then
                        ' CGST and SGST rates are fixed at two decimals, while their amounts use
                        ' decimalCount.
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("MRN_CGSTPER"), 2, , , ) & "</td>")
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("MRN_CGSTAMT"), decimalCount, , , ) & "</td>")
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("MRN_SGSTPER"), 2, , , ) & "</td>")
                        sbResult.AppendLine("<td style='width:3px;text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drtab("MRN_SGSTAMT"), decimalCount, , , ) & "</td>")
                    End If

                    ' These sums are built in every GST mode, so [Vat] gets the sale tax total
                    ' even when only the CGST/SGST columns are shown.
                    NT = NT + Convert.ToDouble(drtab("MRN_SALETAX"))
                    CES = CES + Convert.ToDouble(drtab("MRN_CESS"))
                    DIS = DIS + Convert.ToDouble(drtab("detldiscamt"))
                    LS = LS + Convert.ToDouble(drtab("detlmrnamount"))
                    sbResult.AppendLine("</tr>")
                Next
                sbResult.AppendLine("        </tbody></table>")

                HtmlString = HtmlString.Replace("[item List]", sbResult.ToString)
                ' Net amount is the header gross minus the sum of line discounts. It is formatted
                ' and then parsed back, so the later value carries exactly the printed digits. For
                ' example, a gross of 500.00 with line discounts of 20.00 and 30.00 gives 450.00.
                Dim netamntstr As String = FormatNumber(Convert.ToDecimal(table.Rows(0).Item("MRN_GRAMT").ToString) - DIS, decimalCount, , , )
                Dim netamnt As Decimal = Convert.ToDecimal(netamntstr)
                HtmlString = HtmlString.Replace("[Net Amount]", FormatNumber(netamnt, decimalCount, , , ))
                Dim nonins As Decimal
                ' A null nonisured value becomes 0.00. Only when the request GST value is "V" does
                ' a credit ("R") bill with an empty SC_CODE force the amount to zero.
                If Not IsNothing(Request("GST")) Then
                    If Request("GST").ToString() <> "V" Then
                        nonins = Convert.ToDecimal(IIf(IsDBNull(table.Rows(0).Item("nonisured")), "0.00", table.Rows(0).Item("nonisured").ToString))
                    Else
                        nonins = Convert.ToDecimal(IIf(IsDBNull(table.Rows(0).Item("nonisured")), "0.00", table.Rows(0).Item("nonisured").ToString))
                        If table.Rows(0).Item("MRC_CACR").ToString = "R" Then
                            If table.Rows(0).Item("SC_CODE").ToString = "" Then
                                nonins = 0
                            End If
                        End If
                    End If
                Else
                    nonins = Convert.ToDecimal(IIf(IsDBNull(table.Rows(0).Item("nonisured")), "0.00", table.Rows(0).Item("nonisured").ToString))
                End If
                ' A zero or negative amount prints as zero.
                If nonins > 0 Then
                    HtmlString = HtmlString.Replace("[noninsamt]", FormatNumber(nonins, decimalCount, , , ))
                Else
                    HtmlString = HtmlString.Replace("[noninsamt]", FormatNumber(0, decimalCount, , , ))
                End If
                HtmlString = HtmlString.Replace("[gross]", FormatNumber(table.Rows(0).Item("MRN_GRAMT").ToString, decimalCount, , , ))

                ' A request GST of "V" hides the GST section. A missing value or any other value
                ' hides the VAT section instead.
                If Not IsNothing(Request("GST")) Then
                    If Request("GST").ToString() <> "V" Then
                        HtmlString = HtmlString.Replace("[VAT_STYLE]", "style='display:none;'")
                    Else

                        HtmlString = HtmlString.Replace("[GST_STYLE]", "style='display:none;'")

                    End If
                Else
                    HtmlString = HtmlString.Replace("[VAT_STYLE]", "style='display:none;'")
                End If
                ' The heading follows the pharmacy parameter read earlier, not the request value,
                ' so the two can disagree.
                If GST = "V" Then
                    HtmlString = HtmlString.Replace("[TaxHead]", "Tax Amnount")
                ElseIf GST = "Y" Then
                    HtmlString = HtmlString.Replace("[TaxHead]", "GST")
                Else
                    HtmlString = HtmlString.Replace("[TaxHead]", "Tax Amnount")
                End If
                HtmlString = HtmlString.Replace("[Vat]", FormatNumber(NT, decimalCount, , , ))
                ' The printed discount is the header MRN_DISAMT, while the net amount above
                ' subtracts the summed line discounts.
                HtmlString = HtmlString.Replace("[Discount]", FormatNumber(table.Rows(0).Item("MRN_DISAMT").ToString, decimalCount, , , ))
                ' An empty or non-numeric BMN_RTCREDIT throws during conversion and is logged by
                ' the outer Catch. A zero or negative value prints as zero and suppresses the
                ' claimed-amount words.
                Dim claimedAmount As Decimal = Convert.ToDecimal(table.Rows(0).Item("BMN_RTCREDIT").ToString)
                If claimedAmount > 0 Then
                    HtmlString = HtmlString.Replace("[ClaimedAmount]", FormatNumber(claimedAmount, decimalCount, , , ))
                Else
                    HtmlString = HtmlString.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount, , , ))
                End If

                ' Complimentary ("M") bills print a payable of zero. All other codes print
                ' RPN_FINALRTPTPAYABLE from the first row.
                If CACR = "M" Then
                    HtmlString = HtmlString.Replace("[Payable Amount]", FormatNumber(0, decimalCount, , , ))
                Else
                    HtmlString = HtmlString.Replace("[Payable Amount]", FormatNumber(table.Rows(0).Item("RPN_FINALRTPTPAYABLE").ToString, decimalCount, , , ))
                End If

                ' The print date is today's date, not the return date, in dd/MM/yyyy form.
                HtmlString = HtmlString.Replace("[PrintDate]", New GenFunction().GetDateString(System.DateTime.Today, "dd/MM/yyyy"))
                HtmlString = HtmlString.Replace("[UserName]", Server.HtmlEncode(Session("UserName").ToString()))

                Dim strRpFormat As String
                ' The amount in words is built from the payable printed above (0 for a complimentary
                ' bill), in the currency and coin names read above.
                strRpFormat = _genfun.NumberToWords(IIf(CACR = "M", 0, table.Rows(0).Item("RPN_FINALRTPTPAYABLE")), decimalCount, currente, coinname, "")

                HtmlString = HtmlString.Replace("[rupees]", strRpFormat)
                If claimedAmount > 0 Then
                    Dim strCRFormat As String = _genfun.NumberToWords(claimedAmount, decimalCount, currente, coinname, "")
                    HtmlString = HtmlString.Replace("[Crupees]", strCRFormat)
                Else
                    ' Without a claimed amount, the literal label texts are removed from the
                    ' template along with the placeholder, so no empty caption is left behind.
                    HtmlString = HtmlString.Replace("Rupees :", "")
                    HtmlString = HtmlString.Replace("Crupees :", "")
                    HtmlString = HtmlString.Replace("[Crupees]", "")
                End If
                ' The fully filled HTML is handed to the PDF generator under the fixed name
                ' MedicineReturn.pdf.
                Dim objPDFServer As New PDFGenerator
                Dim repFilename As String
                repFilename = "MedicineReturn.pdf"
                objPDFServer.SourceHtmlString = HtmlString

                objPDFServer.GenerateAndDownloadPdf(repFilename, False, False)

                ' A non-empty error string stops the print. In debug mode the filled HTML is first
                ' saved to the Errorlog folder under a timestamped name, and nothing is written if
                ' a file of that name already exists. The throw then reaches the Catch below, so
                ' the print area and print script are skipped.
                If objPDFServer.ErrorString.Length > 0 Then
                    If objPDFServer.DebugMode = True Then
                        Dim fs As FileStream = Nothing
                        Dim strError As String = Server.MapPath("../Errorlog/") & "PharmMedRet_" & System.DateTime.Now.ToString("dd-MM-yyyy hh-mm-ss") & ".html"
                        If Not File.Exists(strError) Then
                            fs = File.Create(strError)
                        End If
                        If fs IsNot Nothing Then
                            Dim objWriter As New StreamWriter(fs)
                            objWriter.Write(HtmlString)
                            objWriter.Close()
                            fs.Dispose()
                        End If
                    End If
                    Throw (New Exception(objPDFServer.ErrorString))
                End If

                ' The same HTML sent to the PDF generator is shown on the page, and window.print
                ' runs only after the window finishes loading, so the content is rendered first.
                PrintAreaDiv.InnerHtml = HtmlString
                RunScript(" $(window).load(function () { window.print(); });", True)
            End If
        Catch ex As Exception
            ' The log entry holds the method name, the message and the raw request URL. The
            ' exception is not rethrown, so the page still renders, with no bill in the print
            ' area.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region

End Class
