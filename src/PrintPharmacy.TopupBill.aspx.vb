' Renders a pharmacy top-up bill as a PDF and streams it inline in the HTTP response.
' PrintTopupBill loads currency and pharmacy parameters, reads an HTML template, then fills its
' bracketed placeholders. Bill-level values come from the first row of the billed-details table,
' and the item table is built from every row. The pharmacy's GST flag picks the layout: 'Y' and
' 'V' share one layout whose columns differ by that flag, and any other value uses a simpler
' layout. After the PDF is written, the stored print count is re-read and saved plus one, and
' later prints use that count to decide whether "Duplicate Bill" appears.
Imports Cylaza.Mediware.CAS.Domain.Common
Imports System.Data.SqlClient
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Web
Imports System.Web.Configuration
Imports Cylaza.Mediware.PdfGenerator

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Print Topup Bill"

    ''' <summary>
    ''' Builds the bill HTML for one bill serial number and writes it to the response as a PDF.
    ''' sMode is compared only with "TC" and "OC". It decides which per-item column is added (credit
    ''' amount or co-pay) and how the claimed amount and "Billed to Other Insurance" amount are
    ''' chosen. The method returns nothing; every outcome is either PDF bytes in the response or a
    ''' log entry.
    ''' </summary>
    Private Sub PrintTopupBill(ByVal billslno As String, ByVal sMode As String)
        Dim _PharmacyBLL As PharmacyBLL = New PharmacyBLL
        Dim dttotal As New DataTable
        Dim dtLicense As New DataTable
        Dim contentsplit As String = ""
        Dim billdetails As DataTable
        Dim billSB As New StringBuilder
        ' bd_vat, subtotal, ableamount and the other Decimal/Double accumulators are declared once
        ' for the whole method. They are summed inside whichever layout branch runs, so only one
        ' branch ever adds to them for a given call.
        Dim bd_vat As Decimal
        Dim strVat As String = ""
        Dim bd_disc As Decimal
        Dim copayment As Decimal
        Dim intCopayFlag As Integer
        Dim billOption As Boolean
        Dim nonInsAmt As Double
        Dim copayAmt As Decimal
        ' slNo is the running serial shown in the first column. It starts at zero and is
        ' incremented before each item row, so the first item prints as 1.
        Dim slNo As Integer = 0
        Dim dtExcel As New DataTable
        Dim llVatTotAmt As Double = 0.0
        Dim bd_cess As Decimal
        Dim ableamount As Decimal = 0
        Dim copay As Decimal = 0
        Dim dtparam As New DataTable
        Dim drPrev As DataRow
        Dim subtotal As Decimal
        Dim cramt As Decimal
        Dim vattotal As Decimal

        ' Currency text from the first currency row is later passed to NumberToWords. If the table
        ' is empty, strcurr and strcoin stay empty strings and the words are produced without
        ' them.
        Dim dtcurrency As New DataTable
        Dim strcurr As String = ""
        Dim strcoin As String = ""
        Try

            dtcurrency = New OPBillBLL().GetCurrencyAsDt()

            ' Only the first currency row is used; any further rows are ignored.
            If dtcurrency.Rows.Count > 0 Then
                strcurr = dtcurrency.Rows(0).Item("CURRANCY") & ""
                strcoin = dtcurrency.Rows(0).Item("COINNOTATION") & ""
            End If

            ' The pharmacy code is taken from PHCode when present, otherwise from CAPHOuCode. If
            ' neither session value exists, dtparam stays an empty table, the template is never
            ' loaded, and strVat stays empty, so the later code takes the simpler layout over an
            ' empty string.
            If Session("PHCode") <> Nothing Then
                dtparam = _PharmacyBLL.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtparam = _PharmacyBLL.GetParamDetails(Session("HoCode").ToString, Session("CAPHOuCode"))
            End If

            ' The parameter row gates three things: whether the template is read, the
            ' separate-insurance print option, and the GST flag that later selects the layout.
            If dtparam.Rows.Count > 0 Then

                ' A DBNull setting counts as "N". Only the exact value "Y" turns billOption on,
                ' and billOption controls whether a row's discount is subtracted from its
                ' displayed amount.
                Dim insSeparatetype As Object = IIf(IsDBNull(dtparam.Rows(0).Item("phc_insseparatebillprint")) = True, "N", dtparam.Rows(0).Item("phc_insseparatebillprint"))
                If insSeparatetype = "Y" Then
                    billOption = True
                Else
                    billOption = False
                End If
                ' strVat holds MHC_GST. "Y" and "V" take the first layout, and "V" additionally
                ' switches its tax columns from CGST/SGST to a single tax percent and amount. Any
                ' other value takes the second layout.
                strVat = dtparam.Rows(0).Item("MHC_GST").ToString()

                ''Build Header
                spTitle.InnerText = ""

                ' The template is read from Html\PharmacyBillNew.htm under the application root.
                ' It is HTML-decoded so that placeholders stored as entities become the literal
                ' bracketed tokens that the Replace calls below search for.
                Dim strPath As String = String.Concat(Server.MapPath("~"), "\Html\")
                Dim file As FileInfo = New FileInfo(strPath & "PharmacyBillNew.htm")
                Dim read As StreamReader = file.OpenText()
                contentsplit = Server.HtmlDecode(read.ReadToEnd())
                read.Close()
            End If

            ' HospitalInformation receives the template text before any bill data is merged into
            ' it.
            _genfun.HospitalInformation(contentsplit, "")

            ' One row is returned per billed item, and bill-level fields are repeated on each row.
            ' The code reads header values from Rows(0) and renders every row as an item line, so
            ' nothing below runs when the table is empty.
            billdetails = _PharmacyBLL.PB_BilledDetails(billslno, , False, "")
            Dim dcTotCopayment As Decimal = 0.0
            ' The drug licence lookup uses the same session fallback as the parameter lookup. With
            ' no session code, dtLicense stays empty and the [Drug Lic No] placeholder is left in
            ' the output.
            If Session("PHCode") <> Nothing Then
                dtLicense = _PharmacyBLL.GetDrugLICNo(Session("PHCode").ToString)
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtLicense = _PharmacyBLL.GetDrugLICNo(Session("CAPHOuCode").ToString)
            End If

            Dim flagUppercase As Boolean = False
            ' Uppercase mode is switched on by a marker comment inside the template itself. That
            ' lets a template opt in without a code change, and it only affects the first layout.
            If contentsplit.Contains("<!--[Uppercase=Y]-->") Then
                flagUppercase = True
            End If

            If billdetails.Rows.Count > 0 Then
                ' "Y" and "V" pharmacies use this layout. "V" shows approval code, tax percent and
                ' tax amount columns. "Y" shows a manufacturer column and splits tax into CGST and
                ' SGST.
                If strVat = "Y" Or strVat = "V" Then
                    Dim billtype As String = billdetails.Rows(0).Item("BMC_CACR")

                    contentsplit = contentsplit.Replace("[Mh_Code]", Session("HoCode").ToString)

                    ' Only the first licence row is used, and its PHD_DLDATE value fills [Drug Lic
                    ' No].
                    If dtLicense.Rows.Count > 0 Then
                        contentsplit = contentsplit.Replace("[Drug Lic No]", dtLicense.Rows(0).Item("PHD_DLDATE").ToString)
                    End If

                    ' dtparam is always non-empty here, because strVat can only be "Y" or "V" when
                    ' a parameter row was read. For "V" the GSTIN label and [GST] placeholder are
                    ' removed. For "Y" the GSTIN value fills [GST].
                    If dtparam.Rows.Count <> 0 Then
                        If strVat <> "V" Then
                            contentsplit = contentsplit.Replace("[GST]", dtparam.Rows(0).Item("MHC_GSTIN").ToString)
                        Else
                            contentsplit = contentsplit.Replace("GSTIN", "")
                            contentsplit = contentsplit.Replace("[GST]", "")
                        End If

                        contentsplit = contentsplit.Replace("[currency]", dtparam.Rows(0).Item("CURRANCY").ToString)
                        contentsplit = contentsplit.Replace("[vatregno]", dtparam.Rows(0).Item("MHC_GSTIN").ToString)
                    Else
                        ' These lines clear the VAT registration label and placeholder when no
                        ' parameter row exists.
                        contentsplit = contentsplit.Replace(" Vat Reg No:", "")
                        contentsplit = contentsplit.Replace("[vatregno]", "")

                    End If
                    contentsplit = contentsplit.Replace("[Patient Id]", billdetails.Rows(0).Item("PT_NO").ToString)

                    ' The patient name is built as the salutation alias with its dots removed,
                    ' then ". " and the name. An alias "Mr." gives "Mr. " followed by the name,
                    ' then converted to uppercase or proper case depending on the template marker.
                    If flagUppercase = True Then
                        contentsplit = contentsplit.Replace("[PatientName]", StrConv(billdetails.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & billdetails.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.Uppercase))
                    Else
                        contentsplit = contentsplit.Replace("[PatientName]", StrConv(billdetails.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & billdetails.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase))
                    End If

                    Dim Token As Decimal = 0
                    ' A DBNull token is treated as 0. A zero token clears both the label
                    ' placeholder and the value; otherwise the label "Token No" and the token
                    ' number are written.
                    Token = CDec(IIf(IsDBNull(billdetails.Rows(0).Item("BMN_BILLTOCKEN")) = True, 0, billdetails.Rows(0).Item("BMN_BILLTOCKEN")))


                    If Token = 0 Then
                        contentsplit = contentsplit.Replace("[Token No]", "")
                        contentsplit = contentsplit.Replace("[Token]", "")
                    Else
                        contentsplit = contentsplit.Replace("[Token No]", "Token No")
                        contentsplit = contentsplit.Replace("[Token]", billdetails.Rows(0).Item("BMN_BILLTOCKEN").ToString)
                    End If


                    Dim gender As String = GetGender(billdetails.Rows(0).Item("PTC_SEX"))
                    ' The second GetGender call overwrites the first result with its uppercase
                    ' form, so the age line always shows the gender in capitals in this layout.
                    gender = StrConv(GetGender(billdetails.Rows(0).Item("PTC_SEX")), VbStrConv.Uppercase)

                    contentsplit = contentsplit.Replace("[Tin No]", billdetails.Rows(0).Item("PHC_TINNUMBER").ToString)

                    ' The age unit is picked from the first non-"0" field in the order years,
                    ' months, days. For example, year "0" and month "5" gives "5 M / " plus the
                    ' gender. If all three are "0", the year value is printed as "0 Y".
                    If billdetails.Rows(0).Item("BMN_YEARAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    ElseIf billdetails.Rows(0).Item("BMN_YEARAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_MONTHAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_MONTHAGE").ToString & " M / " & gender)
                    ElseIf billdetails.Rows(0).Item("BMN_YEARAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_MONTHAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_DAYAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_DAYAGE").ToString & " D / " & gender)
                    Else
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    End If

                    If flagUppercase = True Then
                        ' Two address lines are joined with a comma only when both are non-empty;
                        ' otherwise only the first line is printed. In uppercase mode the
                        ' single-line case is converted with ProperCase.
                        If billdetails.Rows(0).Item("BMC_LOADD1").ToString <> "" And billdetails.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                            contentsplit = contentsplit.Replace("[Address]", StrConv(billdetails.Rows(0).Item("BMC_LOADD1").ToString & "," & billdetails.Rows(0).Item("BMC_LOADD2").ToString, VbStrConv.Uppercase))
                        Else
                            contentsplit = contentsplit.Replace("[Address]", StrConv(billdetails.Rows(0).Item("BMC_LOADD1").ToString, VbStrConv.ProperCase))
                        End If
                    Else
                        If billdetails.Rows(0).Item("BMC_LOADD1").ToString <> "" And billdetails.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                            contentsplit = contentsplit.Replace("[Address]", billdetails.Rows(0).Item("BMC_LOADD1").ToString & "," & billdetails.Rows(0).Item("BMC_LOADD2").ToString)
                        Else
                            contentsplit = contentsplit.Replace("[Address]", billdetails.Rows(0).Item("BMC_LOADD1").ToString)
                        End If
                    End If

                    If flagUppercase = True Then
                        contentsplit = contentsplit.Replace("[Ptype]", StrConv(billdetails.Rows(0).Item("PTC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        contentsplit = contentsplit.Replace("[Ptype]", billdetails.Rows(0).Item("PTC_DESC").ToString)
                    End If

                    contentsplit = contentsplit.Replace("[email]", "")

                    contentsplit = contentsplit.Replace("[Bill No]", billdetails.Rows(0).Item("BM_NO").ToString)

                    Dim iCount As Integer
                    Dim strDate As String
                    Dim vBillDate As String
                    ' When the date text is longer than ten characters, characters 0–15 are kept,
                    ' then a space, then the three characters starting at index 19. A string
                    ' taking that path therefore needs at least 22 characters. Ten characters or
                    ' fewer are printed unchanged.
                    iCount = billdetails.Rows(0).Item("BMD_DATE").ToString.Length()
                    vBillDate = billdetails.Rows(0).Item("BMD_DATE").ToString
                    If iCount > 10 Then
                        strDate = vBillDate.Substring(0, 16) & " " & vBillDate.Substring(19, 3)
                    Else
                        strDate = vBillDate
                    End If

                    contentsplit = contentsplit.Replace("[Bill Date]", strDate)

                    If flagUppercase = True Then
                        contentsplit = contentsplit.Replace("[doctor]", StrConv(billdetails.Rows(0).Item("DOC_NAME").ToString, VbStrConv.Uppercase))
                        contentsplit = contentsplit.Replace("[department]", StrConv(billdetails.Rows(0).Item("DPC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        contentsplit = contentsplit.Replace("[doctor]", billdetails.Rows(0).Item("DOC_NAME").ToString)
                        contentsplit = contentsplit.Replace("[department]", billdetails.Rows(0).Item("DPC_DESC").ToString)
                    End If

                    Dim objPharBll As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
                    Dim dtUser As DataTable
                    Dim _MenuBLL As New Cylaza.Mediware.CAS.Domain.MenuBLL
                    Dim allowOriginalPrint As Boolean = False

                    ' The user's menu rows are scanned for the ALLOW_ORIGINAL_BILL_PRINT entry. If
                    ' any row matches, the duplicate marking below is suppressed for that user.
                    dtUser = _MenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                    If dtUser.Rows.Count > 0 Then
                        For i As Integer = 0 To dtUser.Rows.Count - 1
                            If dtUser.Rows(i).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                                allowOriginalPrint = True
                            End If
                        Next
                    End If

                    Dim printCount As Integer = 0
                    ' The count is read before rendering to choose the watermark text. With a
                    ' count of 2 or more and no original-print right, "Duplicate Bill" is written;
                    ' counts of 0 or 1 always leave the marker empty.
                    printCount = objPharBll.GetPrintCount(billslno)

                    If printCount > 1 Then
                        If allowOriginalPrint = False Then
                            contentsplit = contentsplit.Replace("[DuplicateBill]", "Duplicate Bill")
                        Else
                            contentsplit = contentsplit.Replace("[DuplicateBill]", "")
                        End If
                    Else
                        contentsplit = contentsplit.Replace("[DuplicateBill]", "")
                    End If
                    Dim strcancel As String = ""
                    ' A request value cancelStaus of "Y" appends "CANCELLED" after the bill-type
                    ' caption.
                    If Request("cancelStaus") = "Y" Then

                        strcancel = "CANCELLED"

                    End If


                    If billdetails.Rows(0).Item("BMC_CACR").ToString = "O" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "OP CREDIT BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "C" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "CASH BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "R" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "CREDIT BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "M" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "COMPLIMENTARY BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "I" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "IP CREDIT BILL  " & strcancel)
                    End If

                    ' Only R-type bills look up a customer through GetTopupDetailPrint, and the
                    ' name is shown after " - ". Other types get a single space, and an R bill
                    ' with no customer row gets an empty string.
                    If billdetails.Rows(0).Item("BMC_CACR").ToString = "R" Then
                        Dim dtcustomer As New DataTable
                        dtcustomer = _PharmacyBLL.GetTopupDetailPrint(billslno, sMode)

                        If dtcustomer.Rows.Count > 0 Then
                            If flagUppercase = True Then
                                contentsplit = contentsplit.Replace("[Cusname]", " - " & StrConv(dtcustomer.Rows(0).Item("CUC_NAME").ToString, VbStrConv.Uppercase))
                            Else
                                contentsplit = contentsplit.Replace("[Cusname]", " - " & dtcustomer.Rows(0).Item("CUC_NAME").ToString)
                            End If
                        Else
                            contentsplit = contentsplit.Replace("[Cusname]", "")
                        End If

                    Else
                        contentsplit = contentsplit.Replace("[Cusname]", " ")
                    End If

                    ' The bed number is shown only when BMC_IPOP trims to "I" or "IP". Otherwise
                    ' the " Bed No :" label text is removed along with the placeholder.
                    If billdetails.Rows(0).Item("BMC_IPOP").ToString.Trim = "I" Or billdetails.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP" Then
                        contentsplit = contentsplit.Replace("[bed]", billdetails.Rows(0).Item("BDC_NO").ToString)
                    Else
                        contentsplit = contentsplit.Replace(" Bed No :", "")
                        contentsplit = contentsplit.Replace("[bed]", "")

                    End If

                    ' [department] was already filled above. When the department is DBNull or
                    ' empty, this step removes the " Department :" label so no dangling caption
                    ' remains.
                    Dim department As Object = IIf(IsDBNull(billdetails.Rows(0).Item("DPC_DESC")), "", billdetails.Rows(0).Item("DPC_DESC"))

                    If department = "" Then

                        contentsplit = contentsplit.Replace(" Department :", "")
                        contentsplit = contentsplit.Replace("[department]", "")

                    End If

                    'SCREEN CTRL SHOP MEDICINE, - REPLACE HEADER, REMOVE MRP DETAILS
                    Dim sCode As String = billdetails.Rows(0).Item("SC_CODE").ToString

                    ' The item table header is assembled conditionally. The columns depend on
                    ' strVat (manufacturer, approval code, tax layout), on whether the bill has
                    ' any co-payment, and on sMode in the "V" case. The row loop below appends
                    ' cells under the same conditions in the same order.
                    billSB.AppendLine("<table id='tblproList' cellspacing='0' cellpadding='2' style='width:100%;'>")
                    billSB.AppendLine("<thead>")
                    billSB.AppendLine("      <tr style='height:20px;' >") '21%
                    If strVat = "V" Then
                        billSB.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>Sl#</th>") '2%
                    Else
                        billSB.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>Sl#</th>") '2%
                    End If

                    If strVat <> "V" Then
                        billSB.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>Manf.</th>") '10%
                    End If

                    billSB.AppendLine("        <th  align='left' style='width:20%;padding-top: .5em; padding-bottom: .5em;'>Description</th>") '30%
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;width:50px'>HSN Code</th>") '5%
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;width:50px'>Batch No</th>") '9%
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;width:65px'>Exp.Date</th>") '8% 80%
                    If strVat = "V" Then
                        billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>App.Code</th>") '10%
                    End If
                    billSB.AppendLine("        <th align='center' style='padding-top: .5em; padding-bottom: .5em;width:25px'>Qty</th>") '5%
                    billSB.AppendLine("        <th align='center' style='padding-top: .5em; padding-bottom: .5em;width:35px'>L.Qty</th>") '5%
                    billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;width:50px'>Rate</th>") '7%
                    billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;width:40px'>Disc.</th>")

                    ' intCopayFlag is set once from the bill-level total co-payment. It then
                    ' controls the Copay header here and the per-row and total Copay cells.
                    If CDbl(billdetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                        intCopayFlag = 1
                        billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Copay</th>") '8%
                    End If

                    ' For "V" bills, TC adds a Credit column filled from cramt, and OC adds a
                    ' Co-pay/Deduct column filled from detcoamt. Any other sMode adds neither.
                    If strVat = "V" Then
                        If sMode = "TC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Credit</th>")  '//(Copay+Deductible)
                        ElseIf sMode = "OC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Co-pay/Deduct</th>")  '//(Copay+Deductible)
                        End If
                    End If

                    If strVat = "V" Then
                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:60px'>Taxable Amount</th>") '6%
                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")  '5%
                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")  '5%

                    Else

                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:60px'>Taxable Amount</th>") '6%

                    End If

                    If strVat <> "V" Then

                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>CGST%</th>")  '5%
                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:40px'>CGST Amt</th>") '5%
                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>SGST%</th>") '6%

                        billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;width:40px'>SGST Amt</th>") '6%

                    End If

                    billSB.AppendLine("      </tr>")
                    billSB.AppendLine("     </thead>")
                    billSB.AppendLine("     <tbody >")

                    ' These totals are reset before the row loop. bd_disc, copayAmt, llVatTotAmt,
                    ' bd_cess and vattotal are not reset here and rely on their initial zero
                    ' values.
                    bd_vat = 0
                    subtotal = 0
                    cramt = 0
                    ableamount = 0
                    Dim insgstamt As Double = 0
                    Dim insgstcgts As Double = 0

                    Dim total As Double = 0

                    dtExcel = New DataTable
                    ' Select with no filter returns every row of the table, so each billed item
                    ' becomes one table row.
                    For Each drPrev In billdetails.Select
                        Dim loosemrp As String = "0"
                        Dim qtymrp As String = "0"
                        slNo += 1
                        billSB.AppendLine("<tr>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slNo & "</td>")
                        If (strVat <> "V") Then
                            ' The manufacturer alias has "&" padded with spaces, and the
                            ' description has "<" and ">" escaped. This keeps those characters
                            ' from being read as markup when the HTML goes to the PDF generator.
                            billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("MFC_ALIAS").ToString.Replace("&", " & ") & "</td>")

                        End If

                        billSB.AppendLine("<td style='width:20%;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITC_HSNCODE") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITC_BATCHNO") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITD_EXPDATE") & "</td>") '7%
                        If strVat = "V" Then
                            billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("INS_PHdtlAPPROVALCODE") & "</td>") '10%
                        End If


                        ' Quantity and loose quantity are formatted with zero decimals. Price,
                        ' discount and tax values use decimalCount digits.
                        billSB.AppendLine("<td style='text-align:center;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("BDN_QTY"), 0) & "</td>") '5%
                        billSB.AppendLine("<td style='text-align:center;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("BDN_LOOSE"), 0) & "</td>") '5%
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("ITN_MRP"), decimalCount) & "</td>") '7%
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("detdisamt"), decimalCount) & "</td>") '8%

                        If intCopayFlag = 1 Then
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("detcoamt"), decimalCount) & "</td>") '7%
                        End If

                        ' This cell is written as a th element rather than td, matching the header
                        ' cell added for the same sMode.
                        If strVat = "V" Then
                            If sMode = "TC" Then
                                billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(drPrev.Item("cramt"), decimalCount) & "</th>")
                            ElseIf sMode = "OC" Then
                                billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(drPrev.Item("detcoamt"), decimalCount) & "</th>")
                            End If

                        End If

                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("TAXABLEAMT"), decimalCount) & "</td>")

                        If strVat = "V" Then
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("TXN_SALPER"), decimalCount) & "</td>")
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("bmn_saletax"), decimalCount) & "</td>")
                        End If

                        If strVat <> "V" Then

                            ' GST split as per screen
                            Dim totpercentage As Decimal = 0
                            Dim sgstpercent As Decimal = 0
                            Dim cgstpercent As Decimal = 0

                            ' Each GST share is shown as a percentage of the total tax rate, not
                            ' as its own rate. With TXN_SALPER 12 and BDN_SGSTPER 6, sgstpercent
                            ' becomes 6 / 12 × 100 = 50.00. A zero total rate forces both shares
                            ' to 0, so there is no division by zero.
                            totpercentage = CDec(drPrev.Item("TXN_SALPER"))
                            sgstpercent = CDec(drPrev.Item("BDN_SGSTPER"))
                            cgstpercent = CDec(drPrev.Item("BDN_CGSTPER"))

                            If totpercentage > 0 Then
                                sgstpercent = (sgstpercent / totpercentage) * 100
                                cgstpercent = (cgstpercent / totpercentage) * 100
                            Else

                                sgstpercent = 0
                                cgstpercent = 0

                            End If

                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(cgstpercent, 2) & "</td>")
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("BDN_CGSTAMT"), decimalCount) & "</td>")

                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(sgstpercent, 2) & "</td>")
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;;'>" & FormatNumber(drPrev.Item("BDN_SGSTAMT"), decimalCount) & "</td>")


                        End If


                        ' The value of the whole units depends on the MRP type. For "N": MRP 10 ×
                        ' qty 3 = 30. For "B", MRP is divided by pack and strip first: 100 / 10 /
                        ' 10 × qty 5 = 5. For any other type, MRP is divided by strip: 60 / 10 ×
                        ' qty 4 = 24.
                        If drPrev.Item("itc_mrpType") = "N" Then
                            qtymrp = FormatNumber(drPrev.Item("ITN_MRP") * drPrev.Item("BDN_QTY"), decimalCount)
                        ElseIf drPrev.Item("itc_mrpType") = "B" Then
                            qtymrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_PACK") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_QTY").ToString, decimalCount)
                        Else
                            qtymrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_QTY").ToString, decimalCount)
                        End If

                        Dim breakqty As Integer = 0
                        ' A breakable item with a break quantity of zero or less uses 1, so the
                        ' loose-unit divisions below never divide by zero. Otherwise the stored
                        ' break quantity is used as is.
                        If drPrev.Item("PBC_ITC_BREAKABLE") = "Y" And drPrev.Item("PBN_ITN_BREAKQTY") <= 0 Then
                            breakqty = 1
                        Else
                            breakqty = drPrev.Item("PBN_ITN_BREAKQTY")
                        End If


                        ' Loose units are priced only when the loose count is not "0" and the item
                        ' is breakable. The unit price is divided by the break quantity: type "N"
                        ' with MRP 10, break qty 2 and loose 1 gives 5. Otherwise loosemrp is 0.
                        If drPrev.Item("BDN_LOOSE") <> "0" And drPrev.Item("PBC_ITC_BREAKABLE") = "Y" Then
                            If drPrev.Item("itc_mrpType") = "N" Then
                                loosemrp = FormatNumber(drPrev.Item("ITN_MRP") / breakqty * drPrev.Item("BDN_LOOSE"), decimalCount)
                            ElseIf drPrev.Item("itc_mrpType") = "B" Then
                                loosemrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_PACK") / drPrev.Item("ITN_STRIP") / breakqty * drPrev.Item("BDN_LOOSE").ToString, decimalCount)
                            Else
                                loosemrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_LOOSE").ToString / breakqty, decimalCount)
                            End If
                        Else
                            loosemrp = 0
                        End If

                        Dim amount As Decimal = 0
                        ' With the separate insurance print option on, the row amount keeps the
                        ' discount; otherwise the discount is subtracted. ableamount and subtotal
                        ' always subtract it.
                        If billOption = True Then


                            amount = CDec(qtymrp) + CDec(loosemrp) + drPrev.Item("BMN_SALETAX")
                        Else
                            amount = CDec(qtymrp) + CDec(loosemrp) + drPrev.Item("BMN_SALETAX") - drPrev.Item("detdisamt")
                        End If
                        ' Both running totals add whole-unit value, loose-unit value and sale tax,
                        ' then subtract the row discount. For example, 24 + 5 + 2.88 − 1 adds
                        ' 30.88.
                        ableamount = ableamount + CDec(qtymrp) + CDec(loosemrp) + drPrev.Item("BMN_SALETAX") - drPrev.Item("detdisamt")
                        billSB.AppendLine("</tr>")

                        subtotal = subtotal + CDec(qtymrp) + CDec(loosemrp) + drPrev.Item("BMN_SALETAX") - drPrev.Item("detdisamt")
                        llVatTotAmt = llVatTotAmt + drPrev.Item("BMN_SALETAX")
                        bd_cess = bd_cess + drPrev.Item("BMN_CESS")
                        bd_disc = bd_disc + drPrev.Item("detdisamt")
                        copayAmt = copayAmt + drPrev.Item("detcoamt")
                        ' A DBNull credit amount is skipped in the total, so it contributes
                        ' nothing rather than raising a conversion error.
                        If Not IsDBNull(drPrev.Item("cramt")) Then
                            cramt = cramt + drPrev.Item("cramt")
                        End If
                        insgstamt = insgstamt + drPrev.Item("BDN_CGSTAMT")
                        insgstcgts = insgstcgts + drPrev.Item("BDN_SGSTAMT")
                        vattotal = vattotal + drPrev.Item("BMN_SALETAX")
                        ' copay is overwritten on every row, so after the loop it holds the
                        ' BMN_COPAYDED_CREDIT of the last row only.
                        copay = drPrev.Item("BMN_COPAYDED_CREDIT")
                        ' total sums the per-row taxable amounts. It is printed under the Taxable
                        ' Amount column of the totals row.
                        total = total + drPrev.Item("TAXABLEAMT")

                    Next
                    ' A complimentary bill ("M") has its subtotal forced to zero after the loop.
                    If billtype = "M" Then
                        subtotal = 0
                    End If

                    billSB.AppendLine("        </tbody>")

                    ' The totals row starts with placeholder cells and a bold "Total" label. It
                    ' then prints the summed discount, the co-pay and credit/co-pay totals under
                    ' the same conditions as the header, and the taxable and tax totals.
                    billSB.AppendLine("<tr>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>")
                    billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>Total</td>")
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>") '8%
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>") '8%
                    billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'></td>") '8%
                    billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(bd_disc, decimalCount) & "</td>") '7%

                    If intCopayFlag = 1 Then
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(copayAmt, decimalCount) & "</td>") '7%
                    End If


                    If strVat = "V" Then
                        If sMode = "TC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(cramt, decimalCount) & "</th>")
                        ElseIf sMode = "OC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(copayAmt, decimalCount) & "</th>")
                        End If
                    End If

                    billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(total, decimalCount) & "</td>") '7% 80%

                    ' "V" bills total the single tax amount column. Other bills print the summed
                    ' CGST and SGST amounts, each after an empty percent cell.
                    If strVat = "V" Then

                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'></td>")
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(vattotal, decimalCount) & "</td>") '6%
                    End If
                    If strVat <> "V" Then
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'></td>")  ' 5%
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(insgstamt, decimalCount) & "</td>")  ' 5%
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'></td>")  '  5%
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;font-weight:bold'>" & FormatNumber(insgstcgts, decimalCount) & "</td>") '6% 

                    End If
                    billSB.AppendLine("</tr>")
                    ' The border line row adds extra cells for the manufacturer column,
                    ' co-payment, the TC/OC column and the tax columns. These follow the same
                    ' flags that shaped the header.
                    billSB.AppendLine("<tr style='height: 1px;' class='Line'>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    If strVat <> "V" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>") '10%
                    End If
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")

                    ' intCopayFlag is set again from the same bill-level value, so its state does
                    ' not change here.
                    If CDbl(billdetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                        intCopayFlag = 1
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    End If
                    If strVat = "V" And sMode = "TC" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    ElseIf strVat = "V" And sMode = "OC" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    End If

                    If strVat = "V" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    Else
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    End If

                    If strVat <> "V" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")

                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")

                    End If
                    billSB.AppendLine("    </tr></table>")

                    ' The finished item table is inserted before the remaining placeholder and
                    ' label replacements. As a result, those later Replace calls also act on the
                    ' table's HTML.
                    contentsplit = contentsplit.Replace("[item List]", billSB.ToString)

                    Dim totalIGST As Double = 0.0

                    ' totalIGST is the sum of all CGST and SGST amounts. It fills [GSTAmt] for
                    ' non-"V" bills.
                    totalIGST = insgstamt + insgstcgts

                    ' The non-insured amount is rounded to decimalCount digits by formatting and
                    ' converting back. It is printed only when positive; otherwise a formatted
                    ' zero is written.
                    nonInsAmt = CDec(FormatNumber(CDec(billdetails.Rows(0).Item("noninsured").ToString()), decimalCount))

                    If bd_disc > 0 Then

                        contentsplit = contentsplit.Replace("[Discount]", FormatNumber(bd_disc, decimalCount))

                    Else
                        contentsplit = contentsplit.Replace("[Discount]", FormatNumber(0, decimalCount))

                    End If

                    ' Order matters here. [GSTAmt] is replaced before every remaining "GST" is
                    ' removed; removing "GST" first would turn "[GSTAmt]" into "[Amt]". For "V"
                    ' bills, every occurrence of "GST" anywhere in the document is removed.
                    If strVat <> "V" Then
                        If totalIGST <> 0 Then
                            contentsplit = contentsplit.Replace("[GSTAmt]", FormatNumber(totalIGST, decimalCount))
                        Else

                            contentsplit = contentsplit.Replace("[GSTAmt]", FormatNumber(0, decimalCount))
                        End If

                        ' Non-"V" bills drop the tax amount placeholder and every "Tax Amount"
                        ' caption, since they show CGST/SGST instead.
                        contentsplit = contentsplit.Replace("[TaxAmt]", "")
                        contentsplit = contentsplit.Replace("Tax Amount", "")
                    Else
                        contentsplit = contentsplit.Replace("[GSTAmt]", "")
                        contentsplit = contentsplit.Replace("GST", "")
                    End If


                    ' This repeats the "V" handling and fills [TaxAmt] with the summed sale tax.
                    ' The [GSTAmt] and "GST" removals find nothing left to change.
                    If strVat = "V" Then
                        contentsplit = contentsplit.Replace("[TaxAmt]", FormatNumber(vattotal, decimalCount))
                        contentsplit = contentsplit.Replace("[GSTAmt]", "")
                        contentsplit = contentsplit.Replace("GST", "")

                    End If

                    ' The gross amount is taken from the bill-level BMN_GRAMT, not computed from
                    ' the item rows.
                    contentsplit = contentsplit.Replace("[gross]", FormatNumber(billdetails.Rows(0).Item("BMN_GRAMT").ToString, decimalCount))

                    If copayAmt > 0 Then

                        contentsplit = contentsplit.Replace("[CopaymentAnt]", FormatNumber(copayAmt, decimalCount))

                    Else
                        contentsplit = contentsplit.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))

                    End If

                    contentsplit = contentsplit.Replace("[Remarks]", billdetails.Rows(0).Item("BMC_REMARK").ToString)

                    ' A DBNull customer name becomes empty. When empty, the placeholder is cleared
                    ' first and then every "Customer" caption is removed, so the removal does not
                    ' cut the placeholder into "[]".
                    Dim strcust As Object = IIf(IsDBNull(billdetails.Rows(0).Item("cuc_name")), "", billdetails.Rows(0).Item("cuc_name"))

                    If flagUppercase = True Then
                        strcust = StrConv(strcust, VbStrConv.Uppercase)
                    End If

                    If strcust <> "" Then
                        contentsplit = contentsplit.Replace("[Customer]", strcust)
                    Else
                        contentsplit = contentsplit.Replace("[Customer]", "")
                        contentsplit = contentsplit.Replace("Customer", "")
                    End If
                    Dim strcustvat As String = ""
                    ' The customer GSTIN line is handled only for "V" bills. When the GSTIN is
                    ' empty, the "Cust.Vat Reg No:" caption is removed.
                    If strVat = "V" Then

                        strcustvat = IIf(IsDBNull(billdetails.Rows(0).Item("cuc_gstin")), "", billdetails.Rows(0).Item("cuc_gstin"))

                        If strcustvat <> "" Then
                            contentsplit = contentsplit.Replace("[custvatregno]", strcustvat)
                        Else
                            contentsplit = contentsplit.Replace("[custvatregno]", "")
                            contentsplit = contentsplit.Replace("Cust.Vat Reg No:", "")
                        End If
                    End If

                    Dim incvalue As Double = 0

                    ' incvalue is credit plus credited sale tax, and only when the credit is
                    ' non-zero. For example, credit 200 and BMN_SALETAXCR1 20 give 220.
                    If CDec(billdetails.Rows(0).Item("BMN_CREDIT").ToString) <> 0 Then
                        incvalue = CDec(billdetails.Rows(0).Item("BMN_CREDIT").ToString) + CDec(billdetails.Rows(0).Item("BMN_SALETAXCR1").ToString)
                    End If

                    ' For TC, "Billed to Other Insurance" shows the credit total (220 in the
                    ' example), and incvalue is then replaced by the last row's copay. From then
                    ' on, the claimed amount and its words use copay. For OC, the other-insurance
                    ' amount is copay and incvalue keeps the credit total.
                    If sMode = "TC" Then
                        contentsplit = contentsplit.Replace("[Billother]", "Billed to Other Insurance")
                        contentsplit = contentsplit.Replace("[BillOtherAmt]", FormatNumber(incvalue, decimalCount))
                        incvalue = CDbl(copay)
                    Else
                        contentsplit = contentsplit.Replace("[Billother]", "Billed to Other Insurance")
                        contentsplit = contentsplit.Replace("[BillOtherAmt]", FormatNumber(copay, decimalCount))
                    End If
                    ' A positive claimed amount fills insurer, policy and scheme names, each
                    ' cleared when DBNull or empty. Otherwise the amount prints as zero and the
                    ' insurance and policy captions are removed from the template.
                    If CDec(incvalue) > 0 Then

                        contentsplit = contentsplit.Replace("[ClaimedAmount]", FormatNumber(incvalue, decimalCount))

                        Dim inc As Object = IIf(IsDBNull(billdetails.Rows(0).Item("inc_desc")), "", billdetails.Rows(0).Item("inc_desc"))

                        If inc <> "" Then

                            If flagUppercase = True Then
                                contentsplit = contentsplit.Replace("[InsName]", StrConv(billdetails.Rows(0).Item("inc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                contentsplit = contentsplit.Replace("[InsName]", billdetails.Rows(0).Item("inc_desc").ToString)
                            End If
                        Else
                            contentsplit = contentsplit.Replace("[InsName]", "")


                        End If
                        Dim policy As Object = IIf(IsDBNull(billdetails.Rows(0).Item("po_name")), "", billdetails.Rows(0).Item("po_name"))

                        If policy <> "" Then

                            If flagUppercase = True Then
                                contentsplit = contentsplit.Replace("[PolicyName]", StrConv(billdetails.Rows(0).Item("po_name").ToString, VbStrConv.Uppercase))
                            Else
                                contentsplit = contentsplit.Replace("[PolicyName]", billdetails.Rows(0).Item("po_name").ToString)
                            End If
                        Else
                            contentsplit = contentsplit.Replace("[PolicyName]", "")
                        End If

                        Dim scheme As Object = IIf(IsDBNull(billdetails.Rows(0).Item("scc_desc")), "", billdetails.Rows(0).Item("scc_desc"))

                        If scheme <> "" Then

                            If flagUppercase = True Then
                                contentsplit = contentsplit.Replace("[SchemeName]", StrConv(billdetails.Rows(0).Item("scc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                contentsplit = contentsplit.Replace("[SchemeName]", billdetails.Rows(0).Item("scc_desc").ToString)
                            End If
                        Else
                            contentsplit = contentsplit.Replace("[SchemeName]", "")

                        End If

                    Else
                        contentsplit = contentsplit.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                        contentsplit = contentsplit.Replace("[SchemeName]", "")
                        contentsplit = contentsplit.Replace("[PolicyName]", "")
                        contentsplit = contentsplit.Replace("[InsName]", "")
                        contentsplit = contentsplit.Replace("Insurance Com.", "")
                        contentsplit = contentsplit.Replace("[PolicyNo]", "")

                        contentsplit = contentsplit.Replace("PolicyNo.", "")
                        contentsplit = contentsplit.Replace("PolicyName", "")
                        contentsplit = contentsplit.Replace("Policy Name", "")
                        contentsplit = contentsplit.Replace("Policy No.", "")
                    End If

                    contentsplit = contentsplit.Replace("[Vat]", FormatNumber(llVatTotAmt, decimalCount))

                    Dim actnetamt As String = ""
                    ' The actual net is gross minus total discount, rounded to decimalCount
                    ' digits. For example, gross 100 and discount 5 give 95.00.
                    actnetamt = FormatNumber(CDec(billdetails.Rows(0).Item("BMN_GRAMT").ToString) - bd_disc, decimalCount)

                    contentsplit = contentsplit.Replace("[ActNet Amount]", FormatNumber(System.Math.Round(CDec(actnetamt), decimalCount), decimalCount))

                    Dim netvatamt As String = ""
                    ' The net amount adds the summed sale tax. Gross 100, tax 12 and discount 5
                    ' give 107.00, rounded again to decimalCount digits.
                    netvatamt = FormatNumber(CDec(billdetails.Rows(0).Item("BMN_GRAMT").ToString) + llVatTotAmt - bd_disc, decimalCount)
                    Dim netamt As Decimal = 0
                    netamt = CDec(netvatamt)


                    netamt = System.Math.Round(netamt, decimalCount)

                    contentsplit = contentsplit.Replace("[Net Amount]", FormatNumber(netamt, decimalCount))


                    If nonInsAmt > 0 Then
                        contentsplit = contentsplit.Replace("[noninsamt]", FormatNumber(nonInsAmt, decimalCount))
                    Else
                        contentsplit = contentsplit.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                    End If

                    ' In this layout both the payable amount and the cash amount come from
                    ' RPN_FINALPTPAYABLE.
                    contentsplit = contentsplit.Replace("[Payable Amount]", FormatNumber(CDec(billdetails.Rows(0).Item("RPN_FINALPTPAYABLE").ToString), decimalCount))

                    'SCREEN CTRL SHOP MEDICINE, - REMOVE CASH
                    Dim nCash As Decimal = 0
                    nCash = CDec(billdetails.Rows(0).Item("RPN_FINALPTPAYABLE").ToString)
                    ' A complimentary bill ("M") shows zero cash whatever the payable value is.
                    If billtype = "M" Then
                        nCash = 0
                    End If
                    contentsplit = contentsplit.Replace("[Cash]", FormatNumber(nCash, decimalCount))

                    ' A DBNull advance is formatted as zero.
                    contentsplit = contentsplit.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(billdetails.Rows(0).Item("BMN_ADVAMOUNT")), "0.00", billdetails.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount))

                    ' Without a PHOUTLET session value, the [Outlet] placeholder stays in the
                    ' output.
                    If Not IsNothing(Session("PHOUTLET")) Then
                        contentsplit = contentsplit.Replace("[Outlet]", Session("PHOUTLET").ToString)
                    End If

                    ' The print timestamp uses a 12-hour clock with an AM/PM designator. It is
                    ' taken at render time, not from the bill.
                    contentsplit = contentsplit.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                    contentsplit = contentsplit.Replace("[UserName]", billdetails.Rows(0).Item("USC_NAME").ToString)


                    ' Amount-in-words is produced only for positive cash. Zero cash, including
                    ' every complimentary bill, leaves [rupees] empty.
                    If nCash > 0 Then
                        Dim strrupees As String = ""
                        strrupees = _genfun.NumberToWords(nCash, decimalCount, strcurr, strcoin)
                        contentsplit = contentsplit.Replace("[rupees]", strrupees)
                    Else
                        contentsplit = contentsplit.Replace("[rupees]", "")
                    End If

                    ' Credit-in-words uses incvalue after the TC/OC adjustment. When incvalue is
                    ' not positive, the "Rupees :" and "Crupees :" captions and the placeholder
                    ' are removed.
                    If incvalue > 0 Then
                        Dim strrupees As String = ""
                        strrupees = _genfun.NumberToWords(incvalue, decimalCount, strcurr, strcoin)
                        contentsplit = contentsplit.Replace("[Crupees]", strrupees)
                    Else
                        contentsplit = contentsplit.Replace("Rupees :", "")
                        contentsplit = contentsplit.Replace("Crupees :", "")
                        contentsplit = contentsplit.Replace("[Crupees]", "")

                    End If
                    ' "Settled Amount" is removed before its placeholder, which leaves "[]" behind
                    ' from "[Settled Amount]". The next line clears that "[]", and the same
                    ' happens for "Pending Amount".
                    contentsplit = contentsplit.Replace("Settled Amount", "")
                    contentsplit = contentsplit.Replace("[Settled Amount]", "")
                    contentsplit = contentsplit.Replace("[]", "")

                    contentsplit = contentsplit.Replace("Pending Amount", "")
                    contentsplit = contentsplit.Replace("[Pending Amount]", "")

                    ' The counter text joins the outlet and counter descriptions with two spaces.
                    contentsplit = contentsplit.Replace("[Counter]", billdetails.Rows(0).Item("OUC_DESC").ToString & "  " & billdetails.Rows(0).Item("PCC_DESC").ToString)


                    ' Create the object and Pass the Html Content as Argument
                    Dim pdfGen As Cylaza.Mediware.PdfGenerator.PDFGenerator = New Cylaza.Mediware.PdfGenerator.PDFGenerator
                    ' The completed HTML is handed to the PDF generator. The response is marked as
                    ' PDF with an inline disposition, and the file name is built from the current
                    ' time to the second.
                    pdfGen.SourceHtmlString = contentsplit
                    Dim strFileName As String = ""
                    strFileName = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" & strFileName)
                    Response.Write(pdfGen.GeneratePdfDocument(True))
                    ' A non-empty ErrorString after generation logs both the error and the full
                    ' HTML that was passed in.
                    If pdfGen.ErrorString <> "" Then
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfGen.ErrorString)
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & contentsplit)
                    End If
                    pdfGen.DebugMode = False

                    ' The count is read again just before updating, and the stored value becomes
                    ' that count plus one. This is what makes the next print show as a duplicate
                    ' for users without the original-print right.
                    printCount = objPharBll.GetPrintCount(billslno)
                    objPharBll.UpdateBillForPrint(billslno, printCount + 1)
                Else
                    ' Bills whose GST flag is neither "Y" nor "V" use this simpler layout. It has
                    ' no uppercase handling, always has Tax%, Tax Amount and Amount columns, and
                    ' adds the TC/OC column regardless of the GST flag.
                    Dim billtype As String = billdetails.Rows(0).Item("BMC_CACR")
                    contentsplit = contentsplit.Replace("[Mh_Code]", Session("HoCode").ToString)

                    If dtLicense.Rows.Count > 0 Then
                        contentsplit = contentsplit.Replace("[Drug Lic No]", dtLicense.Rows(0).Item("PHD_DLDATE").ToString)
                    End If


                    contentsplit = contentsplit.Replace("[Patient Id]", billdetails.Rows(0).Item("PT_NO").ToString)
                    contentsplit = contentsplit.Replace("[PatientName]", StrConv(billdetails.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & billdetails.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase))


                    Dim Token As Decimal = 0
                    Token = CDec(IIf(IsDBNull(billdetails.Rows(0).Item("BMN_BILLTOCKEN")) = True, 0, billdetails.Rows(0).Item("BMN_BILLTOCKEN")))

                    ' With no token, the literal "Token No:" caption is removed together with the
                    ' value placeholder.
                    If Token = 0 Then
                        contentsplit = contentsplit.Replace("Token No:", "")
                        contentsplit = contentsplit.Replace("[Token]", "")
                    Else
                        contentsplit = contentsplit.Replace("[Token]", billdetails.Rows(0).Item("BMN_BILLTOCKEN").ToString)
                    End If


                    contentsplit = contentsplit.Replace("[Tin No]", billdetails.Rows(0).Item("PHC_TINNUMBER").ToString)

                    ' The age unit follows the same year/month/day order as above. The gender text
                    ' from GetGender is used without case conversion.
                    If billdetails.Rows(0).Item("BMN_YEARAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & GetGender(billdetails.Rows(0).Item("PTC_SEX")))
                    ElseIf billdetails.Rows(0).Item("BMN_YEARAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_MONTHAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_MONTHAGE").ToString & " M / " & GetGender(billdetails.Rows(0).Item("PTC_SEX")))
                    ElseIf billdetails.Rows(0).Item("BMN_YEARAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_MONTHAGE").ToString = "0" And billdetails.Rows(0).Item("BMN_DAYAGE").ToString <> "0" Then
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_DAYAGE").ToString & " D / " & GetGender(billdetails.Rows(0).Item("PTC_SEX")))
                    Else
                        contentsplit = contentsplit.Replace("[Age]", billdetails.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & GetGender(billdetails.Rows(0).Item("PTC_SEX")))
                    End If
                    If billdetails.Rows(0).Item("BMC_LOADD1").ToString <> "" And billdetails.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                        contentsplit = contentsplit.Replace("[Address]", billdetails.Rows(0).Item("BMC_LOADD1").ToString & "," & billdetails.Rows(0).Item("BMC_LOADD2").ToString)
                    Else
                        contentsplit = contentsplit.Replace("[Address]", billdetails.Rows(0).Item("BMC_LOADD1").ToString)
                    End If


                    contentsplit = contentsplit.Replace("[Ptype]", billdetails.Rows(0).Item("PTC_DESC").ToString)

                    contentsplit = contentsplit.Replace("[email]", "")

                    contentsplit = contentsplit.Replace("[Bill No]", billdetails.Rows(0).Item("BM_NO").ToString)

                    Dim iCount As Integer
                    Dim strDate As String
                    Dim vBillDate As String
                    iCount = billdetails.Rows(0).Item("BMD_DATE").ToString.Length()
                    vBillDate = billdetails.Rows(0).Item("BMD_DATE").ToString
                    ' The same date trimming rule applies. Text longer than ten characters keeps
                    ' characters 0–15 plus three from index 19, and shorter text is printed as is.
                    If iCount > 10 Then
                        strDate = vBillDate.Substring(0, 16) & " " & vBillDate.Substring(19, 3)
                    Else
                        strDate = vBillDate
                    End If

                    contentsplit = contentsplit.Replace("[Bill Date]", strDate)


                    contentsplit = contentsplit.Replace("[doctor]", billdetails.Rows(0).Item("DOC_NAME").ToString)
                    contentsplit = contentsplit.Replace("[department]", billdetails.Rows(0).Item("DPC_DESC").ToString)

                    Dim objPharBll As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
                    Dim dtUser As DataTable
                    Dim _MenuBLL As New Cylaza.Mediware.CAS.Domain.MenuBLL
                    Dim allowOriginalPrint As Boolean = False

                    ' Original-print rights and the duplicate marker follow the same rules as in
                    ' the first layout.
                    dtUser = _MenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                    If dtUser.Rows.Count > 0 Then
                        For i As Integer = 0 To dtUser.Rows.Count - 1
                            If dtUser.Rows(i).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                                allowOriginalPrint = True
                            End If
                        Next
                    End If

                    Dim printCount As Integer = 0
                    printCount = objPharBll.GetPrintCount(billslno)

                    If printCount > 1 Then
                        If allowOriginalPrint = False Then
                            contentsplit = contentsplit.Replace("[DuplicateBill]", "Duplicate Bill")
                        Else
                            contentsplit = contentsplit.Replace("[DuplicateBill]", "")
                        End If
                    Else
                        contentsplit = contentsplit.Replace("[DuplicateBill]", "")
                    End If
                    Dim strcancel As String = ""
                    If Request("cancelStaus") = "Y" Then

                        strcancel = "CANCELLED"

                    End If

                    ' Unlisted BMC_CACR codes leave [Billtype] in place. Unlike the first layout,
                    ' no customer name is looked up here.
                    If billdetails.Rows(0).Item("BMC_CACR").ToString = "O" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "OP CREDIT BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "C" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "CASH BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "R" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "CREDIT BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "M" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "COMPLIMENTARY BILL  " & strcancel)
                    ElseIf billdetails.Rows(0).Item("BMC_CACR").ToString = "I" Then
                        contentsplit = contentsplit.Replace("[Billtype]", "IP CREDIT BILL  " & strcancel)
                    End If


                    contentsplit = contentsplit.Replace("[department]", billdetails.Rows(0).Item("DPC_DESC").ToString)


                    contentsplit = contentsplit.Replace("[Remarks]", billdetails.Rows(0).Item("BMC_REMARK").ToString)

                    If billdetails.Rows(0).Item("BMC_IPOP").ToString.Trim = "I" Or billdetails.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP" Then
                        contentsplit = contentsplit.Replace("[bed]", billdetails.Rows(0).Item("BDC_NO").ToString)
                    Else
                        contentsplit = contentsplit.Replace(" Bed No :", "")
                        contentsplit = contentsplit.Replace("[bed]", "")

                    End If

                    ' When the department is DBNull or empty, its caption and placeholder are
                    ' removed. Otherwise the placeholder is filled, though [department] was
                    ' already replaced just above.
                    Dim department As Object = IIf(IsDBNull(billdetails.Rows(0).Item("DPC_DESC")), "", billdetails.Rows(0).Item("DPC_DESC"))

                    If department = "" Then

                        contentsplit = contentsplit.Replace(" Department :", "")
                        contentsplit = contentsplit.Replace("[department]", "")
                    Else
                        contentsplit = contentsplit.Replace("[department]", billdetails.Rows(0).Item("DPC_DESC").ToString)
                    End If
                    Dim sCode As String
                    sCode = billdetails.Rows(0).Item("SC_CODE").ToString

                    ' The header always includes App.Code, Unit Price, Tax% and Tax Amount. The
                    ' Copay and Credit/Co-pay columns depend on the bill's total co-payment and on
                    ' sMode.
                    billSB.AppendLine("<table id='tblproList' style='width:100%;'>")

                    billSB.AppendLine("    <thead>")
                    billSB.AppendLine("      <tr style='height:20px;' >")
                    billSB.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                    billSB.AppendLine("        <th  align='left' style='width:20%;padding-top: .5em; padding-bottom: .5em;'>Item</th>")
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>Exp.Date</th>")
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>App.Code</th>")
                    billSB.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;'>Batch No</th>")
                    billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Qty</th>")
                    billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                    If CDbl(billdetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then
                        intCopayFlag = 1
                        billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Copay</th>")
                    End If

                    If sMode = "TC" Then
                        billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Credit</th>")
                    ElseIf sMode = "OC" Then
                        billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>Co-pay/Deduct</th>")
                    End If
                    billSB.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                    billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")
                    billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")
                    billSB.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                    billSB.AppendLine("      </tr>")
                    billSB.AppendLine("     </thead>")
                    billSB.AppendLine("     <tbody >")

                    bd_vat = 0
                    subtotal = 0
                    dtExcel = New DataTable
                    ' The serial counter and accumulators continue from their earlier values. Only
                    ' subtotal and bd_vat are reset here.
                    For Each drPrev In billdetails.Select
                        Dim loosemrp As String = "0"
                        Dim qtymrp As String = "0"
                        slNo += 1
                        billSB.AppendLine("<tr>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & slNo & "</td>")
                        billSB.AppendLine("<td style='width:20%;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITD_EXPDATE") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("INS_PHdtlAPPROVALCODE") & "</td>")
                        billSB.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & drPrev.Item("ITC_BATCHNO") & "</td>")
                        ' Quantity and loose count are joined with a dot and formatted as one
                        ' number. Qty 3 with loose 2 becomes "3.2", shown as 3.20 when
                        ' decimalCount is 2.
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("BDN_QTY") & "." & drPrev.Item("BDN_LOOSE"), decimalCount) & "</td>")
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("detdisamt"), decimalCount) & "</td>")

                        If intCopayFlag = 1 Then
                            billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("detcoamt"), decimalCount) & "</td>")
                        End If

                        If sMode = "TC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(drPrev.Item("cramt"), decimalCount) & "</th>")
                        ElseIf sMode = "OC" Then
                            billSB.AppendLine("<th style='padding-top: 1px; padding-bottom: 2px;text-align:right'>" & FormatNumber(drPrev.Item("detcoamt"), decimalCount) & "</th>")
                        End If
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("ITN_MRP"), decimalCount) & "</td>")
                        ' The tax percent is printed unformatted, or "0" when its text is empty.
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf((drPrev.Item("TXN_SALPER").ToString <> ""), drPrev.Item("TXN_SALPER"), "0") & "</td>")
                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(drPrev.Item("BMN_SALETAX"), decimalCount) & "</td>")
                        ' Here loosemrp receives the whole-unit value and qtymrp the loose-unit
                        ' value, using the same formulas as the first layout. Because both are
                        ' added together below, the total is unaffected.
                        If drPrev.Item("itc_mrpType") = "N" Then
                            loosemrp = FormatNumber(drPrev.Item("ITN_MRP") * drPrev.Item("BDN_QTY"), decimalCount)
                        ElseIf drPrev.Item("itc_mrpType") = "B" Then
                            loosemrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_PACK") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_QTY").ToString, decimalCount)
                        Else
                            loosemrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_QTY").ToString, decimalCount)
                        End If

                        Dim breakqty As Integer = 0
                        If drPrev.Item("PBC_ITC_BREAKABLE") = "Y" And drPrev.Item("PBN_ITN_BREAKQTY") <= 0 Then
                            breakqty = 1
                        Else
                            breakqty = drPrev.Item("PBN_ITN_BREAKQTY")
                        End If

                        ' Loose pricing again requires a non-"0" loose count and a breakable item,
                        ' with the break quantity forced to at least 1. Otherwise the loose-unit
                        ' value is 0.
                        If drPrev.Item("BDN_LOOSE") <> "0" And drPrev.Item("PBC_ITC_BREAKABLE") = "Y" Then
                            If drPrev.Item("itc_mrpType") = "N" Then
                                qtymrp = FormatNumber(drPrev.Item("ITN_MRP") / breakqty * drPrev.Item("BDN_LOOSE"), decimalCount)
                            ElseIf drPrev.Item("itc_mrpType") = "B" Then
                                qtymrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_PACK") / drPrev.Item("ITN_STRIP") / breakqty * drPrev.Item("BDN_LOOSE").ToString, decimalCount)
                            Else
                                qtymrp = FormatNumber(drPrev.Item("ITN_MRP") / drPrev.Item("ITN_STRIP") * drPrev.Item("BDN_LOOSE").ToString / breakqty, decimalCount)
                            End If
                        Else
                            qtymrp = 0
                        End If
                        ' The Amount column shows whole-unit value plus loose-unit value plus sale
                        ' tax, minus the discount unless billOption is on. Values 24, 5 and 2.88
                        ' with discount 1 give 30.88, or 31.88 with the option on.
                        Dim TOTAL_AMT As Decimal = 0
                        If billOption = True Then
                            TOTAL_AMT = CDec(CDec(loosemrp) + CDec(qtymrp) + CDec(drPrev.Item("BMN_SALETAX")))
                        Else
                            TOTAL_AMT = CDec(CDec(loosemrp) + CDec(qtymrp) + CDec(drPrev.Item("BMN_SALETAX")) - CDec(drPrev.Item("detdisamt")))
                        End If

                        billSB.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(TOTAL_AMT, decimalCount) & "</td>")
                        ableamount = ableamount + CDec(CDec(loosemrp) + CDec(qtymrp) + CDec(drPrev.Item("BMN_SALETAX")) - CDec(drPrev.Item("detdisamt")))


                        billSB.AppendLine("</tr>")

                        subtotal = subtotal + CDec(CDec(loosemrp) + CDec(qtymrp) + CDec(drPrev.Item("BMN_SALETAX")) - CDec(drPrev.Item("detdisamt")))
                        llVatTotAmt = llVatTotAmt + drPrev.Item("BMN_SALETAX")

                        bd_cess = bd_cess + drPrev.Item("BMN_CESS")
                        bd_disc = bd_disc + drPrev.Item("detdisamt")
                        copayAmt = copayAmt + drPrev.Item("detcoamt")
                        ' copay again keeps only the last row's value after the loop.
                        copay = drPrev.Item("BMN_COPAYDED_CREDIT")

                    Next


                    If billtype = "M" Then
                        subtotal = 0
                    End If

                    ' The border row adds cells for co-payment and for TC/OC under the same
                    ' conditions as the header columns.
                    billSB.AppendLine("<tr style='height: 1px;' class='Line'>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    If CDbl(billdetails.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0 Then

                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    End If

                    If sMode = "TC" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    ElseIf sMode = "OC" Then
                        billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    End If

                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("<td class='tdclass tdbottomborder'></td>")
                    billSB.AppendLine("</tr>")

                    billSB.AppendLine("</tbody></table>")

                    contentsplit = contentsplit.Replace("[item List]", billSB.ToString)
                    nonInsAmt = FormatNumber(CDec(billdetails.Rows(0).Item("noninsured").ToString()), decimalCount)

                    If bd_disc > 0 Then

                        contentsplit = contentsplit.Replace("[Discount]", FormatNumber(bd_disc, decimalCount))

                    Else
                        contentsplit = contentsplit.Replace("[Discount]", FormatNumber(0, decimalCount))

                    End If
                    contentsplit = contentsplit.Replace("[gross]", FormatNumber(billdetails.Rows(0).Item("BMN_GRAMT").ToString, decimalCount))
                    ' Sale tax and cess are each printed only when positive; otherwise a formatted
                    ' zero is written.
                    If CDec(llVatTotAmt) > 0 Then
                        contentsplit = contentsplit.Replace("[Vat]", FormatNumber(llVatTotAmt, decimalCount))
                    Else
                        contentsplit = contentsplit.Replace("[Vat]", FormatNumber(0, decimalCount))
                    End If
                    If bd_cess > 0 Then
                        contentsplit = contentsplit.Replace("[Cess]", FormatNumber(bd_cess, decimalCount))
                    Else
                        contentsplit = contentsplit.Replace("[Cess]", FormatNumber(0, decimalCount))
                    End If

                    If copayAmt > 0 Then


                        contentsplit = contentsplit.Replace("[CopaymentAnt]", FormatNumber(copayAmt, decimalCount))

                    Else
                        contentsplit = contentsplit.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))
                    End If

                    Dim incvalue As Double

                    ' In this layout, incvalue always starts as credit plus summed sale tax plus
                    ' summed cess, even when the credit is zero. For example, 200 + 12 + 0 gives
                    ' 212. TC then replaces it with the last row's copay, and both modes show
                    ' copay as the other-insurance amount.
                    incvalue = CDec(billdetails.Rows(0).Item("BMN_CREDIT").ToString) + llVatTotAmt + bd_cess
                    If sMode = "TC" Then
                        contentsplit = contentsplit.Replace("[Billother]", "Billed to Other Insurance")
                        contentsplit = contentsplit.Replace("[BillOtherAmt]", FormatNumber(copay, decimalCount))
                        incvalue = CDbl(copay)
                    Else
                        contentsplit = contentsplit.Replace("[Billother]", "Billed to Other Insurance")
                        contentsplit = contentsplit.Replace("[BillOtherAmt]", FormatNumber(copay, decimalCount))

                    End If
                    ' A positive claimed amount fills insurer, policy and scheme names. None of
                    ' these captions are removed when it is not positive; only the placeholders
                    ' are cleared.
                    If CDec(incvalue) > 0 Then

                        contentsplit = contentsplit.Replace("[ClaimedAmount]", FormatNumber(incvalue, decimalCount))

                        Dim inc As Object = IIf(IsDBNull(billdetails.Rows(0).Item("inc_desc")), "", billdetails.Rows(0).Item("inc_desc"))

                        If inc <> "" Then
                            contentsplit = contentsplit.Replace("[InsName]", billdetails.Rows(0).Item("inc_desc").ToString)
                        Else
                            contentsplit = contentsplit.Replace("[InsName]", "")
                        End If
                        Dim policy As Object = IIf(IsDBNull(billdetails.Rows(0).Item("po_name")), "", billdetails.Rows(0).Item("po_name"))

                        If policy <> "" Then
                            contentsplit = contentsplit.Replace("[PolicyName]", billdetails.Rows(0).Item("po_name").ToString)
                        Else
                            contentsplit = contentsplit.Replace("[PolicyName]", "")
                        End If

                        Dim scheme As Object = IIf(IsDBNull(billdetails.Rows(0).Item("scc_desc")), "", billdetails.Rows(0).Item("scc_desc"))


                        If scheme <> "" Then
                            contentsplit = contentsplit.Replace("[SchemeName]", billdetails.Rows(0).Item("scc_desc").ToString)
                        Else
                            contentsplit = contentsplit.Replace("[SchemeName]", "")


                        End If

                    Else
                        contentsplit = contentsplit.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                        contentsplit = contentsplit.Replace("[SchemeName]", "")
                        contentsplit = contentsplit.Replace("[PolicyName]", "")
                        contentsplit = contentsplit.Replace("[InsName]", "")
                    End If

                    ' These repeat the earlier [Vat] and [Cess] fills and find no placeholder left
                    ' to replace.
                    contentsplit = contentsplit.Replace("[Vat]", FormatNumber(llVatTotAmt, decimalCount))
                    contentsplit = contentsplit.Replace("[Cess]", FormatNumber(bd_cess, decimalCount))

                    Dim actnetamt As String = ""
                    actnetamt = FormatNumber(CDec(billdetails.Rows(0).Item("BMN_GRAMT").ToString) - bd_disc, decimalCount)

                    ' A digit count of -1 makes FormatNumber use the regional default number of
                    ' decimals. The value itself has already been rounded to decimalCount digits.
                    contentsplit = contentsplit.Replace("[ActNet Amount]", FormatNumber(System.Math.Round(CDec(actnetamt), decimalCount), -1))

                    Dim netvatamt As String = ""
                    netvatamt = FormatNumber(CDec(billdetails.Rows(0).Item("BMN_GRAMT").ToString) + llVatTotAmt - bd_disc, decimalCount)
                    Dim netamt As Decimal = 0
                    netamt = CDec(netvatamt)
                    netamt = System.Math.Round(netamt, decimalCount)
                    contentsplit = contentsplit.Replace("[Net Amount]", FormatNumber(netamt, decimalCount))

                    If nonInsAmt > 0 Then
                        contentsplit = contentsplit.Replace("[noninsamt]", FormatNumber(nonInsAmt, decimalCount))
                    Else
                        contentsplit = contentsplit.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                    End If

                    ' In this layout the payable amount comes from RPN_PTPAYABLE, while the cash
                    ' amount below comes from RPN_FINALPTPAYABLE.
                    contentsplit = contentsplit.Replace("[Payable Amount]", FormatNumber(CDec(billdetails.Rows(0).Item("RPN_PTPAYABLE").ToString), decimalCount))

                    'SCREEN CTRL SHOP MEDICINE, - REMOVE CASH
                    Dim nCash As Decimal = 0
                    nCash = CDec(billdetails.Rows(0).Item("RPN_FINALPTPAYABLE").ToString)
                    If billtype = "M" Then
                        nCash = 0
                    End If
                    contentsplit = contentsplit.Replace("[Cash]", FormatNumber(nCash, decimalCount))

                    contentsplit = contentsplit.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(billdetails.Rows(0).Item("BMN_ADVAMOUNT")), "0.00", billdetails.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount))

                    If Not IsNothing(Session("PHOUTLET")) Then
                        contentsplit = contentsplit.Replace("[Outlet]", Session("PHOUTLET").ToString)
                    End If

                    contentsplit = contentsplit.Replace("[PrintDate]", Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                    contentsplit = contentsplit.Replace("[UserName]", billdetails.Rows(0).Item("USC_NAME").ToString)

                    ' Unlike the first layout, the amount in words is generated even when cash is
                    ' zero.
                    Dim strrupees As String = ""
                    strrupees = _genfun.NumberToWords(nCash, decimalCount, strcurr, strcoin)
                    contentsplit = contentsplit.Replace("[rupees]", strrupees)

                    If incvalue > 0 Then
                        Dim Creditrupees As String = ""
                        Creditrupees = _genfun.NumberToWords(CDec(incvalue), decimalCount, strcurr, strcoin)
                        contentsplit = contentsplit.Replace("[Crupees]", Creditrupees)
                    Else
                        contentsplit = contentsplit.Replace("Rupees :", "")
                        contentsplit = contentsplit.Replace("Crupees :", "")
                        contentsplit = contentsplit.Replace("[Crupees]", "")
                    End If

                    contentsplit = contentsplit.Replace("Settled Amount", "")
                    contentsplit = contentsplit.Replace("[Settled Amount]", "")
                    contentsplit = contentsplit.Replace("[]", "")

                    contentsplit = contentsplit.Replace("Pending Amount", "")
                    contentsplit = contentsplit.Replace("[Pending Amount]", "")
                    contentsplit = contentsplit.Replace("[]", "")
                    ' The [PatientDetails] placeholder is always replaced with the literal text
                    ' "none" in this layout.
                    contentsplit = contentsplit.Replace("[PatientDetails]", "none")


                    ' Create the object and Pass the Html Content as Argument
                    Dim pdfGen As Cylaza.Mediware.PdfGenerator.PDFGenerator = New Cylaza.Mediware.PdfGenerator.PDFGenerator
                    pdfGen.SourceHtmlString = contentsplit
                    Dim strFileName As String = ""
                    strFileName = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" & strFileName)
                    Response.Write(pdfGen.GeneratePdfDocument(True))
                    If pdfGen.ErrorString <> "" Then
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfGen.ErrorString)
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Html Content: " & contentsplit)
                    End If
                    pdfGen.DebugMode = False
                    ' The count is re-read and stored plus one after the PDF is written, as in the
                    ' first layout.
                    printCount = objPharBll.GetPrintCount(billslno)
                    objPharBll.UpdateBillForPrint(billslno, printCount + 1)
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged with the method name, message and the request's raw URL and
            ' is not rethrown. The caller sees no error, and the print count is not updated when
            ' the failure happens before that step.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
        End Try
    End Sub


#End Region

End Class
