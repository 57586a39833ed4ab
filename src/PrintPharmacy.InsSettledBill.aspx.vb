' Produces a settled pharmacy bill for an insured patient and sends it to the browser as an inline
' PDF. PrintInsSettledBill reads an HTML template from the site's Html folder and loads the billed
' rows for one bill serial number. It then replaces bracketed placeholders with patient, bill,
' insurance and total values. The item loop builds the product table and adds up the discount,
' tax, cess and copay totals that the summary section uses later. Session values for the hospital,
' pharmacy, outlet and user must be set beforehand. After the PDF is written, the stored print
' count is raised so a later reprint can be marked as a duplicate.
#Region "Imports "

Imports System.Data
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator
Imports System.Reflection
Imports System.Web.HttpContext

#End Region

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

#Region "Print Settled Pharmacy Bill"
    ''' <summary>
    ''' Each row returned for billslno is one bill item, and header values such as patient, dates
    ''' and payments come from the first row only. When no rows come back, nothing is written to the
    ''' response and the print count is left unchanged.
    ''' </summary>
    Private Sub PrintInsSettledBill(ByVal billslno As String)
        Dim dtBill As New DataTable
        Dim dtCurrency As DataTable
        Dim dtLiFNo As New DataTable
        Dim tempstr As String = ""
        Dim pharmacy As New PharmacyBLL

        Dim dtitems As New DataTable
        Dim sbprodlist As New Text.StringBuilder
        Dim sno As Integer = 0
        ' Collects BMN_SALETAX over all item rows. The total feeds the Vat placeholder, the
        ' claimed amount and the net amount, so all three agree on tax.
        Dim actvatgamount As Double
        actvatgamount = 0.0
        Dim cacr As String = ""
        ' Becomes 1 when the first row's RPN_TOTCOPAYMENT is positive. The same flag adds both the
        ' Copay header cell and each row's copay cell, which keeps the table columns aligned.
        Dim copayFlag As Integer = 0
        ' Set from the pharmacy parameter phc_insseparatebillprint being "Y". When true, the
        ' per-row Amount column leaves out the row discount.
        Dim insSeparateBillPrint As Boolean = False
        Dim gstFlag As String = ""
        Dim currencyName As String = ""
        Dim coinNotation As String = ""
        sbprodlist.Append("")
        Try
            ' Currency name and coin notation are only passed to NumberToWords for the
            ' amount-in-words text. They stay empty when no currency row exists, and appending ""
            ' turns a DBNull value into an empty string.
            dtCurrency = New OPBillBLL().GetCurrencyAsDt()
            If dtCurrency.Rows.Count > 0 Then
                currencyName = dtCurrency.Rows(0)("CURRANCY") & ""
                coinNotation = dtCurrency.Rows(0)("COINNOTATION") & ""
            End If

            spTitle.InnerText = ""

            ' The template SettledPharmacyBill.htm sits in the Html folder under the application
            ' root. It is HTML-decoded so that entity-encoded text in the file becomes literal
            ' characters before placeholders are matched.
            Dim filepath As String = Server.MapPath("~") + "\Html\"
            Dim fn As New IO.FileInfo(filepath + "SettledPharmacyBill.htm")
            Dim fs As IO.StreamReader = fn.OpenText()
            tempstr = Server.HtmlDecode(fs.ReadToEnd())
            fs.Close()

            _genfun.HospitalInformation(tempstr, "")

            ' The bill rows must be loaded before any bill placeholder is replaced, because every
            ' later step reads from dtBill.
            dtBill = pharmacy.PB_BilledDetails(billslno, False, False, "")
            Dim paraDetails As New DataTable
            ' Session("HoCode") and Session("PHCode") must both be set. ToString on a missing
            ' value throws, which ends in the catch block with no PDF produced.
            paraDetails = pharmacy.GetParamDetails(Session("HoCode").ToString(), Session("PHCode").ToString())
            If paraDetails.Rows.Count > 0 Then
                ' A null separate-print setting counts as "N". gstFlag picks the tax columns: "V"
                ' gives Tax% and Tax Amount, "Y" gives CGST and SGST percent and amount, and any
                ' other value gives no tax columns.
                Dim insSeparate As Object = IIf(IsDBNull(paraDetails.Rows(0)("phc_insseparatebillprint")), "N", paraDetails.Rows(0)("phc_insseparatebillprint"))
                gstFlag = IIf(IsDBNull(paraDetails.Rows(0)("MHC_GST")), "", paraDetails.Rows(0)("MHC_GST"))
                If insSeparate = "Y" Then
                    insSeparateBillPrint = True
                Else
                    insSeparateBillPrint = False
                End If
            Else
                gstFlag = ""
            End If

            ' The drug licence row is looked up by PHCode, or by CAPHOuCode when PHCode is absent.
            ' If neither is set, dtLiFNo stays empty and the [Drug Lic No] placeholder is left in
            ' the output.
            If Session("PHCode") <> Nothing Then
                dtLiFNo = pharmacy.GetDrugLICNo(Session("PHCode").ToString())
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtLiFNo = pharmacy.GetDrugLICNo(Session("CAPHOuCode").ToString())
            End If

            Dim UpperCase As Boolean = False

            ' The template turns on uppercase output through this marker comment. It affects the
            ' patient name, gender, address, patient type, doctor, department and insurance names;
            ' other fields keep their stored case.
            If tempstr.Contains("<!--[Uppercase=Y]-->") Then
                UpperCase = True
            End If

            If dtBill.Rows.Count > 0 Then
                tempstr = tempstr.Replace("[Mh_Code]", Session("HoCode").ToString())
                ' cacr holds the first row's bill type code, which later selects the payable, cash
                ' and complimentary handling. CStr throws if the column is DBNull.
                cacr = CStr(dtBill.Rows(0)("BMC_CACR"))
                If dtLiFNo.Rows.Count > 0 Then
                    tempstr = tempstr.Replace("[Drug Lic No]", dtLiFNo.Rows(0)("PHD_DLDATE").ToString())
                End If

                tempstr = tempstr.Replace("[Patient Id]", dtBill.Rows(0)("PT_NO").ToString)
                If UpperCase Then
                    ' The name is the alias with its dots removed, then ". ", then the patient
                    ' name. For example, alias "Mr." and name "john smith" give "Mr. john smith",
                    ' shown as "MR. JOHN SMITH" in uppercase mode or "Mr. John Smith" in proper
                    ' case.
                    tempstr = tempstr.Replace("[PatientName]", StrConv(dtBill.Rows(0)("SAC_ALIAS").ToString().Replace(".", "") & ". " & dtBill.Rows(0)("HOC_PTNAME").ToString(), VbStrConv.Uppercase))
                Else
                    tempstr = tempstr.Replace("[PatientName]", StrConv(dtBill.Rows(0)("SAC_ALIAS").ToString().Replace(".", "") & ". " & dtBill.Rows(0)("HOC_PTNAME").ToString(), VbStrConv.ProperCase))
                End If

                Dim tokenNo As Decimal
                ' A null token counts as 0. For 0, both the "Token No:" label and the placeholder
                ' are removed so no empty token line is printed.
                tokenNo = IIf(IsDBNull(dtBill.Rows(0)("BMN_BILLTOCKEN")), 0, dtBill.Rows(0)("BMN_BILLTOCKEN"))
                If tokenNo = 0 Then
                    tempstr = tempstr.Replace("Token No:", "")
                    tempstr = tempstr.Replace("[Token]", "")
                Else
                    tempstr = tempstr.Replace("[Token]", dtBill.Rows(0)("BMN_BILLTOCKEN").ToString())
                End If

                ' Gender text comes from GetGender on PTC_SEX and is uppercased only when the
                ' template marker is present.
                Dim gender As String = GetGender(CStr(dtBill.Rows(0)("PTC_SEX")))
                If UpperCase Then
                    gender = StrConv(gender, VbStrConv.Uppercase)
                End If

                tempstr = tempstr.Replace("[Tin No]", dtBill.Rows(0)("PHC_TINNUMBER").ToString())
                tempstr = tempstr.Replace("[Remarks]", dtBill.Rows(0)("BMC_REMARK").ToString())

                ' Age uses the largest non-zero unit, comparing the exact text "0". For example,
                ' year "0" and month "5" give "5 M / " plus the gender. When year, month and day
                ' are all "0", the last branch prints "0 Y / " plus the gender.
                If dtBill.Rows(0)("BMN_YEARAGE").ToString() <> "0" Then
                    tempstr = tempstr.Replace("[Age]", dtBill.Rows(0)("BMN_YEARAGE").ToString() & " Y / " & gender)
                ElseIf dtBill.Rows(0)("BMN_YEARAGE").ToString() = "0" And Not dtBill.Rows(0)("BMN_MONTHAGE").ToString() = "0" Then
                    tempstr = tempstr.Replace("[Age]", dtBill.Rows(0)("BMN_MONTHAGE").ToString() & " M / " & gender)
                ElseIf dtBill.Rows(0)("BMN_YEARAGE").ToString() = "0" And dtBill.Rows(0)("BMN_MONTHAGE").ToString() = "0" And Not dtBill.Rows(0)("BMN_DAYAGE").ToString() = "0" Then
                    tempstr = tempstr.Replace("[Age]", dtBill.Rows(0)("BMN_DAYAGE").ToString() & " D / " & gender)
                Else
                    tempstr = tempstr.Replace("[Age]", dtBill.Rows(0)("BMN_YEARAGE").ToString() & " Y / " & gender)
                End If

                If UpperCase Then
                    ' The two address lines are joined with a comma only when both are non-empty.
                    ' Otherwise only the first line is printed, even if just the second line has
                    ' text.
                    If Not dtBill.Rows(0)("BMC_LOADD1").ToString() = "" And Not dtBill.Rows(0)("BMC_LOADD2").ToString() = "" Then
                        tempstr = tempstr.Replace("[Address]", StrConv(dtBill.Rows(0)("BMC_LOADD1").ToString() & "," & dtBill.Rows(0)("BMC_LOADD2").ToString(), VbStrConv.Uppercase))
                    Else
                        tempstr = tempstr.Replace("[Address]", StrConv(dtBill.Rows(0)("BMC_LOADD1").ToString(), VbStrConv.Uppercase))
                    End If
                ElseIf Not dtBill.Rows(0)("BMC_LOADD1").ToString() = "" And Not dtBill.Rows(0)("BMC_LOADD2").ToString() = "" Then
                    tempstr = tempstr.Replace("[Address]", dtBill.Rows(0)("BMC_LOADD1").ToString() & "," & dtBill.Rows(0)("BMC_LOADD2").ToString())
                Else
                    tempstr = tempstr.Replace("[Address]", dtBill.Rows(0)("BMC_LOADD1").ToString())
                End If

                If UpperCase Then
                    tempstr = tempstr.Replace("[Ptype]", StrConv(dtBill.Rows(0)("PTC_DESC").ToString(), VbStrConv.Uppercase))
                Else
                    tempstr = tempstr.Replace("[Ptype]", dtBill.Rows(0)("PTC_DESC").ToString())
                End If

                tempstr = tempstr.Replace("[email]", "")
                tempstr = tempstr.Replace("[Bill No]", dtBill.Rows(0)("BM_NO").ToString)
                ' A date string longer than 10 characters is treated as date plus time. For text
                ' shaped like dd/MM/yyyy hh:mm:ss tt, the first 16 characters keep the date, hours
                ' and minutes, and the 3 characters from index 19 keep the space and AM/PM marker,
                ' so the seconds are dropped.
                Dim datelength As Integer = dtBill.Rows(0)("BMD_DATE").ToString().Length
                Dim conDate As String = dtBill.Rows(0)("BMD_DATE").ToString()
                Dim billDate As String
                If datelength > 10 Then
                    billDate = conDate.Substring(0, 16) & " " & conDate.Substring(19, 3)
                Else
                    billDate = conDate
                End If

                tempstr = tempstr.Replace("[Bill Date]", billDate)

                If UpperCase Then
                    tempstr = tempstr.Replace("[doctor]", StrConv(dtBill.Rows(0)("DOC_NAME").ToString(), VbStrConv.Uppercase))
                    tempstr = tempstr.Replace("[department]", StrConv(dtBill.Rows(0)("DPC_DESC").ToString(), VbStrConv.Uppercase))
                Else
                    tempstr = tempstr.Replace("[doctor]", dtBill.Rows(0)("DOC_NAME").ToString())
                    tempstr = tempstr.Replace("[department]", dtBill.Rows(0)("DPC_DESC").ToString())
                End If

                Dim pharmacyBll As New PharmacyBLL
                Dim dtMenu As New DataTable
                Dim menuBll As New MenuBLL
                Dim allowOriginalPrint As Boolean = False
                ' Reads the user's menu rights for the "PB"/"S" menu. If any row carries
                ' CMENU_UNIQUEID ALLOW_ORIGINAL_BILL_PRINT, reprints are not stamped as
                ' duplicates.
                dtMenu = menuBll.GetUserMenuData(CStr(Session("HoCode")), CStr(Session("UserCode")), CStr(Session("UserName")), "PB", "S", "")
                If dtMenu.Rows.Count > 0 Then
                    For menuIndex As Integer = 0 To dtMenu.Rows.Count - 1
                        If dtMenu.Rows(menuIndex)("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            allowOriginalPrint = True
                        End If
                    Next
                End If

                ' The stored count is read before this print is recorded, and it is only raised at
                ' the end of the method. A count above 1 stamps "Duplicate Bill" unless the user
                ' has the original-print right; otherwise the placeholder is cleared.
                Dim printCount As Integer = pharmacy.GetPrintCount(billslno)
                If printCount > 1 Then
                    If Not allowOriginalPrint Then
                        tempstr = tempstr.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        tempstr = tempstr.Replace("[DuplicateBill]", "")
                    End If
                Else
                    tempstr = tempstr.Replace("[DuplicateBill]", "")
                End If

                Dim printstatus As String = ""
                ' A request value cancelStaus of "Y" adds CANCELLED after the bill type heading.
                If Request("cancelStaus") = "Y" Then
                    printstatus = "CANCELLED"
                End If
                Dim BillTypes As String = dtBill.Rows(0)("BMC_CACR").ToString
                Select Case BillTypes
                    Case "O"
                        tempstr = tempstr.Replace("[Billtype]", "OP CREDIT BILL  " & printstatus)

                    Case "C"
                        tempstr = tempstr.Replace("[Billtype]", "CASH BILL  " & printstatus)

                    Case "R"
                        tempstr = tempstr.Replace("[Billtype]", "CREDIT BILL  " & printstatus)

                    Case "M"
                        tempstr = tempstr.Replace("[Billtype]", "COMPLIMENTARY BILL  " & printstatus)

                    Case "I"
                        tempstr = tempstr.Replace("[Billtype]", "IP CREDIT BILL  " & printstatus)
                End Select

                ' The bed number is shown only for inpatient bills, marked "I" or "IP" after
                ' trimming. For other bills the " Bed No :" label, matched exactly with its
                ' leading space, is removed along with the placeholder.
                If (dtBill.Rows(0)("BMC_IPOP").ToString.Trim = "I") Or (dtBill.Rows(0)("BMC_IPOP").ToString.Trim = "IP") Then
                    tempstr = tempstr.Replace("[bed]", dtBill.Rows(0)("BDC_NO").ToString)
                Else
                    tempstr = tempstr.Replace(" Bed No :", "")
                    tempstr = tempstr.Replace("[bed]", "")
                End If

                ' A null or empty department removes the " Department :" label. The placeholder
                ' itself was already filled with the empty description above.
                Dim department As Object = IIf(IsDBNull(dtBill.Rows(0)("DPC_DESC")), "", dtBill.Rows(0)("DPC_DESC"))
                If department = "" Then
                    tempstr = tempstr.Replace(" Department :", "")
                    tempstr = tempstr.Replace("[department]", "")
                End If

                Dim New_CONCESSCode As String = dtBill.Rows(0)("SC_CODE").ToString()

                ' The header order must match the cells appended per row in the loop below. That
                ' order is Sl#, Item, Exp.Date, App.Code, Batch No, Qty, Discount, optional Copay,
                ' Unit Price, optional tax columns, then Amount.
                sbprodlist.AppendLine("        <table id='tblproList' style='width:100%;'>")
                sbprodlist.AppendLine("    <thead>")
                sbprodlist.AppendLine("      <tr style='height:20px;' >")
                sbprodlist.AppendLine("        <th align='left' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                sbprodlist.AppendLine("        <th  align='left' style='width:20%;color:black;padding-top: .5em; padding-bottom: .5em;'>Item</th>")
                sbprodlist.AppendLine("        <th  align='left' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Exp.Date</th>")
                sbprodlist.AppendLine("        <th  align='left' style='color:black;padding-top: .5em; padding-bottom: .5em;'>App.Code</th>")
                sbprodlist.AppendLine("        <th  align='left' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Batch No</th>")
                sbprodlist.AppendLine("        <th align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Qty</th>")

                sbprodlist.AppendLine("        <th align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Discount</th>")

                ' Only the first row's RPN_TOTCOPAYMENT decides the copay column for the whole
                ' table. A DBNull value makes Convert throw and ends the print.
                If Convert.ToDouble(dtBill.Rows(0)("RPN_TOTCOPAYMENT")) > 0 Then
                    copayFlag = 1
                    sbprodlist.AppendLine("        <th align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Copay</th>")
                End If

                sbprodlist.AppendLine("        <th align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")


                If gstFlag = "V" Then
                    sbprodlist.AppendLine("        <th  align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")
                    sbprodlist.AppendLine("        <th  align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")
                ElseIf gstFlag = "Y" Then
                    sbprodlist.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>CGST%</th>")
                    sbprodlist.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>CGST Amt</th>")
                    sbprodlist.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>SGST%</th>")
                    sbprodlist.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>SGST Amt</th>")

                End If

                sbprodlist.AppendLine("        <th  align='right' style='color:black;padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                sbprodlist.AppendLine("      </tr>")
                sbprodlist.AppendLine("     </thead>")
                sbprodlist.AppendLine("     <tbody >")
                Dim taxAmt As Decimal = 0.0
                Dim cessamt As Decimal
                Dim discounttot As Decimal
                Dim coTot As Decimal
                Dim copayTot As Decimal
                Dim totaltaxableamount As Decimal = 0.0

                Dim dtTaxDetails As New DataTable
                ' Select with no filter returns every row, so each bill item becomes one table
                ' row. The serial number sno counts up from 1.
                For Each r As DataRow In dtBill.Select
                    Dim totMrp As String = "0"
                    Dim TotBrk As String = "0"

                    sno = sno + 1
                    sbprodlist.AppendLine("<tr>")
                    sbprodlist.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & sno & "</td>")
                    ' The item description has < and > escaped so it cannot break the table
                    ' markup. The other cells are inserted as stored.
                    sbprodlist.AppendLine("<td style='width:20%;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & r("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>") ' product name
                    sbprodlist.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & r("ITD_EXPDATE") & "</td>")
                    sbprodlist.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & r("INS_PHdtlAPPROVALCODE") & "</td>")
                    sbprodlist.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & r("ITC_BATCHNO") & "</td>")
                    ' Quantity is shown as whole units and loose units joined by a dot. For
                    ' example, BDN_QTY 2 and BDN_LOOSE 5 become "2.5", which is then formatted to
                    ' decimalCount places.
                    sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("BDN_QTY") & "." & r("BDN_LOOSE"), decimalCount) & "</td>") 'total quantity(qty.loose)
                    sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("detdisamt"), decimalCount) & "</td>")
                    If copayFlag = 1 Then
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("detcoamt"), decimalCount) & "</td>")
                    End If
                    sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("ITN_MRP"), decimalCount) & "</td>")

                    If gstFlag = "V" Then
                        ' The sale tax percent is printed raw, with "0" when its text is empty.
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf(r("TXN_SALPER").ToString() <> "", r("TXN_SALPER"), "0") & "</td>")
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("BMN_SALETAX"), decimalCount) & "</td>")
                    ElseIf gstFlag = "Y" Then
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("BDN_CGSTPER"), 2) & "</td>")
                        ' TriState.False in the GroupDigits position prints the GST amounts
                        ' without thousands separators. The percent cells always use 2 decimal
                        ' places.
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("BDN_CGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(r("BDN_SGSTPER"), 2) & "</td>")
                        sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;;'>" & FormatNumber(r("BDN_SGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                    End If

                    ' totMrp is the value of the whole units, based on itc_mrpType. "N" multiplies
                    ' MRP by qty. "B" divides MRP by ITN_PACK and ITN_STRIP, then multiplies by
                    ' qty: MRP 120, pack 2, strip 10 and qty 3 give 120/2/10*3 = 18. Any other
                    ' type divides by strip only.
                    If r("itc_mrpType") = "N" Then
                        totMrp = FormatNumber((Convert.ToDouble(r("ITN_MRP")) * (Convert.ToDouble(r("BDN_QTY")))), decimalCount)
                    ElseIf r("itc_mrpType") = "B" Then
                        totMrp = FormatNumber((Convert.ToDouble(r("ITN_MRP")) / Convert.ToDouble(r("ITN_PACK")) / Convert.ToDouble(r("ITN_STRIP")) * (Convert.ToDouble(r("BDN_QTY").ToString()))), decimalCount)
                    Else
                        totMrp = FormatNumber((Convert.ToDouble(r("ITN_MRP")) / Convert.ToDouble(r("ITN_STRIP")) * (Convert.ToDouble(r("BDN_QTY").ToString()))), decimalCount)
                    End If


                    Dim breakableQty As Integer
                    breakableQty = 0
                    ' A breakable item with a break quantity of 0 or less is treated as 1, so the
                    ' loose-price divisions below get a non-zero divisor. Otherwise the stored
                    ' break quantity is used.
                    If ((r("PBC_ITC_BREAKABLE") = "Y") And (Convert.ToDecimal(r("PBN_ITN_BREAKQTY")) <= 0)) Then
                        breakableQty = 1

                    Else
                        breakableQty = r("PBN_ITN_BREAKQTY")
                    End If
                    ' Loose units are priced only for breakable items with a non-zero loose count,
                    ' at the unit price divided by breakableQty. For example, type "N" with MRP
                    ' 100, break quantity 10 and 4 loose gives 100/10*4 = 40. Any other case gives
                    ' 0.
                    If (r("BDN_LOOSE") <> "0" And r("PBC_ITC_BREAKABLE") = "Y") Then


                        If r("itc_mrpType") = "N" Then
                            TotBrk = FormatNumber((Convert.ToDouble(r("ITN_MRP") / breakableQty) * (Convert.ToDouble(r("BDN_LOOSE")))), decimalCount)
                        ElseIf r("itc_mrpType") = "B" Then
                            TotBrk = FormatNumber((Convert.ToDouble(r("ITN_MRP")) / Convert.ToDouble(r("ITN_PACK")) / Convert.ToDouble(r("ITN_STRIP")) / breakableQty * (Convert.ToDouble(r("BDN_LOOSE").ToString()))), decimalCount)
                        Else
                            TotBrk = FormatNumber((Convert.ToDouble(r("ITN_MRP")) / Convert.ToDouble(r("ITN_STRIP")) * (Convert.ToDouble(r("BDN_LOOSE").ToString())) / breakableQty), decimalCount)

                        End If
                    Else
                        TotBrk = 0
                    End If
                    Dim totAmt As Decimal = 0

                    ' Row amount is whole-unit value plus loose value plus sale tax, minus the row
                    ' discount unless separate insurance printing is on. For example, 18 + 0 + 2
                    ' with discount 1 gives 19 normally and 20 with separate printing.
                    If insSeparateBillPrint Then
                        totAmt = Convert.ToDecimal(totMrp) + Convert.ToDecimal(TotBrk) + Convert.ToDouble(r("BMN_SALETAX"))
                    Else
                        totAmt = Convert.ToDecimal(totMrp) + Convert.ToDecimal(TotBrk) + Convert.ToDouble(r("BMN_SALETAX")) - Convert.ToDouble(r("detdisamt"))
                    End If

                    sbprodlist.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(totAmt, decimalCount) & "</td>")
                    totaltaxableamount = totaltaxableamount + (Convert.ToDecimal(totMrp) + Convert.ToDecimal(TotBrk) + Convert.ToDouble(r("BMN_SALETAX"))) - Convert.ToDouble(r("detdisamt"))

                    sbprodlist.AppendLine("</tr>")
                    coTot = coTot + (Convert.ToDecimal(totMrp) + Convert.ToDecimal(TotBrk) + Convert.ToDouble(r("BMN_SALETAX")) - Convert.ToDouble(r("detdisamt")))
                    ' Tax, cess, discount and copay are summed across rows for the summary
                    ' placeholders. DBNull in any of these columns makes Convert throw, which
                    ' stops the print through the catch.
                    actvatgamount = actvatgamount + Convert.ToDouble(r("BMN_SALETAX"))
                    cessamt = cessamt + Convert.ToDouble(r("BMN_CESS"))
                    discounttot = discounttot + Convert.ToDouble(r("detdisamt"))
                    copayTot = copayTot + Convert.ToDouble(r("detcoamt"))
                Next
                If cacr = "M" Then
                    coTot = 0
                End If
                sbprodlist.AppendLine("        </tbody></table>")
                tempstr = tempstr.Replace("[item List]", sbprodlist.ToString)

                Dim nonInsAmt As Decimal = 0

                ' The first row's noninsured value is formatted and then converted back to
                ' Decimal, so it ends up rounded to decimalCount places.
                nonInsAmt = FormatNumber(Convert.ToDecimal(dtBill.Rows(0)("noninsured").ToString()), decimalCount)


                If Convert.ToDouble(discounttot) > 0 Then
                    tempstr = tempstr.Replace("[Discount]", FormatNumber(discounttot, decimalCount))
                Else
                    tempstr = tempstr.Replace("[Discount]", FormatNumber(0, decimalCount))
                End If
                ' Gross comes from the first row's BMN_GRAMT, not from the row amounts built in
                ' the loop.
                tempstr = tempstr.Replace("[gross]", FormatNumber(dtBill.Rows(0)("BMN_GRAMT").ToString(), decimalCount))
                If Convert.ToDecimal(actvatgamount) > 0 Then
                    tempstr = tempstr.Replace("[Vat]", FormatNumber(actvatgamount, decimalCount))
                Else
                    tempstr = tempstr.Replace("[Vat]", FormatNumber(0, decimalCount))
                End If
                If cessamt > 0 Then
                    tempstr = tempstr.Replace("[Cess]", FormatNumber(cessamt, decimalCount))
                Else
                    tempstr = tempstr.Replace("[Cess]", FormatNumber(0, decimalCount))
                End If
                If copayTot > 0 Then
                    tempstr = tempstr.Replace("[CopaymentAnt]", FormatNumber(copayTot, decimalCount))
                Else
                    tempstr = tempstr.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))
                End If
                Dim creditamount As Double
                ' The claimed amount is BMN_CREDIT plus the summed tax and cess. For example,
                ' credit 500, tax 20 and cess 5 give 525. Only a positive value fills the insurer,
                ' policy and scheme names; otherwise the claim shows zero and the names are
                ' blanked.
                creditamount = Convert.ToDecimal(dtBill.Rows(0)("BMN_CREDIT").ToString()) + actvatgamount + cessamt
                If Convert.ToDecimal(creditamount) > 0 Then
                    tempstr = tempstr.Replace("[ClaimedAmount]", FormatNumber(creditamount, decimalCount))
                    Dim saminsname As Object
                    Dim policyName As Object
                    Dim schemeName As Object

                    ' Each insurance name that is DBNull becomes an empty string, and then its
                    ' placeholder is removed rather than left in the output.
                    saminsname = IIf(IsDBNull(dtBill.Rows(0)("inc_desc")), "", dtBill.Rows(0)("inc_desc"))
                    If saminsname <> "" Then

                        If UpperCase Then
                            tempstr = tempstr.Replace("[InsName]", StrConv(dtBill.Rows(0)("inc_desc").ToString(), vbUpperCase))
                        Else
                            tempstr = tempstr.Replace("[InsName]", dtBill.Rows(0)("inc_desc").ToString())
                        End If

                    Else
                        tempstr = tempstr.Replace("[InsName]", "")
                    End If


                    policyName = IIf(IsDBNull(dtBill.Rows(0)("po_name")), "", dtBill.Rows(0)("po_name"))
                    If policyName <> "" Then
                        If UpperCase Then
                            tempstr = tempstr.Replace("[PolicyName]", StrConv(dtBill.Rows(0)("po_name").ToString(), vbUpperCase))
                        Else
                            tempstr = tempstr.Replace("[PolicyName]", dtBill.Rows(0)("po_name").ToString())
                        End If

                    Else
                        tempstr = tempstr.Replace("[PolicyName]", "")
                    End If

                    schemeName = IIf(IsDBNull(dtBill.Rows(0)("scc_desc")), "", dtBill.Rows(0)("scc_desc"))
                    If schemeName <> "" Then
                        If UpperCase Then
                            tempstr = tempstr.Replace("[SchemeName]", StrConv(dtBill.Rows(0)("scc_desc").ToString(), vbUpperCase))
                        Else
                            tempstr = tempstr.Replace("[SchemeName]", dtBill.Rows(0)("scc_desc").ToString())
                        End If
                    Else
                        tempstr = tempstr.Replace("[SchemeName]", "")
                    End If
                Else
                    tempstr = tempstr.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                    tempstr = tempstr.Replace("[SchemeName]", "")
                    tempstr = tempstr.Replace("[PolicyName]", "")
                    tempstr = tempstr.Replace("[InsName]", "")
                End If
                tempstr = tempstr.Replace("[Vat]", FormatNumber(actvatgamount, decimalCount))
                tempstr = tempstr.Replace("[Cess]", FormatNumber(cessamt, decimalCount))
                Dim actNetTot As String

                ' Actual net is gross minus the summed discount. For example, gross 1000 and
                ' discount 50 give 950. The final FormatNumber has no digit count, so it uses the
                ' default regional digits.
                actNetTot = FormatNumber(((Convert.ToDecimal(dtBill.Rows(0)("BMN_GRAMT").ToString())) - discounttot), decimalCount)

                tempstr = tempstr.Replace("[ActNet Amount]", FormatNumber(Math.Round(Convert.ToDecimal(actNetTot), decimalCount)))


                Dim netAmount As Decimal
                Dim netAmountText As String


                ' Net amount is gross plus summed tax minus discount, and cess is not included.
                ' For example, 1000 + 20 - 50 = 970, rounded to decimalCount places.
                netAmountText = FormatNumber(((Convert.ToDecimal(dtBill.Rows(0)("BMN_GRAMT").ToString())) + actvatgamount - Convert.ToDouble(discounttot)), decimalCount)
                netAmount = Math.Round(Convert.ToDecimal(netAmountText), decimalCount)

                tempstr = tempstr.Replace("[Net Amount]", FormatNumber(netAmount, decimalCount))

                If nonInsAmt > 0 Then
                    tempstr = tempstr.Replace("[noninsamt]", FormatNumber(nonInsAmt, decimalCount))
                Else
                    tempstr = tempstr.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                End If

                Dim parAmount As Double = 0.0
                ' Credit (R) and complimentary (M) bills show a payable of zero and drop the
                ' settled and pending lines. The bracketed placeholders must be replaced before
                ' the bare labels, because each placeholder contains its label text and would
                ' otherwise be left as "[]".
                If (cacr = "R" Or cacr = "M") Then
                    tempstr = tempstr.Replace("[Payable Amount]", FormatNumber(0, decimalCount))
                    tempstr = tempstr.Replace("[Settled Amount]", "")
                    tempstr = tempstr.Replace("[Pending Amount]", "")
                    tempstr = tempstr.Replace("Settled Amount", "")
                    tempstr = tempstr.Replace("Pending Amount", "")
                Else

                    ' For other bill types, payable comes from RPN_PTPAYABLE and settled from
                    ' arnamount. Pending is payable minus settled with a floor of zero: payable
                    ' 300 and settled 100 give 200, while payable 300 and settled 350 give 0.
                    tempstr = tempstr.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(dtBill.Rows(0)("RPN_PTPAYABLE").ToString()), decimalCount))
                    tempstr = tempstr.Replace("[Settled Amount]", FormatNumber(Convert.ToDecimal(dtBill.Rows(0)("arnamount").ToString()), decimalCount))
                    If Convert.ToDouble(dtBill.Rows(0)("RPN_PTPAYABLE").ToString()) < Convert.ToDouble(dtBill.Rows(0)("arnamount").ToString()) Then
                        parAmount = FormatNumber(0, decimalCount)
                    Else
                        parAmount = Convert.ToDouble(dtBill.Rows(0)("RPN_PTPAYABLE").ToString()) - Convert.ToDouble(dtBill.Rows(0)("arnamount").ToString())
                    End If
                    tempstr = tempstr.Replace("[Pending Amount]", FormatNumber(parAmount, decimalCount))
                End If

                Dim cashamount As Decimal = 0

                ' Cash is the settled amount for OP credit bills and the patient payable for other
                ' types, and complimentary bills are forced to 0. The same value is printed and
                ' written out in words.
                If (cacr = "O") Then
                    cashamount = FormatNumber(Convert.ToDecimal(dtBill.Rows(0)("arnamount").ToString()), decimalCount)
                Else
                    cashamount = Convert.ToDecimal(dtBill.Rows(0)("RPN_PTPAYABLE").ToString())
                End If

                If (cacr = "M") Then
                    cashamount = 0
                End If

                tempstr = tempstr.Replace("[Cash]", FormatNumber(cashamount, decimalCount))

                ' A null advance amount is printed as zero, formatted to decimalCount places.
                tempstr = tempstr.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(dtBill.Rows(0)("BMN_ADVAMOUNT")), "0.00", dtBill.Rows(0)("BMN_ADVAMOUNT")), decimalCount))

                ' Session("PHOUTLET") and Session("UserName") must be set, or ToString throws. The
                ' print time uses the server's clock in 12-hour format.
                tempstr = tempstr.Replace("[Outlet]", Session("PHOUTLET").ToString())
                tempstr = tempstr.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                tempstr = tempstr.Replace("[UserName]", Session("UserName").ToString())
                Dim cashInWords As String = _genfun.NumberToWords(cashamount, decimalCount, currencyName, coinNotation, "")
                tempstr = tempstr.Replace("[rupees]", cashInWords)

                ' The claim in words is filled only when the claimed amount is positive. Otherwise
                ' the "Rupees :" and "Crupees :" labels and the placeholder are removed; these
                ' matches are case-sensitive.
                If (creditamount > 0) Then

                    Dim claimInWords As String
                    claimInWords = _genfun.NumberToWords(CDec(creditamount), decimalCount, currencyName, coinNotation, "")
                    tempstr = tempstr.Replace("[Crupees]", claimInWords)
                Else
                    tempstr = tempstr.Replace("Rupees :", "")
                    tempstr = tempstr.Replace("Crupees :", "")
                    tempstr = tempstr.Replace("[Crupees]", "")
                End If

                ' The finished HTML becomes the PDF. It is served inline with a name stamped to
                ' the second, so the browser shows it rather than downloading it.
                Dim pdfgen As New PDFGenerator
                pdfgen.SourceHtmlString = tempstr
                Dim filename As String = "RES_" & Date.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" + filename)
                Response.Write(pdfgen.GeneratePdfDocument(True))
                ' A non-empty generator error string logs both the error and the full HTML that
                ' was rendered, and the PDF output is not retried.
                If pdfgen.ErrorString <> "" Then
                    _genfun.AddToLogFile("" & "PrintPharmacy" & " ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfgen.ErrorString, Nothing, "", "")
                    _genfun.AddToLogFile("" & "PrintPharmacy" & " ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Html Content: " & tempstr & "", Nothing, "", "")
                End If

                pdfgen.DebugMode = False
                ' The count is read again and stored as one higher only after the PDF has been
                ' written. A later print of the same bill then sees the higher count, and an
                ' exception earlier in the method leaves the count unchanged.
                printCount = pharmacy.GetPrintCount(billslno)
                pharmacy.UpdateBillForPrint(billslno, printCount + 1)
            End If
        Catch ex As Exception
            ' The exception is logged with the method name, message and raw request URL, and it is
            ' not rethrown. The caller gets no signal, and any response already written stays as
            ' it is.
            _genfun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
#End Region



End Class
