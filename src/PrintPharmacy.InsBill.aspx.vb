' Renders one pharmacy insurance bill as a PDF and streams it inline to the browser. PrintInsBill
' reads an HTML template from disk and fills its bracketed placeholders from the bill detail rows
' the pharmacy business layer returns for a bill serial number. It builds an item table whose
' columns depend on copayment and the configured tax mode, and adds up line and bill totals.
' Hospital, pharmacy and user values come from session state and the pharmacy parameter table.
' After writing the PDF it raises the bill's stored print count, which the same method reads to
' decide the "Duplicate Bill" stamp. Any exception is logged and swallowed.
Imports System.IO
Imports System.Data
Imports System.Math
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.String
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Web.Configuration
Imports Reuse

Imports System.Security.AccessControl
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.PdfGenerator

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the bill for billslno in a fixed order: template load, header placeholders, item
    ''' table, totals and amounts in words, PDF output, then the print-count update. If the bill
    ''' detail query returns no rows, nothing is written to the response and the print count is not
    ''' touched.
    ''' </summary>
    Private Sub PrintInsBill(ByVal billslno As String)
        Dim dtcurrency As DataTable
        Dim dtlicno As New DataTable
        Dim HTMLtext As String = ""
        Dim Streamstatic As StreamReader
        Dim dtSettings As New DataTable
        Dim transCode As String = ""
        Dim dtreqDetl As New DataTable
        Dim flagBill As Boolean = False
        Dim totaltaxamt As Double = 0
        Dim strCurrency As String = ""
        Dim strcoin As String = ""
        Dim intPrintCounts As Integer
        Dim _pharma_bll As New PharmacyBLL

        Dim gstStatus As String = ""
        ' Despite its name, this builder holds the whole item table markup, header and rows, which
        ' replaces the [item List] token.
        Dim strTotalAmount As New StringBuilder

        Dim decTottaxamt As Double = 0
        Dim decTotCessamt As Decimal = 0.0
        Dim decTotDisamt As Decimal = 0.0
        Dim decTotCreditamt As Decimal = 0.0
        Dim decTotCopayamt As Decimal = 0.0
        Dim decNoninsuamount As Decimal
        Dim decTotNet As Decimal = 0.0
        Dim decClaimedAmt As Double
        ' Set to 1 when the bill-level copayment total is positive, so header and every body row
        ' add the Copay column together and the columns stay aligned.
        Dim copayexists As Integer = 0
        Dim rowIndex As Integer = 0
        Dim strMRPper As String
        Dim loosemrp As String
        Dim tot_amt As Decimal
        Dim strPay As String
        Dim decNetItemAmt As Decimal

        strTotalAmount.Append("")

        Try
            ' Currency name and coin notation are used only by the amount-in-words conversion. If
            ' no currency row exists they stay empty strings.
            dtcurrency = (New OPBillBLL()).GetCurrencyAsDt()
            If dtcurrency.Rows.Count > 0 Then
                strCurrency = dtcurrency.Rows(0).Item("CURRANCY") & ""
                strcoin = dtcurrency.Rows(0).Item("COINNOTATION") & ""
            End If

            spTitle.InnerText = ""

            ' The template lives in the Html folder under the application root. A missing file
            ' makes OpenText throw, which the outer Catch logs, so no PDF is produced.
            Dim basedir As String = Server.MapPath("~") & "\Html\"
            Dim fl As New FileInfo(basedir & "PharmacyInsBill.htm")
            Streamstatic = fl.OpenText()
            ' The template text is HTML-decoded before any replacement, so entity-encoded
            ' characters in the file become literal characters before tokens such as [Bill No] are
            ' searched for.
            HTMLtext = Server.HtmlDecode(Streamstatic.ReadToEnd())
            Streamstatic.Close()

            _genfun.HospitalInformation(HTMLtext, "")
            ' now replace all the neccessary values
            dtreqDetl = _pharma_bll.PB_BilledDetails(billslno, False, False, "")
            Dim dtparam As New DataTable
            dtparam = _pharma_bll.GetParamDetails(Session("HoCode").ToString(), Session("PHCode").ToString())
            If dtparam.Rows.Count > 0 Then
                ' MHC_GST selects the tax columns later: "V" gives one Tax%/Tax Amount pair, "Y"
                ' gives separate CGST and SGST columns, and any other value gives no tax columns.
                gstStatus = IIf(IsDBNull(dtparam.Rows(0).Item("MHC_GST")) = True, "", dtparam.Rows(0).Item("MHC_GST"))
                ' When phc_insseparatebillprint is "Y", each printed line amount leaves out the
                ' item discount. A null value or a missing parameter row keeps flagBill False.
                Dim chkbill As Object = IIf(IsDBNull(dtparam.Rows(0).Item("phc_insseparatebillprint")) = True, "N", dtparam.Rows(0).Item("phc_insseparatebillprint"))
                If chkbill = "Y" Then
                    flagBill = True
                Else
                    flagBill = False
                End If
            Else
                gstStatus = ""
            End If


            ' The drug licence lookup prefers the PHCode session value and falls back to
            ' CAPHOuCode. If neither lookup runs, dtlicno stays empty and [Drug Lic No] is left in
            ' the template.
            If Session("PHCode") <> Nothing Then
                dtlicno = _pharma_bll.GetDrugLICNo(Session("PHCode").ToString())
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtlicno = _pharma_bll.GetDrugLICNo(Session("CAPHOuCode").ToString())
            End If

            If dtreqDetl.Rows.Count > 0 Then

                HTMLtext = HTMLtext.Replace("[Mh_Code]", Session("HoCode").ToString())

                transCode = dtreqDetl.Rows(0).Item("BMC_CACR")
                If dtlicno.Rows.Count > 0 Then
                    HTMLtext = HTMLtext.Replace("[Drug Lic No]", dtlicno.Rows(0).Item("PHD_DLDATE").ToString())
                End If


                HTMLtext = HTMLtext.Replace("[Patient Id]", dtreqDetl.Rows(0).Item("PT_NO").ToString())
                ' Dots are stripped from the alias and ". " is added back, then the whole name is
                ' proper-cased. For example, alias "MRS." with name "A B" prints as "Mrs. A B".
                HTMLtext = HTMLtext.Replace("[PatientName]", StrConv(dtreqDetl.Rows(0).Item("SAC_ALIAS").ToString().Replace(".", "") + ". " + dtreqDetl.Rows(0).Item("HOC_PTNAME").ToString(), VbStrConv.ProperCase))
                Dim tockenNo As Decimal = 0
                ' A null token is treated as 0. For zero, both the "Token No:" label and the token
                ' are removed, so the printed header shows no empty token field.
                tockenNo = IIf(IsDBNull(dtreqDetl.Rows(0).Item("BMN_BILLTOCKEN")) = True, 0, dtreqDetl.Rows(0).Item("BMN_BILLTOCKEN"))
                If tockenNo = 0 Then
                    HTMLtext = HTMLtext.Replace("Token No:", "")
                    HTMLtext = HTMLtext.Replace("[Token]", "")
                Else
                    HTMLtext = HTMLtext.Replace("[Token]", dtreqDetl.Rows(0).Item("BMN_BILLTOCKEN").ToString())
                End If
                HTMLtext = HTMLtext.Replace("[Tin No]", dtreqDetl.Rows(0).Item("PHC_TINNUMBER").ToString())
                HTMLtext = HTMLtext.Replace("[Remarks]", dtreqDetl.Rows(0).Item("BMC_REMARK").ToString())
                ' The age uses the first non-zero unit in the order years, months, days. For
                ' example, year 0, month 5 prints "5 M / " plus the gender text. If all three are
                ' "0", it falls back to "0 Y".
                If dtreqDetl.Rows(0).Item("BMN_YEARAGE").ToString() <> "0" Then
                    HTMLtext = HTMLtext.Replace("[Age]", dtreqDetl.Rows(0).Item("BMN_YEARAGE").ToString() + " Y / " + GetGender((dtreqDetl.Rows(0).Item("PTC_SEX"))))
                ElseIf dtreqDetl.Rows(0).Item("BMN_YEARAGE").ToString() = "0" And dtreqDetl.Rows(0).Item("BMN_MONTHAGE").ToString() <> "0" Then
                    HTMLtext = HTMLtext.Replace("[Age]", dtreqDetl.Rows(0).Item("BMN_MONTHAGE").ToString() + " M / " + GetGender((dtreqDetl.Rows(0).Item("PTC_SEX"))))

                ElseIf dtreqDetl.Rows(0).Item("BMN_YEARAGE").ToString() = "0" And dtreqDetl.Rows(0).Item("BMN_MONTHAGE").ToString() = "0" And dtreqDetl.Rows(0).Item("BMN_DAYAGE").ToString() <> "0" Then
                    HTMLtext = HTMLtext.Replace("[Age]", dtreqDetl.Rows(0).Item("BMN_DAYAGE").ToString() + " D / " + GetGender((dtreqDetl.Rows(0).Item("PTC_SEX"))))
                Else
                    HTMLtext = HTMLtext.Replace("[Age]", dtreqDetl.Rows(0).Item("BMN_YEARAGE").ToString() + " Y / " + GetGender((dtreqDetl.Rows(0).Item("PTC_SEX"))))
                End If


                ' The two address lines are joined with a comma only when both are non-empty.
                ' Otherwise only the first line is printed, even if the first is empty and the
                ' second is not.
                If dtreqDetl.Rows(0).Item("BMC_LOADD1").ToString() <> "" And dtreqDetl.Rows(0).Item("BMC_LOADD2").ToString() <> "" Then
                    HTMLtext = HTMLtext.Replace("[Address]", dtreqDetl.Rows(0).Item("BMC_LOADD1").ToString() + "," + dtreqDetl.Rows(0).Item("BMC_LOADD2").ToString())
                Else
                    HTMLtext = HTMLtext.Replace("[Address]", dtreqDetl.Rows(0).Item("BMC_LOADD1").ToString())
                End If
                HTMLtext = HTMLtext.Replace("[Ptype]", dtreqDetl.Rows(0).Item("PTC_DESC").ToString())
                HTMLtext = HTMLtext.Replace("[email]", "")
                HTMLtext = HTMLtext.Replace("[Bill No]", dtreqDetl.Rows(0).Item("BM_NO").ToString())
                Dim iLength As Integer = dtreqDetl.Rows(0).Item("BMD_DATE").ToString().Length
                Dim strCrDate As String = dtreqDetl.Rows(0).Item("BMD_DATE").ToString()
                Dim strBillDate As String
                ' Date strings longer than 10 characters are cut to the first 16 characters plus
                ' characters 19 to 21. For a "dd/MM/yyyy hh:mm:ss tt" layout, this keeps date,
                ' hours and minutes, drops ":ss", and keeps the space and AM/PM marker. Such
                ' strings need at least 22 characters, or Substring throws into the Catch.
                If iLength > 10 Then
                    strBillDate = strCrDate.Substring(0, 16) + " " + strCrDate.Substring(19, 3)
                Else
                    strBillDate = strCrDate
                End If
                HTMLtext = HTMLtext.Replace("[Bill Date]", strBillDate)
                HTMLtext = HTMLtext.Replace("[doctor]", dtreqDetl.Rows(0).Item("DOC_NAME").ToString())
                HTMLtext = HTMLtext.Replace("[department]", dtreqDetl.Rows(0).Item("DPC_DESC").ToString())
                Dim dtUserMenuData As DataTable = New DataTable
                Dim objMenu As New MenuBLL

                Dim allowOriginalPrint As Boolean = False
                ' Reads the user's menu rights for the "PB" module. Holding the
                ' ALLOW_ORIGINAL_BILL_PRINT entry lets reprints go out without the duplicate
                ' stamp.
                dtUserMenuData = objMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")


                If dtUserMenuData.Rows.Count > 0 Then
                    Dim _UserMenuCount As Integer = dtUserMenuData.Rows.Count - 1
                    Dim Item As Integer
                    For Item = 0 To _UserMenuCount
                        If dtUserMenuData.Rows(Item).Item("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            allowOriginalPrint = True
                        End If
                    Next

                End If

                ' This is the count stored before this print. The stamp appears only when it
                ' already exceeds 1 and the user lacks the original-print right. In every other
                ' case the [DuplicateBill] token is blanked.
                intPrintCounts = _pharma_bll.GetPrintCount(billslno)
                Dim strDuplicate As String = ""

                If intPrintCounts > 1 Then
                    If allowOriginalPrint = False Then
                        HTMLtext = HTMLtext.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        HTMLtext = HTMLtext.Replace("[DuplicateBill]", "")
                    End If
                Else
                    HTMLtext = HTMLtext.Replace("[DuplicateBill]", "")
                End If

                Dim strcancel As String = ""
                ' The cancelStaus request value, read from query string, form, cookies or server
                ' variables, appends "CANCELLED" to the bill-type label when it equals "Y".
                If Request("cancelStaus") = "Y" Then
                    strcancel = "CANCELLED"
                End If

                Select Case dtreqDetl.Rows(0).Item("BMC_CACR").ToString()
                    Case "O"
                        HTMLtext = HTMLtext.Replace("[Billtype]", "OP CREDIT BILL  " + strcancel)
                    Case "C"
                        HTMLtext = HTMLtext.Replace("[Billtype]", "CASH BILL  " + strcancel)
                    Case "R"
                        HTMLtext = HTMLtext.Replace("[Billtype]", "CREDIT BILL  " + strcancel)
                    Case "M"
                        HTMLtext = HTMLtext.Replace("[Billtype]", "COMPLIMENTARY BILL  " + strcancel)
                    Case "I"
                        HTMLtext = HTMLtext.Replace("[Billtype]", "IP CREDIT BILL  " + strcancel)
                End Select

                HTMLtext = HTMLtext.Replace("[department]", dtreqDetl.Rows(0).Item("DPC_DESC").ToString())
                ' The bed number is shown only for IP bills, coded "I" or "IP" after trimming.
                ' Otherwise both the exact " Bed No :" label, leading space included, and the
                ' token are removed.
                If dtreqDetl.Rows(0).Item("BMC_IPOP").ToString().Trim() = "I" Or dtreqDetl.Rows(0).Item("BMC_IPOP").ToString().Trim() = "IP" Then
                    HTMLtext = HTMLtext.Replace("[bed]", dtreqDetl.Rows(0).Item("BDC_NO").ToString())
                Else
                    HTMLtext = HTMLtext.Replace(" Bed No :", "")
                    HTMLtext = HTMLtext.Replace("[bed]", "")
                End If

                ' String.Replace replaces every occurrence, so the [department] tokens were
                ' already filled earlier. Here a null or empty department only removes the "
                ' Department :" label.
                Dim strDepartment As Object = IIf(IsDBNull(dtreqDetl.Rows(0).Item("DPC_DESC")) = True, "", dtreqDetl.Rows(0).Item("DPC_DESC"))
                If strDepartment = "" Then
                    HTMLtext = HTMLtext.Replace(" Department :", "")
                    HTMLtext = HTMLtext.Replace("[department]", "")
                Else
                    HTMLtext = HTMLtext.Replace("[department]", dtreqDetl.Rows(0).Item("DPC_DESC").ToString())
                End If

                Dim strSourceCode As String = dtreqDetl.Rows(0).Item("SC_CODE").ToString()
                strTotalAmount.AppendLine("        <table id='tblproList' style='width:100%;'>")
                strTotalAmount.AppendLine("    <thead>")
                strTotalAmount.AppendLine("      <tr style='height:20px;' >")
                strTotalAmount.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>" + "Sl#" + "</th>")
                strTotalAmount.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>" + "Item" + "</th>")
                strTotalAmount.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>" + "Exp.Date" + "</th>")
                strTotalAmount.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>" + "App.Code" + "</th>")
                strTotalAmount.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>" + "Batch No" + "</th>")
                strTotalAmount.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + "Qty" + "</th>")
                strTotalAmount.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                ' The copay decision is taken once from the first row's bill total, not per item,
                ' so an item with zero copay still gets a Copay cell showing zero.
                If Convert.ToDouble(dtreqDetl.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                    copayexists = 1
                    strTotalAmount.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Copay</th>")
                End If
                strTotalAmount.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                If gstStatus = "V" Then
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + "Tax%" + "</th>")
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + "Tax Amount" + "</th>")
                ElseIf gstStatus = "Y" Then
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + "CGST%" + "</th>")
                    ' The CGST and SGST amount headers get a fixed width of 45px, while the other
                    ' headers size to their content.
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>" + "CGST Amt" + "</th>")
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + "SGST%" + "</th>")
                    strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:45px'>" + "SGST Amt" + "</th>")
                End If
                strTotalAmount.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>" + " Amount" + "</th>")
                strTotalAmount.AppendLine("      </tr>")
                strTotalAmount.AppendLine("     </thead>")
                strTotalAmount.AppendLine("     <tbody >")
                decNoninsuamount = 0
                decNetItemAmt = 0
                Dim dtsettingqty As New DataTable
                For Each DtRow As DataRow In dtreqDetl.Select()

                    strMRPper = "0"
                    loosemrp = "0"
                    rowIndex = rowIndex + 1
                    strTotalAmount.AppendLine("<tr>")
                    strTotalAmount.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & rowIndex & "</td>")
                    ' Angle brackets in the item description become entities, so a name such as
                    ' "<5ml>" prints literally instead of being read as markup.
                    strTotalAmount.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" + DtRow("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                    strTotalAmount.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & DtRow("ITD_EXPDATE") & "</td>")
                    strTotalAmount.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & DtRow("INS_PHdtlAPPROVALCODE") & "</td>")
                    strTotalAmount.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & DtRow("ITC_BATCHNO") & "</td>")

                    ' Quantity and loose units are joined with a dot and formatted as one number.
                    ' For example, 3 strips and 4 loose units show as "3.4" at the configured
                    ' decimals, so the part after the point is a unit count, not a fraction.
                    strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("BDN_QTY") & "." & DtRow("BDN_LOOSE"), decimalCount) + "</td>")

                    strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("detdisamt"), decimalCount) + "</td>")

                    If copayexists = 1 Then
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("detcoamt"), decimalCount) + "</td>")
                    End If
                    strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("ITN_MRP"), decimalCount) + "</td>")
                    If gstStatus = "V" Then
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf(DtRow("TXN_SALPER").ToString() <> "", DtRow("TXN_SALPER"), "0") & "</td>")
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("BMN_SALETAX"), decimalCount) + "</td>")
                    ElseIf gstStatus = "Y" Then
                        ' Tax percentages always show 2 decimals. The CGST and SGST amounts use
                        ' decimalCount and turn off digit grouping through FormatNumber's last
                        ' argument, so 1234.5 prints as "1234.50" rather than "1,234.50" when
                        ' decimalCount is 2.
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("BDN_CGSTPER"), 2) + "</td>")
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("BDN_CGSTAMT"), decimalCount, , , TriState.False) + "</td>")
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(DtRow("BDN_SGSTPER"), 2) + "</td>")
                        strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;;'>" + FormatNumber(DtRow("BDN_SGSTAMT"), decimalCount, , , TriState.False) + "</td>")
                    End If
                    ' The full-quantity price depends on the MRP type. For "N", MRP times qty. For
                    ' "B", MRP divided by pack and by strip, times qty. Otherwise, MRP divided by
                    ' strip, times qty. With MRP 120, pack 2, strip 10 and qty 3, this gives 360,
                    ' 18 and 36.
                    If DtRow("itc_mrpType") = "N" Then
                        strMRPper = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP")) * Convert.ToDouble(DtRow("BDN_QTY")), decimalCount)
                    ElseIf DtRow("itc_mrpType") = "B" Then
                        strMRPper = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP")) / Convert.ToDouble(DtRow("ITN_PACK")) / Convert.ToDouble(DtRow("ITN_STRIP")) * Convert.ToDouble(DtRow("BDN_QTY").ToString()), decimalCount)
                    Else
                        strMRPper = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP")) / Convert.ToDouble(DtRow("ITN_STRIP")) * Convert.ToDouble(DtRow("BDN_QTY").ToString()), decimalCount)
                    End If
                    ' Units per breakable item: a breakable item with a break quantity of 0 or
                    ' less uses 1, so the loose-price divisions below never divide by zero for
                    ' breakable items. Any other item takes the break quantity, converted to
                    ' Integer.
                    Dim unitsqty As Integer = 0
                    If DtRow("PBC_ITC_BREAKABLE") = "Y" And (Convert.ToDecimal(DtRow("PBN_ITN_BREAKQTY")) <= 0) Then
                        unitsqty = 1
                    Else
                        unitsqty = DtRow("PBN_ITN_BREAKQTY")
                    End If
                    ' Loose units are priced only for breakable items. The full-quantity price is
                    ' further divided by the units per item and multiplied by the loose count. For
                    ' type "N" with MRP 120, 10 units and 4 loose, this gives 120 / 10 * 4 = 48.
                    If DtRow("BDN_LOOSE") <> "0" And DtRow("PBC_ITC_BREAKABLE") = "Y" Then

                        If DtRow("itc_mrpType") = "N" Then
                            loosemrp = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP") / unitsqty) * Convert.ToDouble(DtRow("BDN_LOOSE")), decimalCount)
                        ElseIf DtRow("itc_mrpType") = "B" Then
                            loosemrp = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP")) / Convert.ToDouble(DtRow("ITN_PACK")) / Convert.ToDouble(DtRow("ITN_STRIP")) / unitsqty * Convert.ToDouble(DtRow("BDN_LOOSE").ToString()), decimalCount)
                        Else
                            loosemrp = FormatNumber(Convert.ToDouble(DtRow("ITN_MRP")) / Convert.ToDouble(DtRow("ITN_STRIP")) * Convert.ToDouble(DtRow("BDN_LOOSE").ToString()) / unitsqty, decimalCount)
                        End If
                    Else
                        loosemrp = 0
                    End If
                    tot_amt = 0
                    ' Line amount is full price plus loose price plus sale tax. The discount is
                    ' subtracted only when separate insurance bill printing is off. For example,
                    ' 36 + 0 + 2 with discount 5 prints 38 when flagBill is True and 33 otherwise.
                    If flagBill = True Then
                        tot_amt = (Convert.ToDecimal(strMRPper) + Convert.ToDecimal(loosemrp)) + Convert.ToDouble(DtRow("BMN_SALETAX"))
                    Else
                        tot_amt = ((Convert.ToDecimal(strMRPper) + Convert.ToDecimal(loosemrp)) + Convert.ToDouble(DtRow("BMN_SALETAX"))) - Convert.ToDouble(DtRow("detdisamt"))
                    End If

                    strTotalAmount.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" + FormatNumber(tot_amt, decimalCount) + "</td>")

                    decTotNet = decTotNet + (Convert.ToDecimal(strMRPper) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(DtRow("BMN_SALETAX"))) - Convert.ToDouble(DtRow("detdisamt"))


                    strTotalAmount.AppendLine("</tr>")
                    decNetItemAmt = decNetItemAmt + (Convert.ToDecimal(strMRPper) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(DtRow("BMN_SALETAX")) - Convert.ToDouble(DtRow("detdisamt")))
                    ' Bill-level tax, cess, discount and copay totals are summed from the item
                    ' rows. They feed the placeholders and the claimed and net amounts below, not
                    ' the stored bill totals.
                    decTottaxamt = decTottaxamt + Convert.ToDouble(DtRow("BMN_SALETAX"))
                    decTotCessamt = decTotCessamt + Convert.ToDouble(DtRow("BMN_CESS"))
                    decTotDisamt = decTotDisamt + Convert.ToDouble(DtRow("detdisamt"))
                    decTotCopayamt = decTotCopayamt + Convert.ToDouble(DtRow("detcoamt"))
                Next
                If transCode = "M" Then
                    decNetItemAmt = Nothing
                End If
                strTotalAmount.AppendLine("        </tbody></table>")
                HTMLtext = HTMLtext.Replace("[item List]", strTotalAmount.ToString())
                ' The non-insured amount comes from the first row and is rounded to decimalCount
                ' before the comparison with zero below.
                decNoninsuamount = FormatNumber(Convert.ToDecimal(dtreqDetl.Rows(0).Item("noninsured").ToString()), decimalCount)


                ' Non-positive totals print as a formatted zero, so [Discount], [Vat], [Cess] and
                ' [CopaymentAnt] never show a negative value.
                If Convert.ToDouble(decTotDisamt) > 0 Then
                    HTMLtext = HTMLtext.Replace("[Discount]", FormatNumber(decTotDisamt, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[Discount]", FormatNumber(0, decimalCount))
                End If

                HTMLtext = HTMLtext.Replace("[gross]", FormatNumber(dtreqDetl.Rows(0).Item("BMN_GRAMT").ToString(), decimalCount))
                If Convert.ToDecimal(decTottaxamt) > 0 Then
                    HTMLtext = HTMLtext.Replace("[Vat]", FormatNumber(decTottaxamt, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[Vat]", FormatNumber(0, decimalCount))
                End If
                If Convert.ToDecimal(decTotCessamt) > 0 Then
                    HTMLtext = HTMLtext.Replace("[Cess]", FormatNumber(decTotCessamt, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[Cess]", FormatNumber(0, decimalCount))
                End If
                If Convert.ToDecimal(decTotCopayamt) > 0 Then
                    HTMLtext = HTMLtext.Replace("[CopaymentAnt]", FormatNumber(decTotCopayamt, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))
                End If

                ' The claimed amount is the bill credit plus the summed item tax and cess. For
                ' example, credit 500, tax 30 and cess 5 give 535. Insurer, policy and scheme
                ' names are printed only when this is positive. Otherwise they are blanked and the
                ' claim shows zero.
                decClaimedAmt = Convert.ToDecimal(dtreqDetl.Rows(0).Item("BMN_CREDIT").ToString()) + decTottaxamt + decTotCessamt

                If Convert.ToDecimal(decClaimedAmt) > 0 Then
                    HTMLtext = HTMLtext.Replace("[ClaimedAmount]", FormatNumber(decClaimedAmt, decimalCount))

                    Dim strinsuname As Object = IIf(IsDBNull(dtreqDetl.Rows(0).Item("inc_desc")) = True, "", dtreqDetl.Rows(0).Item("inc_desc"))
                    If strinsuname <> "" Then
                        HTMLtext = HTMLtext.Replace("[InsName]", dtreqDetl.Rows(0).Item("inc_desc").ToString())
                    Else
                        HTMLtext = HTMLtext.Replace("[InsName]", "")

                    End If
                    Dim strpolciname As Object = IIf(IsDBNull(dtreqDetl.Rows(0).Item("po_name")) = True, "", dtreqDetl.Rows(0).Item("po_name"))
                    If strpolciname <> "" Then
                        HTMLtext = HTMLtext.Replace("[PolicyName]", dtreqDetl.Rows(0).Item("po_name").ToString())
                    Else
                        HTMLtext = HTMLtext.Replace("[PolicyName]", "")

                    End If
                    Dim strschemename As Object = IIf(IsDBNull(dtreqDetl.Rows(0).Item("scc_desc")) = True, "", dtreqDetl.Rows(0).Item("scc_desc"))
                    If strschemename <> "" Then
                        HTMLtext = HTMLtext.Replace("[SchemeName]", dtreqDetl.Rows(0).Item("scc_desc").ToString())
                    Else
                        HTMLtext = HTMLtext.Replace("[SchemeName]", "")
                    End If
                Else
                    HTMLtext = HTMLtext.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                    HTMLtext = HTMLtext.Replace("[SchemeName]", "")
                    HTMLtext = HTMLtext.Replace("[PolicyName]", "")
                    HTMLtext = HTMLtext.Replace("[InsName]", "")
                End If

                HTMLtext = HTMLtext.Replace("[Vat]", FormatNumber(decTottaxamt, decimalCount))
                HTMLtext = HTMLtext.Replace("[Cess]", FormatNumber(decTotCessamt, decimalCount))


                ' Actual net is gross minus summed discount, while net is gross plus summed tax
                ' minus discount. With gross 1000, tax 50 and discount 20, these give 980 and
                ' 1030. The outer FormatNumber here has no digit count, so it uses the regional
                ' default decimals.
                Dim actnetamt As String = FormatNumber(Convert.ToDecimal(dtreqDetl.Rows(0).Item("BMN_GRAMT").ToString()) - decTotDisamt, decimalCount)
                HTMLtext = HTMLtext.Replace("[ActNet Amount]", FormatNumber(Round(Convert.ToDecimal(actnetamt), decimalCount)))


                Dim netamt As String = FormatNumber(Convert.ToDecimal(dtreqDetl.Rows(0).Item("BMN_GRAMT").ToString()) + decTottaxamt - decTotDisamt, decimalCount)
                Dim round_off_netamt As Decimal = Round(Convert.ToDecimal(netamt), decimalCount)
                HTMLtext = HTMLtext.Replace("[Net Amount]", FormatNumber(round_off_netamt, decimalCount))

                If decNoninsuamount > 0 Then
                    HTMLtext = HTMLtext.Replace("[noninsamt]", FormatNumber(decNoninsuamount, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                End If
                ' Complimentary bills (code "M") print zero payable and zero cash. All other types
                ' print RPN_PTPAYABLE for both.
                If transCode = "M" Then
                    HTMLtext = HTMLtext.Replace("[Payable Amount]", FormatNumber(0, decimalCount))
                Else
                    HTMLtext = HTMLtext.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(dtreqDetl.Rows(0).Item("RPN_PTPAYABLE").ToString()), decimalCount))
                End If

                Dim decPTPayableCash As Decimal = 0
                If transCode = "O" Then
                    decPTPayableCash = Convert.ToDecimal(dtreqDetl.Rows(0).Item("RPN_PTPAYABLE").ToString())
                Else
                    decPTPayableCash = dtreqDetl.Rows(0).Item("RPN_PTPAYABLE").ToString()
                End If
                If transCode = "M" Then decPTPayableCash = 0
                HTMLtext = HTMLtext.Replace("[Cash]", FormatNumber(decPTPayableCash, decimalCount))
                HTMLtext = HTMLtext.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(dtreqDetl.Rows(0).Item("BMN_ADVAMOUNT")) = True, "0.00", dtreqDetl.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount))
                HTMLtext = HTMLtext.Replace("[Outlet]", Session("PHOUTLET").ToString())
                HTMLtext = HTMLtext.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                HTMLtext = HTMLtext.Replace("[UserName]", Session("UserName").ToString())
                ' Amount in words for the patient's cash payable, using the currency and coin
                ' names loaded at the start.
                strPay = _genfun.NumberToWords(decPTPayableCash, decimalCount, strCurrency, strcoin, "")
                HTMLtext = HTMLtext.Replace("[rupees]", strPay)
                ' With no positive claim, the "Rupees :" and "Crupees :" labels are removed along
                ' with the claimed-amount-in-words token.
                If decClaimedAmt > 0 Then
                    Dim strPayableInsu As String = _genfun.NumberToWords(decClaimedAmt, decimalCount, strCurrency, strcoin, "")
                    HTMLtext = HTMLtext.Replace("[Crupees]", strPayableInsu)
                Else
                    HTMLtext = HTMLtext.Replace("Rupees :", "")
                    HTMLtext = HTMLtext.Replace("Crupees :", "")
                    HTMLtext = HTMLtext.Replace("[Crupees]", "")
                End If
                ' Settled and pending amounts are never shown on this bill. Their labels, their
                ' tokens and any leftover "[]" are stripped unconditionally.
                HTMLtext = HTMLtext.Replace("Settled Amount", "")
                HTMLtext = HTMLtext.Replace("[Settled Amount]", "")
                HTMLtext = HTMLtext.Replace("[]", "")
                HTMLtext = HTMLtext.Replace("Pending Amount", "")
                HTMLtext = HTMLtext.Replace("[Pending Amount]", "")
                HTMLtext = HTMLtext.Replace("[]", "")

                Dim objPdf As New PDFGenerator()
                objPdf.SourceHtmlString = HTMLtext
                ' The inline filename is "RES_" plus the current time to the second, for example
                ' RES_ followed by day, month, two-digit year, hour, minute and second joined by
                ' underscores.
                Dim strFilepath As String = "RES_" & System.DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"

                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & strFilepath)
                Response.Write(objPdf.GeneratePdfDocument(True))

                ' A non-empty error string from the generator is logged together with the full
                ' HTML, so the exact input that failed to render can be inspected.
                If objPdf.ErrorString <> "" Then
                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & objPdf.ErrorString, Nothing, "", "")
                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Html Content: " & HTMLtext, Nothing, "", "")
                End If
                objPdf.DebugMode = False

                'updating print in BM_NO table which tells the no of times the bill is being print
                intPrintCounts = _pharma_bll.GetPrintCount(billslno)
                ' A fresh count is read and stored plus one, so each pass that reaches this point
                ' raises the count once, even when the generator reported an error string.
                _pharma_bll.UpdateBillForPrint(billslno, intPrintCounts + 1)
            End If
        Catch ex As Exception
            ' Any exception, including a missing template or a bad column conversion, is logged
            ' with the request URL and swallowed. The caller gets no error and the response may
            ' hold no PDF.
            _genfun.AddToLogFile("Method : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
