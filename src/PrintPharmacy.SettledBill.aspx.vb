' Renders one settled pharmacy bill as a PDF and sends it inline in the HTTP response.
' PrintSettledBill loads an HTML template from disk and fills its bracketed placeholders with
' bill-level values taken from the first row of the bill detail table. It then builds an HTML item
' table while keeping running sums, and replaces the summary placeholders with totals derived from
' those sums and from first-row columns. Session values choose the outlet parameters, drug
' licence, menu rights and printed user name, and a request value can mark the bill cancelled.
' After the PDF is written, the stored print count is read again and saved incremented, so the
' next print of the same bill can carry the duplicate label.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Web.HttpServerUtility
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator

Partial Class Pharmacy_PrintPharmacy

    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Builds and streams the PDF for the bill identified by billslno. The whole body sits in one
    ''' Try, so any exception is logged and not rethrown. The response then carries only what was
    ''' written before the failure, and an exception before the final update leaves the print count
    ''' unchanged. When the bill lookup returns no rows, nothing is written and the count is not
    ''' touched.
    ''' </summary>
    Private Sub PrintSettledBill(ByVal billslno As String)
        Dim objOPBillBLL As PharmacyBLL
        Dim dtBilledDetails As New DataTable
        Dim dtCoin As DataTable
        Dim dtDrugLicNo As New DataTable
        Dim HtmlTemplate As String = ""
        Dim dtParameterDetails As DataTable
        Dim Sb As StringBuilder
        ' detTaxAmt sums the per-row BMN_CESS column, not the sale tax. It fills [Cess] and is
        ' added into the claimed amount.
        Dim detTaxAmt As Decimal
        ' detcoamt sums the per-row co-payment column and fills [CopaymentAnt].
        Dim detcoamt As Decimal
        Dim totalDiscount As Decimal
        Dim copayFlag As Integer
        Dim gstStatus As String
        ' When True, each row's Amount column shows the value before the row discount is taken
        ' off. The running totals subtract the discount either way.
        Dim insSeparateBillPrint As Boolean
        Dim totinsuredAmount As Double
        Dim detdisamt As Decimal
        ' Serial number shown in the first column, counting from 1 for each item row.
        Dim sno As Integer = 0
        objOPBillBLL = New PharmacyBLL
        dtParameterDetails = New DataTable
        Sb = New StringBuilder
        totinsuredAmount = 0.0
        Dim patientType As String
        Dim objPharBLL As PharmacyBLL
        Dim strCurrency As String
        Dim strCoinnotation As String
        ' GSTFLAG "V" adds single tax columns, "Y" adds separate CGST and SGST columns, and any
        ' other value, including the empty text used when no parameter row exists, adds no tax
        ' columns.
        Dim GSTFLAG As String
        Dim totalTotalAmout As Decimal
        ' GSTTotal sums BMN_SALETAX over all rows. It fills [Vat] and is added into the net
        ' amount.
        Dim GSTTotal As Double = 0.0
        detTaxAmt = 0.0
        totalDiscount = 0.0
        totalTotalAmout = 0.0
        patientType = ""
        detdisamt = 0.0
        detcoamt = 0.0
        insSeparateBillPrint = False
        objPharBLL = New PharmacyBLL
        strCurrency = ""
        strCoinnotation = ""
        gstStatus = ""
        copayFlag = 0
        Sb.Append("")
        Dim ObjPharmecyBll As PharmacyBLL
        Dim dtBilledDetailsCalc As DataTable
        Dim ActNetAmount As String
        Dim ClaimedAmount As Double = 0
        Dim is1stOrderbased As String
        Dim noninsAmount As Decimal
        Dim netTotal As Decimal
        Dim cgst As Double
        Dim sgst As Double
        Dim vat As Double
        Dim netAmountText As String
        Dim renAmount As Decimal
        Try
            ' Currency and coin names come from the first row of the currency table and stay empty
            ' when it has no rows. They are only used when amounts are turned into words.
            dtCoin = New OPBillBLL().GetCurrencyAsDt()
            If dtCoin.Rows.Count > 0 Then
                strCurrency = dtCoin.Rows(0)("CURRANCY") & ""
                strCoinnotation = dtCoin.Rows(0)("COINNOTATION") & ""
            End If
            spTitle.InnerText = ""
            ' The template is read from the Html folder under the application root and
            ' HTML-decoded before any Replace, so placeholders are matched against the decoded
            ' text.
            Dim path As String = Server.MapPath("~") & "\Html\"
            Dim fInfo As New FileInfo(path & "SettledPharmacyBill.htm")
            Dim sr As StreamReader = fInfo.OpenText()
            HtmlTemplate = Server.HtmlDecode(sr.ReadToEnd())
            sr.Close()
            _genfun.HospitalInformation(HtmlTemplate, "")
            ' Every placeholder outside the item table is filled from Rows(0) of this table, while
            ' the item loop walks all of its rows.
            dtBilledDetails = objOPBillBLL.PB_BilledDetails(billslno, False, False, "")


            Dim dtparam As New DataTable
            ' The first parameter row for the session's HoCode and PHCode decides the tax layout
            ' and whether insurance items print separately.
            dtparam = objOPBillBLL.GetParamDetails(Session("HoCode").ToString(), Session("PHCode").ToString())

            If dtparam.Rows.Count > 0 Then
                GSTFLAG = IIf(IsDBNull(dtparam.Rows(0)("MHC_GST")), "", dtparam.Rows(0)("MHC_GST"))
                gstStatus = dtparam.Rows(0)("MHC_GST").ToString()
                ' A DBNull setting counts as "N", and only an exact "Y" turns separate insurance
                ' printing on.
                Dim insSeparate As Object = IIf(IsDBNull(dtparam.Rows(0)("phc_insseparatebillprint")), "N", dtparam.Rows(0)("phc_insseparatebillprint"))
                If insSeparate = "Y" Then
                    insSeparateBillPrint = True
                Else
                    insSeparateBillPrint = False
                End If

            Else
                GSTFLAG = ""
            End If
            ' The licence is looked up by PHCode, or by CAPHOuCode when PHCode is absent. If
            ' neither yields rows, the [Drug Lic No] placeholder is left in the template as it is.
            If Session("PHCode") <> Nothing Then
                dtDrugLicNo = objOPBillBLL.GetDrugLICNo(Session("PHCode").ToString())
            ElseIf (Session("CAPHOuCode") <> Nothing) Then
                dtDrugLicNo = objOPBillBLL.GetDrugLICNo(Session("CAPHOuCode").ToString())
            End If


            Dim uppercase As Boolean = False

            ' The template itself switches the case. When it contains this marker comment, names,
            ' address, patient type, doctor, department and insurance names are uppercased.
            ' Otherwise the patient name is proper-cased and the other values keep their stored
            ' case.
            If HtmlTemplate.Contains("<!--[Uppercase=Y]-->") Then
                uppercase = True
            End If

            ' All remaining work, including the PDF output and the print count update, happens
            ' only when the bill has at least one row.
            If dtBilledDetails.Rows.Count > 0 Then
                HtmlTemplate = HtmlTemplate.Replace("[Mh_Code]", Session("HoCode").ToString())
                ' patientType holds the same BMC_CACR code as the bill type switch below. It
                ' drives the net total reset, the payable and settled section, and the cash
                ' figure.
                patientType = dtBilledDetails.Rows(0).Item("BMC_CACR")
                'Assign Drog Lic No.
                If (dtDrugLicNo.Rows.Count > 0) Then
                    HtmlTemplate = HtmlTemplate.Replace("[Drug Lic No]", dtDrugLicNo.Rows(0).Item("PHD_DLDATE").ToString())
                End If
                HtmlTemplate = HtmlTemplate.Replace("[Patient Id]", dtBilledDetails.Rows(0).Item("PT_NO").ToString())


                If uppercase Then
                    ' The name is the alias with its dots removed, then ". ", then the patient
                    ' name. An alias of "Mr." becomes "Mr" and prints as "Mr. " followed by the
                    ' name.
                    HtmlTemplate = HtmlTemplate.Replace("[PatientName]", StrConv(dtBilledDetails.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dtBilledDetails.Rows(0).Item("HOC_PTNAME").ToString(), VbStrConv.Uppercase))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[PatientName]", StrConv(dtBilledDetails.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") & ". " & dtBilledDetails.Rows(0).Item("HOC_PTNAME").ToString(), VbStrConv.ProperCase))
                End If
                Dim billtok As Decimal

                ' A DBNull token counts as 0. A zero token removes both the "Token No:" label and
                ' its placeholder, so the template label must match that text exactly.
                billtok = IIf(IsDBNull(dtBilledDetails.Rows(0).Item("BMN_BILLTOCKEN")), 0, dtBilledDetails.Rows(0).Item("BMN_BILLTOCKEN"))
                If (billtok = 0) Then
                    HtmlTemplate = HtmlTemplate.Replace("Token No:", "")
                    HtmlTemplate = HtmlTemplate.Replace("[Token]", "")
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Token]", dtBilledDetails.Rows(0).Item("BMN_BILLTOCKEN").ToString())
                End If

                HtmlTemplate = HtmlTemplate.Replace("[Tin No]", dtBilledDetails.Rows(0).Item("PHC_TINNUMBER").ToString())
                HtmlTemplate = HtmlTemplate.Replace("[Remarks]", dtBilledDetails.Rows(0).Item("BMC_REMARK").ToString())

                Dim gender As String = GetGender(dtBilledDetails.Rows(0).Item("PTC_SEX"))

                If uppercase Then
                    gender = StrConv(gender, VbStrConv.Uppercase)
                End If

                ' The age shows the first non-zero unit in the order years, months, days. For
                ' example, years "0" and months "7" give "7 M / " plus the gender. When all three
                ' are "0", the text falls through to "0 Y". The tests compare text, so only the
                ' exact text "0" counts as zero.
                If dtBilledDetails.Rows(0).Item("BMN_YEARAGE").ToString() <> "0" Then
                    HtmlTemplate = HtmlTemplate.Replace("[Age]", dtBilledDetails.Rows(0).Item("BMN_YEARAGE").ToString() & " " & "Y" & " / " & gender)
                ElseIf dtBilledDetails.Rows(0).Item("BMN_YEARAGE").ToString() = "0" And dtBilledDetails.Rows(0).Item("BMN_MONTHAGE").ToString() <> "0" Then
                    HtmlTemplate = HtmlTemplate.Replace("[Age]", dtBilledDetails.Rows(0).Item("BMN_MONTHAGE").ToString() & " " & "M" & " / " & gender)
                ElseIf dtBilledDetails.Rows(0).Item("BMN_YEARAGE").ToString() = "0" And dtBilledDetails.Rows(0).Item("BMN_MONTHAGE").ToString() = "0" And dtBilledDetails.Rows(0).Item("BMN_DAYAGE").ToString() <> "0" Then
                    HtmlTemplate = HtmlTemplate.Replace("[Age]", dtBilledDetails.Rows(0).Item("BMN_DAYAGE").ToString() & " " & "D" & " / " & gender)
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Age]", dtBilledDetails.Rows(0).Item("BMN_YEARAGE").ToString() & " " & "Y" & " / " & gender)
                End If

                If uppercase Then
                    If dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dtBilledDetails.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                        HtmlTemplate = HtmlTemplate.Replace("[Address]", StrConv(dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString() & "," & dtBilledDetails.Rows(0).Item("BMC_LOADD2").ToString(), VbStrConv.Uppercase))
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[Address]", StrConv(dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString(), VbStrConv.Uppercase))
                    End If
                Else
                    If dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dtBilledDetails.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                        HtmlTemplate = HtmlTemplate.Replace("[Address]", dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString() & "," & dtBilledDetails.Rows(0).Item("BMC_LOADD2").ToString())
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[Address]", dtBilledDetails.Rows(0).Item("BMC_LOADD1").ToString())
                    End If
                End If

                If uppercase Then
                    HtmlTemplate = HtmlTemplate.Replace("[Ptype]", StrConv(dtBilledDetails.Rows(0).Item("PTC_DESC").ToString(), VbStrConv.Uppercase))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Ptype]", dtBilledDetails.Rows(0).Item("PTC_DESC").ToString())
                End If

                ' The email placeholder is always blanked.
                HtmlTemplate = HtmlTemplate.Replace("[email]", "")
                HtmlTemplate = HtmlTemplate.Replace("[Bill No]", dtBilledDetails.Rows(0).Item("BM_NO").ToString())

                Dim datlen As Integer = dtBilledDetails.Rows(0).Item("BMD_DATE").ToString().Length
                Dim billDateText As String
                Dim billDate As String
                billDateText = dtBilledDetails.Rows(0).Item("BMD_DATE").ToString()

                ' When the date text is longer than 10 characters, characters 0–15 and 19–21 are
                ' kept and 16–18 are skipped. For text shaped like dd/MM/yyyy hh:mm:ss AM, this
                ' drops ":ss" and keeps the minutes and the AM/PM marker. Any text longer than 10
                ' characters must have at least 22 characters for these Substring calls to
                ' succeed. Text of 10 characters or fewer is used as it is.
                If (datlen > 10) Then
                    billDate = billDateText.Substring(0, 16) + " " + billDateText.Substring(19, 3)
                Else
                    billDate = billDateText
                End If

                HtmlTemplate = HtmlTemplate.Replace("[Bill Date]", billDate)

                If uppercase Then
                    HtmlTemplate = HtmlTemplate.Replace("[doctor]", StrConv(dtBilledDetails.Rows(0).Item("DOC_NAME").ToString(), VbStrConv.Uppercase))
                    HtmlTemplate = HtmlTemplate.Replace("[department]", StrConv(dtBilledDetails.Rows(0).Item("DPC_DESC").ToString(), VbStrConv.Uppercase))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[doctor]", dtBilledDetails.Rows(0).Item("DOC_NAME").ToString())
                    HtmlTemplate = HtmlTemplate.Replace("[department]", dtBilledDetails.Rows(0).Item("DPC_DESC").ToString())
                End If

                ObjPharmecyBll = New PharmacyBLL
                Dim dtPharPerBill As New DataTable
                Dim objmenu2 As MenuBLL
                objmenu2 = New MenuBLL
                Dim canprintacopy2 As Boolean
                canprintacopy2 = False
                ' Fetches the current user's menu rights for "PB"/"S". Any row with CMENU_UNIQUEID
                ' ALLOW_ORIGINAL_BILL_PRINT sets canprintacopy2, which suppresses the duplicate
                ' label below.
                dtPharPerBill = objmenu2.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                If dtPharPerBill.Rows.Count > 0 Then
                    For i As Integer = 0 To dtPharPerBill.Rows.Count - 1 Step 1
                        If (dtPharPerBill.Rows(i).Item("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT") Then
                            canprintacopy2 = True
                        End If
                    Next


                End If

                Dim countPrint As Integer
                ' The count is read before this print is recorded. A value above 1 prints
                ' "Duplicate Bill" unless the user holds the right found above; a value of 1 or
                ' less blanks the placeholder.
                countPrint = objOPBillBLL.GetPrintCount(billslno)
                Dim duplicateBill As String = ""
                If countPrint > 1 Then

                    If canprintacopy2 = False Then

                        HtmlTemplate = HtmlTemplate.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[DuplicateBill]", "")

                    End If
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[DuplicateBill]", "")
                End If

                Dim cancelStatus As String = ""

                ' A "cancelStaus" request value of exactly "Y" appends CANCELLED after the bill
                ' type title.
                If (Request("cancelStaus") = "Y") Then
                    cancelStatus = "CANCELLED"
                End If


                Select Case dtBilledDetails.Rows(0).Item("BMC_CACR").ToString()

                    Case "O"
                        HtmlTemplate = HtmlTemplate.Replace("[Billtype]", "OP CREDIT BILL  " & cancelStatus)

                    Case "C"
                        HtmlTemplate = HtmlTemplate.Replace("[Billtype]", "CASH BILL  " & cancelStatus)

                    Case "R"
                        HtmlTemplate = HtmlTemplate.Replace("[Billtype]", "CREDIT BILL  " & cancelStatus)

                    Case "M"
                        HtmlTemplate = HtmlTemplate.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelStatus)
                    Case "I"
                        HtmlTemplate = HtmlTemplate.Replace("[Billtype]", "IP CREDIT BILL  " & cancelStatus)
                End Select


                ' A trimmed BMC_IPOP of "I" or "IP" shows the bed number. Otherwise the " Bed No
                ' :" label, including its leading space, and the placeholder are both removed.
                If dtBilledDetails.Rows(0).Item("BMC_IPOP").ToString().Trim() = "I" Or dtBilledDetails.Rows(0).Item("BMC_IPOP").ToString().Trim() = "IP" Then
                    HtmlTemplate = HtmlTemplate.Replace("[bed]", dtBilledDetails.Rows(0).Item("BDC_NO").ToString())
                Else

                    HtmlTemplate = HtmlTemplate.Replace(" Bed No :", "")
                    HtmlTemplate = HtmlTemplate.Replace("[bed]", "")
                End If

                ' By this point [department] has already been filled, with empty text when the
                ' value is null. This branch therefore mainly removes the " Department :" label.
                Dim deptDesc As Object = IIf(IsDBNull(dtBilledDetails.Rows(0).Item("DPC_DESC")), "", dtBilledDetails.Rows(0).Item("DPC_DESC"))
                If deptDesc = "" Then
                    HtmlTemplate = HtmlTemplate.Replace(" Department :", "")
                    HtmlTemplate = HtmlTemplate.Replace("[department]", "")
                End If

                is1stOrderbased = dtBilledDetails.Rows(0).Item("SC_CODE").ToString() '// check order based or item based bill


                ' The item table is assembled in Sb. Its header columns vary with the co-payment
                ' total and the tax flag, and each row below must add its cells in the same order
                ' under the same conditions.
                Sb.AppendLine("        <table id='tblproList' cellspacing='0' cellpadding='2' style='width:100%;'>")
                Sb.AppendLine("    <thead>")
                Sb.AppendLine("      <tr style='height:20px;' >")
                Sb.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                Sb.AppendLine("        <th  align='left' style='width:20%;padding-top: .5em; padding-bottom: .5em;'>Item</th>")
                Sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>Exp.Date</th>")
                Sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>App.Code</th>")
                Sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>Batch #</th>")
                Sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Qty</th>")
                Sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                ''Added for copay
                If Convert.ToDouble(dtBilledDetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                    ' copayFlag remembers that the CoPay header was added, so every row adds a matching
                    ' CoPay cell.
                    copayFlag = 1
                    Sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>CoPay</th>")
                End If
                ''Ended
                Sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                ' "V" gives one percentage column and one amount column, and "Y" gives percentage
                ' and amount columns for both CGST and SGST. Both branches match the row cells
                ' added in the loop.
                If (GSTFLAG = "V") Then
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")
                ElseIf (GSTFLAG = "Y") Then
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>CGST%</th>")
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>CGST Amt</th>")
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>SGST%</th>")
                    Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>SGST Amt</th>")
                End If
                Sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                Sb.AppendLine("      </tr>")
                Sb.AppendLine("     </thead>")
                Sb.AppendLine("     <tbody >")

                ' The totals are reset here; each one is filled only by the item loop.
                noninsAmount = 0.0
                netTotal = 0.0
                cgst = 0.0
                sgst = 0.0
                vat = 0.0


                dtBilledDetailsCalc = New DataTable


                ' Select() with no filter returns every row, so each billed row prints once and
                ' adds to every running total.
                For Each detRow As DataRow In dtBilledDetails.Select()

                    Dim unitPriceStr As String = "0"
                    Dim loosemrp As String = "0"


                    sno = sno + 1 ' serial number increment
                    Sb.AppendLine("<tr>")

                    Sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & sno & "</td>")
                    ' Angle brackets in the item description are escaped so that the text cannot
                    ' break the table markup.
                    Sb.AppendLine("<td style='width:20%;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & detRow("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                    Sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & detRow("ITD_EXPDATE") & "</td>")
                    Sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & detRow("INS_PHdtlAPPROVALCODE") & "</td>")
                    Sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & detRow("ITC_BATCHNO") & "</td>")
                    ' The Qty text joins the whole count and the loose count with a dot before
                    ' formatting. Quantity 2 with 5 loose units prints as "2.5", so the decimal
                    ' part shows the loose count, not a fraction of a unit.
                    Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("BDN_QTY") & "." & detRow("BDN_LOOSE"), decimalCount, , , ) & "</td>")
                    Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("detdisamt"), decimalCount, , , ) & "</td>")

                    If copayFlag = 1 Then
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("detcoamt"), decimalCount, , , ) & "</td>")
                    End If

                    Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("ITN_MRP"), decimalCount, , , ) & "</td>")

                    If (GSTFLAG = "V") Then
                        ' The tax percentage prints the raw TXN_SALPER text, or "0" when that text
                        ' is empty.
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf(detRow("TXN_SALPER").ToString() <> "", detRow("TXN_SALPER"), "0") & "</td>")
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("BMN_SALETAX"), decimalCount, , , ) & "</td>")
                    ElseIf (GSTFLAG = "Y") Then
                        ' GST percentages always use two decimals. The amounts use decimalCount,
                        ' and TriState.False turns off digit grouping, so 1234.5 prints without a
                        ' thousands separator.
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("BDN_CGSTPER"), 2, , , ) & "</td>")
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("BDN_CGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(detRow("BDN_SGSTPER"), 2, , , ) & "</td>")
                        Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;;'>" & FormatNumber(detRow("BDN_SGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                    End If

                    'code for calculate MRP based on brk qty
                    If (detRow("itc_mrpType") = "N") Then
                        ' For mrpType "N" the MRP is per unit: MRP 50 with quantity 3 gives 150.
                        ' For "B" it is split by pack and strip: MRP 120, pack 2, strip 10 and
                        ' quantity 5 give 120/2/10*5 = 30. Any other type splits by strip only:
                        ' MRP 100, strip 10 and quantity 4 give 40.
                        unitPriceStr = FormatNumber(Convert.ToDouble(detRow("ITN_MRP")) * Convert.ToDouble(detRow("BDN_QTY")), decimalCount, , , )
                    ElseIf (detRow("itc_mrpType") = "B") Then

                        unitPriceStr = FormatNumber(Convert.ToDouble(detRow("ITN_MRP")) / Convert.ToDouble(detRow("ITN_PACK")) / Convert.ToDouble(detRow("ITN_STRIP")) * Convert.ToDouble(detRow("BDN_QTY").ToString()), decimalCount, , , )
                    Else
                        unitPriceStr = FormatNumber(Convert.ToDouble(detRow("ITN_MRP")) / Convert.ToDouble(detRow("ITN_STRIP")) * Convert.ToDouble(detRow("BDN_QTY").ToString()), decimalCount, , , )
                    End If

                    'code for brk mrp calculation

                    Dim brkqty As Integer = 0

                    ' A breakable item whose break quantity is zero or less uses 1, so the
                    ' loose-price divisions below never divide by zero. Other items use the stored
                    ' break quantity converted with CInt.
                    If (detRow("PBC_ITC_BREAKABLE") = "Y" And Convert.ToDecimal(detRow("PBN_ITN_BREAKQTY")) <= 0) Then
                        brkqty = 1
                    Else
                        brkqty = CInt(detRow("PBN_ITN_BREAKQTY"))
                    End If

                    ' Loose units are priced only when the loose count is not "0" and the item is
                    ' breakable. The same three MRP types apply, with a further division by
                    ' brkqty. For type "N", MRP 50, brkqty 10 and 3 loose units give 50/10*3 = 15.
                    If (detRow("BDN_LOOSE") <> "0" And detRow("PBC_ITC_BREAKABLE") = "Y") Then
                        If (detRow("itc_mrpType") = "N") Then
                            loosemrp = FormatNumber(Convert.ToDouble(detRow("ITN_MRP") / brkqty) * Convert.ToDouble(detRow("BDN_LOOSE")), decimalCount, , , )
                        ElseIf (detRow("itc_mrpType") = "B") Then
                            loosemrp = FormatNumber(Convert.ToDouble(detRow("ITN_MRP")) / Convert.ToDouble(detRow("ITN_PACK")) / Convert.ToDouble(detRow("ITN_STRIP")) / brkqty * Convert.ToDouble(detRow("BDN_LOOSE").ToString()), decimalCount, , , )
                        Else
                            loosemrp = FormatNumber(Convert.ToDouble(detRow("ITN_MRP")) / Convert.ToDouble(detRow("ITN_STRIP")) * Convert.ToDouble(detRow("BDN_LOOSE").ToString()) / brkqty, decimalCount, , , )
                        End If
                    Else
                        loosemrp = 0
                    End If


                    Dim subTotal As Decimal = 0.0

                    ' The row amount is the whole-unit value plus the loose value plus
                    ' BMN_SALETAX, minus the row discount unless insurance prints separately. For
                    ' example, 150 + 15 + 9 − 10 = 164, or 174 with separate printing.
                    If (insSeparateBillPrint) Then
                        subTotal = Convert.ToDecimal(unitPriceStr) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(detRow("BMN_SALETAX"))
                    Else
                        subTotal = Convert.ToDecimal(unitPriceStr) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(detRow("BMN_SALETAX")) - Convert.ToDouble(detRow("detdisamt"))
                    End If

                    Sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(subTotal, decimalCount, , , ) & "</td>")
                    ' totalTotalAmout and netTotal always subtract the discount, so they can
                    ' differ from the sum of the Amount column when insSeparateBillPrint is True.
                    totalTotalAmout = totalTotalAmout + ((Convert.ToDecimal(unitPriceStr) + Convert.ToDecimal(loosemrp)) + Convert.ToDouble(detRow("BMN_SALETAX"))) - Convert.ToDouble(detRow("detdisamt"))

                    Sb.AppendLine("</tr>")
                    netTotal = netTotal + ((Convert.ToDecimal(unitPriceStr) + Convert.ToDecimal(loosemrp)) + Convert.ToDouble(detRow("BMN_SALETAX")) - Convert.ToDouble(detRow("detdisamt")))
                    ' GSTTotal and vat both add BMN_SALETAX, so they end with the same value. The
                    ' cess column goes into detTaxAmt.
                    GSTTotal = GSTTotal + Convert.ToDouble(detRow("BMN_SALETAX"))
                    detTaxAmt = detTaxAmt + Convert.ToDouble(detRow("BMN_CESS"))
                    cgst = cgst + Convert.ToDouble(detRow("BDN_CGSTAMT"))
                    sgst = sgst + Convert.ToDouble(detRow("BDN_SGSTAMT"))
                    totalDiscount = totalDiscount + Convert.ToDouble(detRow("detdisamt"))
                    detcoamt = detcoamt + Convert.ToDouble(detRow("detcoamt"))
                    vat = vat + Convert.ToDouble(detRow("BMN_SALETAX"))
                Next
                ' A complimentary ("M") bill has its netTotal reset to zero after the loop.
                If (patientType = "M") Then
                    netTotal = 0.0
                End If
                ' The closing row draws the bottom rule with 15 empty bordered cells, plus one
                ' more when the co-payment total is positive.
                Sb.AppendLine("<tr style='height: 1px;' class='Line'>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                If Convert.ToDouble(dtBilledDetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                    Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                End If
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("<td class='tdclass tdbottomborder'></td>")
                Sb.AppendLine("</tr>")
                Sb.AppendLine("        </tbody></table>")

                ' The item table is inserted before the summary replacements. The later
                ' whole-template Replace calls, such as removing "GST" or "Tax Amount", therefore
                ' also act on the table text.
                HtmlTemplate = HtmlTemplate.Replace("[item List]", Sb.ToString())
                ' Compute sums the noninsured column across all rows. Val of the text turns an
                ' empty or DBNull sum into 0, and FormatNumber then rounds the result to
                ' decimalCount places.
                noninsAmount = Val(dtBilledDetails.Compute("sum(noninsured)", "") & "")
                noninsAmount = FormatNumber(noninsAmount, decimalCount, , , )


                If CDbl(totalDiscount) > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[Discount]", FormatNumber(totalDiscount, decimalCount, , , ))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Discount]", FormatNumber(0, decimalCount, , , ))
                End If

                ' In GST mode, the printed tax figure is the summed CGST plus the summed SGST.
                Dim gstAmount As Double = cgst + sgst

                ' gstStatus holds the same MHC_GST column as GSTFLAG, read with ToString instead of
                ' IIf, so "V" means VAT here too and a DBNull value counts as non-"V".
                If (gstStatus <> "V") Then
                    ' Outside VAT mode, [GSTAmt] shows the GST sum, or 0 when it is zero. The
                    ' [TaxAmt] placeholder and the literal "Tax Amount" text are removed.
                    If (gstAmount <> 0.0) Then
                        HtmlTemplate = HtmlTemplate.Replace("[GSTAmt]", FormatNumber(gstAmount, decimalCount, , , TriState.False))
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[GSTAmt]", FormatNumber(0, decimalCount, , , TriState.False))
                    End If
                    HtmlTemplate = HtmlTemplate.Replace("[TaxAmt]", "")
                    HtmlTemplate = HtmlTemplate.Replace("Tax Amount", "")
                Else
                    ' In VAT mode, every "GST" substring left anywhere in the page is removed, not
                    ' only the label.
                    HtmlTemplate = HtmlTemplate.Replace("[GSTAmt]", "")
                    HtmlTemplate = HtmlTemplate.Replace("GST", "")
                End If

                ' In VAT mode, [TaxAmt] gets the summed sale tax held in vat.
                If (gstStatus = "V") Then
                    HtmlTemplate = HtmlTemplate.Replace("[TaxAmt]", FormatNumber(vat, decimalCount, , , TriState.False))
                    HtmlTemplate = HtmlTemplate.Replace("[GSTAmt]", "")
                    HtmlTemplate = HtmlTemplate.Replace("GST", "")
                End If

                ' The gross amount comes from the first row's BMN_GRAMT, not from the item loop.
                HtmlTemplate = HtmlTemplate.Replace("[gross]", FormatNumber(dtBilledDetails.Rows(0).Item("BMN_GRAMT").ToString(), decimalCount, , , ))

                ' [Vat] receives the summed sale tax, or 0 when that sum is zero or below.
                If CDec(GSTTotal) > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[Vat]", FormatNumber(GSTTotal, decimalCount, , , ))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Vat]", FormatNumber(0, decimalCount, , , ))
                End If

                If detTaxAmt > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[Cess]", FormatNumber(detTaxAmt, decimalCount, , , ))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[Cess]", FormatNumber(0, decimalCount, , , ))
                End If

                ''''added for copayment
                If detcoamt > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[CopaymentAnt]", FormatNumber(detcoamt, decimalCount, , , ))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount, , , ))
                End If

                'End of Copayment


                If Convert.ToDecimal(dtBilledDetails.Rows(0).Item("BMN_CREDIT").ToString()) <> 0 Then
                    ' When the bill has a credit part, the claim is the credit plus the sale tax
                    ' of scheme rows (RPC_SCHEME='Y') plus the summed cess. For example, credit
                    ' 500, scheme tax 20 and cess 5 give a claim of 525.
                    Dim schemeTaxAmount As Double = Val(dtBilledDetails.Compute("sum(BMN_SALETAX)", "RPC_SCHEME='Y'") & "")

                    ClaimedAmount = Convert.ToDecimal(dtBilledDetails.Rows(0).Item("BMN_CREDIT").ToString()) + schemeTaxAmount + (detTaxAmt)
                End If
                ' Insurer, policy and scheme names print only when there is a positive claim. A
                ' DBNull or empty name blanks its placeholder.
                If CDec(ClaimedAmount) > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[ClaimedAmount]", FormatNumber(ClaimedAmount, decimalCount, , , ))
                    Dim InsuranceName As Object = IIf(IsDBNull(dtBilledDetails.Rows(0).Item("inc_desc")), "", dtBilledDetails.Rows(0).Item("inc_desc"))
                    If (InsuranceName <> "") Then
                        If (uppercase) Then
                            HtmlTemplate = HtmlTemplate.Replace("[InsName]", StrConv(dtBilledDetails.Rows(0).Item("inc_desc").ToString(), VbStrConv.Uppercase))
                        Else
                            HtmlTemplate = HtmlTemplate.Replace("[InsName]", dtBilledDetails.Rows(0).Item("inc_desc").ToString())
                        End If
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[InsName]", "")
                    End If
                    Dim policyname As Object = IIf(IsDBNull(dtBilledDetails.Rows(0).Item("po_name")), "", dtBilledDetails.Rows(0).Item("po_name"))
                    If (policyname <> "") Then
                        If (uppercase) Then
                            HtmlTemplate = HtmlTemplate.Replace("[PolicyName]", StrConv(dtBilledDetails.Rows(0).Item("po_name").ToString(), VbStrConv.Uppercase))
                        Else
                            HtmlTemplate = HtmlTemplate.Replace("[PolicyName]", dtBilledDetails.Rows(0).Item("po_name").ToString())
                        End If
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[PolicyName]", "")
                    End If
                    Dim schemename As Object = IIf(IsDBNull(dtBilledDetails.Rows(0).Item("scc_desc")), "", dtBilledDetails.Rows(0).Item("scc_desc"))
                    If (schemename <> "") Then
                        If (uppercase) Then
                            HtmlTemplate = HtmlTemplate.Replace("[SchemeName]", StrConv(dtBilledDetails.Rows(0).Item("scc_desc").ToString(), VbStrConv.Uppercase))
                        Else
                            HtmlTemplate = HtmlTemplate.Replace("[SchemeName]", dtBilledDetails.Rows(0).Item("scc_desc").ToString())
                        End If
                    Else
                        HtmlTemplate = HtmlTemplate.Replace("[SchemeName]", "")
                    End If
                Else
                    ' With no positive claim, the claim shows 0 and all three names are blanked.
                    HtmlTemplate = HtmlTemplate.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount, , , ))
                    HtmlTemplate = HtmlTemplate.Replace("[SchemeName]", "")
                    HtmlTemplate = HtmlTemplate.Replace("[PolicyName]", "")
                    HtmlTemplate = HtmlTemplate.Replace("[InsName]", "")
                End If
                ' The counter text is the outlet description and the counter description joined by
                ' two spaces.
                HtmlTemplate = HtmlTemplate.Replace("[Counter]", dtBilledDetails.Rows(0).Item("OUC_DESC").ToString() & "  " & dtBilledDetails.Rows(0).Item("PCC_DESC").ToString())
                HtmlTemplate = HtmlTemplate.Replace("[Vat]", FormatNumber(GSTTotal, decimalCount, , , ))
                HtmlTemplate = HtmlTemplate.Replace("[Cess]", FormatNumber(detTaxAmt, decimalCount, , , ))

                ' The actual net amount is gross minus total discount, and the net amount below is
                ' gross plus sale tax minus discount. Gross 1000, tax 50 and discount 30 give 970
                ' and 1020.
                ActNetAmount = FormatNumber(System.Convert.ToDecimal(dtBilledDetails.Rows(0).Item("BMN_GRAMT").ToString()) - totalDiscount, decimalCount, , , )


                ' ActNetAmount is already formatted text; FormatNumber converts it back to a
                ' number and formats it again.
                HtmlTemplate = HtmlTemplate.Replace("[ActNet Amount]", FormatNumber(ActNetAmount, decimalCount, , , ))

                netAmountText = FormatNumber(Convert.ToDecimal(dtBilledDetails.Rows(0).Item("BMN_GRAMT").ToString()) + GSTTotal - totalDiscount, decimalCount, , , )
                renAmount = Math.Round(Convert.ToDecimal(netAmountText), decimalCount)


                HtmlTemplate = HtmlTemplate.Replace("[Net Amount]", FormatNumber(renAmount, decimalCount, , , ))

                If noninsAmount > 0 Then
                    HtmlTemplate = HtmlTemplate.Replace("[noninsamt]", FormatNumber(noninsAmount, decimalCount, , , ))
                Else
                    HtmlTemplate = HtmlTemplate.Replace("[noninsamt]", FormatNumber(0, decimalCount, , , ))
                End If

                Dim pendingAmt As Decimal = 0.0


                ' For "R" and "M" bills, the payable amount shows 0 and the settled and pending
                ' labels and placeholders are removed. For other types, pending is the final
                ' payable minus arnamount: 800 − 600 = 200.
                If (patientType = "R" Or patientType = "M") Then

                    HtmlTemplate = HtmlTemplate.Replace("[Payable Amount]", FormatNumber(0, decimalCount, , , ))
                    HtmlTemplate = HtmlTemplate.Replace("Settled Amount", "")
                    HtmlTemplate = HtmlTemplate.Replace("[Settled Amount]", "")
                    HtmlTemplate = HtmlTemplate.Replace("[]", "")

                    HtmlTemplate = HtmlTemplate.Replace("Pending Amount", "")
                    HtmlTemplate = HtmlTemplate.Replace("[Pending Amount]", "")
                    HtmlTemplate = HtmlTemplate.Replace("[]", "")
                Else

                    HtmlTemplate = HtmlTemplate.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(dtBilledDetails.Rows(0).Item("RPN_FINALPTPAYABLE").ToString()), decimalCount, , , ))
                    HtmlTemplate = HtmlTemplate.Replace("[Settled Amount]", FormatNumber(Convert.ToDecimal(dtBilledDetails.Rows(0).Item("arnamount").ToString()), decimalCount, , , ))
                    pendingAmt = Convert.ToDouble(dtBilledDetails.Rows(0).Item("RPN_FINALPTPAYABLE").ToString()) - Convert.ToDouble(dtBilledDetails.Rows(0).Item("arnamount").ToString())
                    HtmlTemplate = HtmlTemplate.Replace("[Pending Amount]", FormatNumber(pendingAmt, decimalCount, , , ))
                End If


                Dim cash As Decimal = 0.0

                ' Cash is the arnamount for "O" bills and RPN_PTPAYABLE for other types.
                ' Complimentary bills are then forced to 0. The text values are converted
                ' implicitly when assigned to the Decimal.
                If (patientType = "O") Then
                    cash = FormatNumber(Convert.ToDecimal(dtBilledDetails.Rows(0).Item("arnamount").ToString()), decimalCount, , , )
                Else
                    cash = dtBilledDetails.Rows(0).Item("RPN_PTPAYABLE").ToString()
                End If

                If (patientType = "M") Then
                    cash = 0.0
                End If

                HtmlTemplate = HtmlTemplate.Replace("[Cash]", FormatNumber(cash, decimalCount, , , ))


                ''Added for Advance amount
                HtmlTemplate = HtmlTemplate.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(dtBilledDetails.Rows(0).Item("BMN_ADVAMOUNT")), "0.00", dtBilledDetails.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount, , , ))
                ''Ended
                HtmlTemplate = HtmlTemplate.Replace("[Outlet]", Session("PHOUTLET").ToString())
                ' The print time uses a 12-hour clock with an AM/PM marker.
                HtmlTemplate = HtmlTemplate.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                HtmlTemplate = HtmlTemplate.Replace("[UserName]", Session("UserName").ToString())

                Dim claimInWords As String
                Dim cashInWords As String
                ' The cash figure, not the net amount, is written in words using the currency and
                ' coin names read at the start.
                cashInWords = _genfun.NumberToWords(cash, decimalCount, strCurrency, strCoinnotation, "")
                HtmlTemplate = HtmlTemplate.Replace("[rupees]", cashInWords)
                ' The claim is written in words only when it is positive. Otherwise the "Rupees :"
                ' and "Crupees :" labels and the claim placeholder are removed.
                If ClaimedAmount > 0 Then

                    claimInWords = _genfun.NumberToWords(ClaimedAmount, decimalCount, strCurrency, strCoinnotation, "")
                    HtmlTemplate = HtmlTemplate.Replace("[Crupees]", claimInWords)
                Else

                    HtmlTemplate = HtmlTemplate.Replace("Rupees :", "")
                    HtmlTemplate = HtmlTemplate.Replace("Crupees :", "")
                    HtmlTemplate = HtmlTemplate.Replace("[Crupees]", "")
                End If

                'Other Bill Refrence
                HtmlTemplate = HtmlTemplate.Replace("[Billother]", "")
                HtmlTemplate = HtmlTemplate.Replace("[BillOtherAmt]", "")


                'generation of pdf
                Dim objPdfGenerator As New PDFGenerator()

                objPdfGenerator.SourceHtmlString = HtmlTemplate

                ' The file name carries the time to the second. The inline disposition asks the
                ' browser to display the PDF rather than save it.
                Dim pdfFilename As String = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & pdfFilename)
                ' The generated document is written straight to the response before any error
                ' check.
                Response.Write(objPdfGenerator.GeneratePdfDocument(True))

                'checking error

                If (objPdfGenerator.ErrorString <> "") Then

                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Exception Name: " + objPdfGenerator.ErrorString, Nothing, "", "")
                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + ", Html Content: " + HtmlTemplate, Nothing, "", "")
                End If


                objPdfGenerator.DebugMode = False

                ' The count is re-read and stored plus one after output. A bill stored at 1 prints
                ' without the label and is saved as 2; its next print reads 2 and is labelled a
                ' duplicate.
                countPrint = objOPBillBLL.GetPrintCount(billslno)
                objOPBillBLL.UpdateBillForPrint(billslno, countPrint + 1)
            End If
        Catch ex As Exception

            ' Any failure is logged with the request's raw URL and swallowed, so the caller sees
            ' no exception.
            _genfun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub


End Class
