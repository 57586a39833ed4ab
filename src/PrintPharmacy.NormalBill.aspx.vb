' Renders one pharmacy bill as a PDF and writes it straight to the HTTP response. It loads an HTML
' template chosen by the company GST flag, fills the template's bracketed placeholders from the
' bill rows returned by PharmacyBLL, builds the item table in a StringBuilder, and substitutes
' totals gathered while walking those rows. There are two parallel layouts: an itemised GST layout
' with CGST and SGST columns, and a simpler single-tax layout. Both hand the finished HTML to
' PDFGenerator and then raise the bill's stored print count. The count read before rendering
' decides the duplicate label, so the increment has to stay after the render.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports Cylaza.Mediware.PdfGenerator
Imports System.Reflection

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds and streams the bill for the serial number billslno. Bill-level fields are read from
    ''' the first row of the bill table, and every row becomes one item line, so each row must carry
    ''' the header columns as well. Nothing is returned. The PDF goes out through Response, and any
    ''' exception is caught at the end and logged. If the bill table comes back empty, nothing is
    ''' written and the print count is left unchanged.
    ''' </summary>
    Private Sub PrintNormalBill(ByVal billslno As String)
        Dim po As PharmacyBLL
        Dim lcsdt As New DataTable
        Dim dtlicno As New DataTable
        Dim str As String = ""
        Dim count As Integer = 0
        po = New PharmacyBLL
        Dim dt As New DataTable
        Dim sb As New Text.StringBuilder
        ' Running totals for the whole bill. They start at zero and are added to once per item
        ' row, then feed both the totals row of the item table and the summary placeholders such
        ' as [Vat], [Cess], [Discount] and [CopaymentAnt].
        Dim tot_vat As Double = 0
        Dim gross As Double = 0
        Dim billType As String = ""
        ' Decimal variables set to Nothing start at zero in VB, so these accumulators begin at 0.
        Dim adj As Decimal = Nothing
        Dim tot_Disc As Decimal = Nothing
        Dim Cess As Decimal = Nothing
        Dim Rupees As String = ""
        ' Set from the company parameter phc_insseparatebillprint. When True, a row's Amount in
        ' the simple layout leaves out that row's discount instead of subtracting it.
        Dim vatflag As Boolean = False
        ' Used as a flag, 0 or 1. The header sets it to 1 when it adds a Copay column. The row
        ' loop and the totals row check it, so each row gets the same number of cells as the
        ' header.
        Dim Copayment As Integer = Nothing
        Dim coamtper As Decimal = Nothing
        Dim gstStatus As String = ""
        Dim currency As String = ""
        Dim dtcurr As DataTable
        Dim netTax As Double
        Dim tot_amount As Decimal = Nothing
        ' The net amount (gross plus tax minus discount), rounded to decimalCount places. It fills
        ' [Net Amount].
        Dim ReceiptTotal As Decimal
        sb.Append("")
        Try
            ' Only the first currency row is used. Appending "" turns a DBNull into an empty
            ' string, so currency and Rupees are never null when they are passed to NumberToWords.
            dtcurr = New OPBillBLL().GetCurrencyAsDt
            If dtcurr.Rows.Count > 0 Then
                currency = dtcurr.Rows(0).Item("CURRANCY") & ""
                Rupees = dtcurr.Rows(0).Item("COINNOTATION") & ""
            End If
            spTitle.InnerText = ""
            Dim dtCompGST As New DataTable
            ' Session("HoCode") and Session("PHCode") must both be set here, because calling
            ' ToString on a missing session value throws. Control then jumps to the Catch and no
            ' PDF is produced.
            dtCompGST = po.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)
            If dtCompGST.Rows.Count > 0 Then
                ' A DBNull flag counts as "N", so only an explicit "Y" turns vatflag on.
                Dim vatvalue = IIf(IsDBNull(dtCompGST.Rows(0).Item("phc_insseparatebillprint")), "N", dtCompGST.Rows(0).Item("phc_insseparatebillprint"))
                If vatvalue = "Y" Then
                    vatflag = True
                Else
                    vatflag = False
                End If
                gstStatus = dtCompGST.Rows(0).Item("MHC_GST").ToString
                ' If no parameter row comes back, str stays empty and gstStatus stays empty. The
                ' simple layout then runs against an empty template.
                If dtCompGST.Rows(0).Item("MHC_GST").ToString = "Y" Then
                    ' The GST template is read whole and HTML-decoded. Entity-encoded markup in
                    ' the file becomes literal tags before any placeholder is replaced, so the
                    ' placeholders can be matched as plain text. Both templates live under the
                    ' site root in the Html folder.
                    Dim info As New FileInfo(Server.MapPath("~") & "\Html\" & "PharmacyBillNew.htm")
                    Dim reader As StreamReader = info.OpenText()
                    str = Server.HtmlDecode(reader.ReadToEnd())
                    reader.Close()
                Else
                    Dim info As New FileInfo(Server.MapPath("~") & "\Html\" & "PharmacyBill.htm")
                    Dim reader As StreamReader = info.OpenText()
                    str = Server.HtmlDecode(reader.ReadToEnd())
                    reader.Close()
                End If
            End If
            _genfun.HospitalInformation(str, "")
            ' The bill rows for this serial number. They drive every placeholder and the item loop
            ' below.
            dt = po.PB_BilledDetails(billslno, False, False, "")
            ' PHCode takes priority over CAPHOuCode. If neither is set, dtlicno stays an empty table
            ' and "[Drug Lic No]" is left in the template.
            If Session("PHCode") <> Nothing Then
                dtlicno = po.GetDrugLICNo(Session("PHCode").ToString)
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtlicno = po.GetDrugLICNo(Session("CAPHOuCode").ToString)
            End If
            Dim uppercase As Boolean = False
            ' A template can ask for uppercase text by containing this exact HTML comment. Patient
            ' name, gender, address, patient type, doctor, department, customer, insurer, policy
            ' and scheme names are then uppercased. Without the marker the patient name is put in
            ' proper case and the other fields are printed as stored.
            If str.Contains("<!--[Uppercase=Y]-->") Then
                uppercase = True
            End If
            netTax = 0
            ' The GST layout runs only when the company parameter MHC_GST is "Y". Any other value,
            ' including an empty one left over from a missing parameter row, goes to the simple
            ' layout.
            If dt.Rows.Count > 0 Then
                If gstStatus = "Y" Then
                    ' billType keeps the bill type code. Its value "M" (complimentary) later clears the
                    ' cash amount.
                    billType = dt.Rows(0)("BMC_CACR")
                    If dtlicno.Rows.Count > 0 Then
                        ' The value used for [Drug Lic No] is the PHD_DLDATE column of the first
                        ' licence row.
                        str = str.Replace("[Drug Lic No]", dtlicno.Rows(0).Item("PHD_DLDATE").ToString)
                    End If
                    str = str.Replace("[Patient Id]", dt.Rows(0).Item("PT_NO").ToString)
                    If uppercase Then
                        ' Dots are removed from the salutation, then ". " is put back between
                        ' salutation and name. A salutation of "Mr" or "Mr." therefore prints the
                        ' same way, as "Mr. " followed by the patient name.
                        str = str.Replace("[PatientName]", StrConv(dt.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & dt.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[PatientName]", StrConv(dt.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & dt.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase))
                    End If
                    Dim biltoken As Decimal = 0
                    ' A DBNull token counts as 0. A zero token clears both the label placeholder
                    ' and the value. Any other token writes the label "Token No" and the number.
                    biltoken = IIf(IsDBNull(dt.Rows(0).Item("BMN_BILLTOCKEN")), 0, dt.Rows(0).Item("BMN_BILLTOCKEN"))
                    If biltoken = 0.0 Then
                        str = str.Replace("[Token No]", "")
                        str = str.Replace("[Token]", "")
                    Else
                        str = str.Replace("[Token No]", "Token No")
                        str = str.Replace("[Token]", dt.Rows(0).Item("BMN_BILLTOCKEN").ToString)
                    End If
                    If dtCompGST.Rows.Count <> 0 Then
                        str = str.Replace("[GST]", dtCompGST.Rows(0).Item("MHC_GSTIN").ToString)
                        str = str.Replace("[currency]", dtCompGST.Rows(0).Item("CURRANCY").ToString)
                    End If
                    str = str.Replace("[Tin No]", dt.Rows(0).Item("PHC_TINNUMBER").ToString)
                    Dim gender As String = GetGender(dt.Rows(0).Item("PTC_SEX"))
                    If uppercase Then
                        gender = StrConv(gender, VbStrConv.Uppercase)
                    End If
                    ' Age is printed in the largest non-zero unit. Years are used unless they are
                    ' "0"; then months; then days. If all three are "0", it falls back to "0 Y".
                    ' For example, a year age of 0 and a month age of 5 give "5 M / " followed by
                    ' the gender.
                    If dt.Rows(0).Item("BMN_YEARAGE").ToString <> "0" Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    ElseIf ((dt.Rows(0).Item("BMN_YEARAGE").ToString = "0")) And Not (dt.Rows(0).Item("BMN_MONTHAGE").ToString = "0") Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_MONTHAGE").ToString & " M / " & gender)
                    ElseIf ((dt.Rows(0).Item("BMN_YEARAGE").ToString = "0") And dt.Rows(0).Item("BMN_MONTHAGE").ToString = "0") And Not (dt.Rows(0).Item("BMN_DAYAGE").ToString = "0") Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_DAYAGE").ToString & " D / " & gender)
                    Else
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    End If
                    If uppercase Then
                        If Not (dt.Rows(0).Item("BMC_LOADD1").ToString = "") And Not (dt.Rows(0).Item("BMC_LOADD2").ToString = "") Then
                            str = str.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString & "," & dt.Rows(0).Item("BMC_LOADD2").ToString, VbStrConv.Uppercase))
                        Else
                            str = str.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString, VbStrConv.Uppercase))
                        End If
                    Else
                        If Not (dt.Rows(0).Item("BMC_LOADD1").ToString = "") And Not (dt.Rows(0).Item("BMC_LOADD2").ToString = "") Then
                            str = str.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString & "," & dt.Rows(0).Item("BMC_LOADD2").ToString)
                        Else
                            str = str.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString)
                        End If
                    End If

                    If uppercase Then
                        str = str.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[Ptype]", dt.Rows(0).Item("PTC_DESC").ToString)
                    End If
                    str = str.Replace("[email]", "")
                    str = str.Replace("[Bill No]", dt.Rows(0).Item("BM_NO").ToString)
                    ' A date text longer than 10 characters is cut down. The first 16 characters
                    ' are kept, then a space, then the three characters starting at index 19. For
                    ' text shaped like dd/MM/yyyy hh:mm:ss tt, this keeps the date, hour and
                    ' minute, drops the seconds, and keeps the space and the AM/PM marker. The
                    ' text must be at least 22 characters long for the second Substring, or it
                    ' throws and the method ends in the Catch.
                    Dim dlen As Integer = dt.Rows(0).Item("BMD_DATE").ToString.Length
                    Dim bmddate = dt.Rows(0).Item("BMD_DATE").ToString
                    Dim billdate As String
                    If dlen > 10 Then
                        billdate = bmddate.Substring(0, 16) & " " & bmddate.Substring(19, 3)
                    Else
                        billdate = bmddate
                    End If
                    str = str.Replace("[Bill Date]", billdate)
                    If uppercase Then
                        str = str.Replace("[doctor]", StrConv(dt.Rows(0).Item("DOC_NAME").ToString, VbStrConv.Uppercase))
                        str = str.Replace("[department]", StrConv(dt.Rows(0).Item("DPC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[doctor]", dt.Rows(0).Item("DOC_NAME").ToString)
                        str = str.Replace("[department]", dt.Rows(0).Item("DPC_DESC").ToString)
                    End If
                    Dim bll As New PharmacyBLL
                    Dim dtp As New DataTable
                    Dim objMenu As New MenuBLL
                    Dim allowOriginalPrint As Boolean = False
                    ' Fetches the user's menu rights for the PB module. If any returned row has
                    ' the unique id ALLOW_ORIGINAL_BILL_PRINT, the user may reprint without the
                    ' duplicate mark.
                    dtp = objMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                    If dtp.Rows.Count > 0 Then
                        For l = 0 To dtp.Rows.Count - 1
                            If dtp.Rows(l).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                                allowOriginalPrint = True
                            End If
                        Next
                    End If
                    ' This count is read before the render and decides the label. The first render
                    ' sees a count of 1 or less and prints no mark. After the count has been
                    ' raised to 2, later prints show "Duplicate Bill" unless the user holds the
                    ' original-print right.
                    Dim prtcnt As Integer = po.GetPrintCount(billslno)
                    Dim tot_text As String = ""
                    If prtcnt > 1 Then
                        If allowOriginalPrint = False Then
                            str = str.Replace("[DuplicateBill]", "Duplicate Bill")
                        Else
                            str = str.Replace("[DuplicateBill]", "")
                        End If
                    Else
                        str = str.Replace("[DuplicateBill]", "")
                    End If
                    Dim cancelstatus As String = ""
                    ' The request key is spelled "cancelStaus". A value of "Y" appends CANCELLED
                    ' to the bill type heading.
                    If Request("cancelStaus") = "Y" Then
                        cancelstatus = "CANCELLED"
                    End If
                    Select Case dt.Rows(0).Item("BMC_CACR").ToString
                        Case "O"
                            str = str.Replace("[Billtype]", "OP CREDIT BILL  " & cancelstatus)
                        Case "C"
                            str = str.Replace("[Billtype]", "CASH BILL  " & cancelstatus)
                        Case "R"
                            str = str.Replace("[Billtype]", "CREDIT BILL  " & cancelstatus)
                        Case "M"
                            str = str.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelstatus)
                        Case "I"
                            str = str.Replace("[Billtype]", "IP CREDIT BILL  " & cancelstatus)
                    End Select
                    ' The customer name is shown, after a dash, only on "R" bills. For other types
                    ' the placeholder becomes a single space.
                    If dt.Rows(0).Item("BMC_CACR").ToString = "R" Then
                        If uppercase Then
                            str = str.Replace("[Cusname]", " -" & StrConv(dt.Rows(0).Item("CUC_NAME").ToString, VbStrConv.Uppercase))
                        Else
                            str = str.Replace("[Cusname]", " -" & dt.Rows(0).Item("CUC_NAME").ToString)
                        End If
                    Else
                        str = str.Replace("[Cusname]", " ")
                    End If
                    ' The bed number is printed only for in-patient bills, after trimming, where
                    ' the code is "I" or "IP". For other bills the literal " Bed No :" label is
                    ' removed from the template along with the placeholder.
                    If (dt.Rows(0).Item("BMC_IPOP").ToString.Trim = "I" Or dt.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP") Then
                        str = str.Replace("[bed]", dt.Rows(0).Item("BDC_NO").ToString)
                    Else
                        str = str.Replace(" Bed No :", "")
                        str = str.Replace("[bed]", "")
                    End If
                    ' A DBNull department counts as empty. An empty department removes the literal
                    ' " Department :" label from the template.
                    Dim dept As Object = IIf(IsDBNull(dt.Rows(0).Item("DPC_DESC")), "", dt.Rows(0).Item("DPC_DESC"))
                    If dept = "" Then
                        str = str.Replace(" Department :", "")
                        str = str.Replace("[department]", "")
                    End If

                    Dim deptcom As String = dt.Rows(0).Item("SC_CODE").ToString
                    ' The GST item table header. Its cells must line up one to one with the row
                    ' cells appended in the loop and with the totals row. Adding or moving a
                    ' column means changing all three places.
                    sb.AppendLine("        <table id='tblproList' style='width:100%;'>")
                    sb.AppendLine("    <thead>")
                    sb.AppendLine("      <tr style='height:20px;' >")
                    sb.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Sl#</th>")
                    sb.AppendLine("        <th align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Manf.</th>")
                    sb.AppendLine("        <th  align='left' style='width:30%;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Description</th>")
                    sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>HSN Code</th>")
                    sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Batch No</th>")
                    sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Exp.Date</th>")
                    sb.AppendLine("        <th  align='left' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>App.Code</th>")
                    sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Qty</th>")
                    sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Loose</th>")
                    sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Rate</th>")
                    sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Discount</th>")
                    If ((Convert.ToDouble(dt.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0)) Then
                        Copayment = 1
                        sb.AppendLine("        <th align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Copay</th>")
                    End If
                    sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>Taxable Amount</th>")
                    sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>CGST%</th>")
                    sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'> CGST Amt</th>")
                    sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'>SGST%</th>")
                    sb.AppendLine("        <th  align='right' style='padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'> SGST Amt</th>")
                    sb.AppendLine("      </tr>")
                    sb.AppendLine("     </thead>")
                    sb.AppendLine("     <tbody >")
                    Dim enamount As Decimal = Nothing
                    Dim totPriceMrp As Decimal = Nothing
                    Dim tottalcgstamt As Double = 0.0
                    Dim totaltaxabaleamt As Double = 0.0
                    Dim tottalsgstamt As Double = 0.0
                    Dim dtcalloose As New DataTable
                    For Each dr In dt.Select()
                        Dim pricemrp As String = "0"
                        Dim loosemrp As String = "0"
                        count = count + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & CStr(count) & "</td>")
                        ' Only two fields are escaped. In the manufacturer alias, spaces are put
                        ' around "&". In the description, "<" and ">" become entities so they do
                        ' not break the markup. Other fields are inserted as stored.
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("MFC_ALIAS").ToString.Replace("&", " & ") & "</td>")
                        sb.AppendLine("<td style='width:30%;text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("ITC_HSNCODE") & "</td>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("ITC_BATCHNO") & "</td>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("ITD_EXPDATE") & "</td>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("INS_PHdtlAPPROVALCODE") & "</td>")
                        ' Quantity and loose count are joined as the text "qty.loose" and then
                        ' formatted as a number. For example, 2 packs and 5 loose units show as
                        ' 2.5 with decimalCount places.
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("BDN_QTY") & "." & dr("BDN_LOOSE"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & dr("BDN_LOOSE") & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("ITN_MRP"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("detdisamt"), decimalCount) & "</td>")
                        If ((Copayment = 1)) Then
                            sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("detcoamt"), decimalCount) & "</td>")
                        End If
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("TAXABLEAMT"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("BDN_CGSTPER"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("BDN_CGSTAMT"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;'>" & FormatNumber(dr("BDN_SGSTPER"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;border-bottom: .5px solid rgba(39, 42, 43, 0.24);;;'>" & FormatNumber(dr("BDN_SGSTAMT"), decimalCount) & "</td>")
                        ' The line price depends on the MRP type. With "N", MRP is multiplied by
                        ' the quantity. With "B", MRP is divided by pack and strip before
                        ' multiplying, for example 600 / 5 / 10 × 4 = 48. Any other type divides
                        ' by strip only, for example 100 / 10 × 3 = 30. The result is kept as
                        ' formatted text and converted back to a number below.
                        If dr("itc_mrpType") = "N" Then
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) * Convert.ToDouble(dr("BDN_QTY")), decimalCount)
                        ElseIf dr("itc_mrpType") = "B" Then
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString), decimalCount)
                        Else
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString), decimalCount)
                        End If
                        Dim cs As Integer = 0
                        ' The break quantity is the divisor for loose units. A breakable item with
                        ' a break quantity of 0 or less uses 1, which keeps the loose-price
                        ' division from failing.
                        If dr("PBC_ITC_BREAKABLE") = "Y" And Convert.ToDecimal(dr("PBN_ITN_BREAKQTY")) <= 0 Then
                            cs = 1
                        Else
                            cs = dr("PBN_ITN_BREAKQTY")
                        End If
                        ' A loose price is computed only when the loose count is not "0" and the
                        ' item is breakable. For example, with type "N", MRP 50, break quantity 10
                        ' and 3 loose units, the loose price is 50 / 10 × 3 = 15. Otherwise the
                        ' loose price is 0.
                        If dr("BDN_LOOSE") <> "0" And dr("PBC_ITC_BREAKABLE") = "Y" Then
                            If dr("itc_mrpType") = "N" Then
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP") / cs) * Convert.ToDouble(dr("BDN_LOOSE")), decimalCount)
                            ElseIf dr("itc_mrpType") = "B" Then
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) / cs * Convert.ToDouble(dr("BDN_LOOSE").ToString), decimalCount)
                            Else
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_LOOSE").ToString) / cs, decimalCount)
                            End If
                        Else
                            loosemrp = 0
                        End If
                        Dim total As Decimal = Nothing
                        If vatflag Then
                            total = Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX"))
                        Else
                            total = Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX")) - Convert.ToDouble(dr("detdisamt"))
                        End If
                        tot_amount = tot_amount + (Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX"))) - Convert.ToDouble(dr("detdisamt"))
                        sb.AppendLine("</tr>")
                        totPriceMrp = totPriceMrp + (Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX")) - Convert.ToDouble(dr("detdisamt")))
                        ' Per-row sums for the totals row and the summary. The CGST, SGST and
                        ' taxable sums are kept only in this GST layout.
                        tot_vat = tot_vat + Convert.ToDouble(dr("BMN_SALETAX"))
                        Cess = Cess + Convert.ToDouble(dr("BMN_CESS"))
                        tot_Disc = tot_Disc + Convert.ToDouble(dr("detdisamt"))
                        coamtper = coamtper + Convert.ToDouble(dr("detcoamt"))
                        tottalcgstamt = tottalcgstamt + Convert.ToDouble(dr("BDN_CGSTAMT"))
                        tottalsgstamt = tottalsgstamt + Convert.ToDouble(dr("BDN_SGSTAMT"))
                        netTax = netTax + Convert.ToDouble(dr("BMN_SALETAX"))
                        totaltaxabaleamt = totaltaxabaleamt + Convert.ToDouble(dr("TAXABLEAMT"))
                    Next
                    If billType = "M" Then
                        totPriceMrp = Nothing
                    End If
                    sb.AppendLine("        </tbody>")
                    ' The totals row sits after the tbody but inside the table. Nine blank cells
                    ' and the "Total" cell line the discount sum up under the Discount column. The
                    ' Copay sum follows only when that column exists. Blank cells under the two
                    ' percent columns keep the CGST and SGST sums under their amount columns.
                    sb.AppendLine("<tr>")
                    sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='width:30%;text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>Total</td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>" & FormatNumber(tot_Disc, decimalCount) & "</td>")
                    If ((Copayment = 1)) Then
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>" & FormatNumber(coamtper, decimalCount) & "</td>")
                    End If
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>" & FormatNumber(totaltaxabaleamt, decimalCount) & "</td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>" & FormatNumber(tottalcgstamt, decimalCount) & "</td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'></td>")
                    sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;padding-left: .25em;font-weight:bold'>" & FormatNumber(tottalsgstamt, decimalCount) & "</td>")
                    sb.AppendLine("    </tr></table>")
                    ' The finished item table replaces [item List] in one step, so the builder
                    ' must be complete before this point.
                    str = str.Replace("[item List]", sb.ToString)
                    ' The GST amount shown is CGST plus SGST summed over the rows, not the sale
                    ' tax column.
                    Dim ttaxamt As Double = tottalcgstamt + tottalsgstamt
                    ' The non-insured amount is formatted to text and then converted back to
                    ' Decimal on assignment. Only a positive value is printed; zero or less prints
                    ' as 0.
                    enamount = FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("noninsured").ToString), decimalCount)
                    If Convert.ToDouble(tot_Disc) > 0 Then
                        str = str.Replace("[Discount]", FormatNumber(tot_Disc, decimalCount))
                    Else
                        str = str.Replace("[Discount]", FormatNumber(0, decimalCount))
                    End If
                    ' For any status other than "V", [GSTAmt] gets the CGST plus SGST total, and
                    ' both the [TaxAmt] placeholder and the "Tax Amount" label are removed. Status
                    ' "V" swaps these roles and prints the sale tax sum under [TaxAmt].
                    If gstStatus <> "V" Then
                        If ttaxamt <> 0 Then
                            str = str.Replace("[GSTAmt]", FormatNumber(ttaxamt, decimalCount))
                        Else
                            str = str.Replace("[GSTAmt]", FormatNumber(0, decimalCount))
                        End If
                        str = str.Replace("[TaxAmt]", "")
                        str = str.Replace("Tax Amount", "")
                    Else
                        str = str.Replace("[GSTAmt]", "")
                        str = str.Replace("GST", "")
                    End If
                    If gstStatus = "V" Then
                        str = str.Replace("[TaxAmt]", FormatNumber(netTax, decimalCount))
                        str = str.Replace("[GSTAmt]", "")
                        str = str.Replace("GST", "")
                    End If
                    ' Gross comes straight from the bill's BMN_GRAMT. It is not taken from the
                    ' summed row prices.
                    str = str.Replace("[gross]", FormatNumber(dt.Rows(0).Item("BMN_GRAMT").ToString, decimalCount))
                    If Convert.ToDecimal(tot_vat) > 0 Then
                        str = str.Replace("[Vat]", FormatNumber(tot_vat, decimalCount))
                    Else
                        str = str.Replace("[Vat]", FormatNumber(0, decimalCount))
                    End If

                    If Convert.ToDecimal(Cess) > 0.0 Then
                        str = str.Replace("[Cess]", FormatNumber(Cess, decimalCount))
                    Else
                        str = str.Replace("[Cess]", FormatNumber(0, decimalCount))
                    End If

                    If Convert.ToDecimal(coamtper) > 0.0 Then
                        str = str.Replace("[CopaymentAnt]", FormatNumber(coamtper, decimalCount))
                    Else
                        str = str.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))
                    End If
                    ' The GST layout's claim is BMN_CREDIT plus BMN_SALETAXCR1, computed only when
                    ' BMN_CREDIT is non-zero. For example, a credit of 400 with 20 of credited tax
                    ' gives a claim of 420. A claim of zero or less prints 0 and clears the
                    ' insurer, policy and scheme names.
                    Dim bmncredit As Double = 0.0
                    If Convert.ToDecimal(dt.Rows(0).Item("BMN_CREDIT").ToString) <> 0 Then
                        bmncredit = (Convert.ToDecimal(dt.Rows(0).Item("BMN_CREDIT").ToString) + Convert.ToDecimal(dt.Rows(0).Item("BMN_SALETAXCR1").ToString))
                    End If
                    If Convert.ToDecimal(bmncredit) > 0 Then
                        str = str.Replace("[ClaimedAmount]", FormatNumber(bmncredit, decimalCount))
                        ' Each name is taken only when not DBNull and not empty. Otherwise its
                        ' placeholder is cleared, so a claim can print without, say, a scheme
                        ' name.
                        Dim incdesc As Object = IIf(IsDBNull(dt.Rows(0).Item("inc_desc")), "", dt.Rows(0).Item("inc_desc"))
                        If incdesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[InsName]", StrConv(dt.Rows(0).Item("inc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[InsName]", dt.Rows(0).Item("inc_desc").ToString)
                            End If
                        Else
                            str = str.Replace("[InsName]", "")
                        End If
                        Dim Poldesc As Object = IIf(IsDBNull(dt.Rows(0).Item("po_name")), "", dt.Rows(0).Item("po_name"))
                        If Poldesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[PolicyName]", StrConv(dt.Rows(0).Item("po_name").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[PolicyName]", dt.Rows(0).Item("po_name").ToString)
                            End If
                        Else
                            str = str.Replace("[PolicyName]", "")
                        End If
                        Dim sdesc As Object = IIf(IsDBNull(dt.Rows(0).Item("scc_desc")), "", dt.Rows(0).Item("scc_desc"))
                        If sdesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[SchemeName]", StrConv(dt.Rows(0).Item("scc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[SchemeName]", dt.Rows(0).Item("scc_desc").ToString)
                            End If
                        Else
                            str = str.Replace("[SchemeName]", "")
                        End If
                    Else
                        str = str.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                        str = str.Replace("[SchemeName]", "")
                        str = str.Replace("[PolicyName]", "")
                        str = str.Replace("[InsName]", "")
                    End If
                    str = str.Replace("[Vat]", FormatNumber(tot_vat, decimalCount))
                    str = str.Replace("[Cess]", FormatNumber(Cess, decimalCount))
                    ' [ActNet Amount] is gross minus the summed discount. [Net Amount] also adds
                    ' the summed sale tax. For example, gross 1000, discount 50 and tax 60 give
                    ' 950 and 1010. Both are rounded to decimalCount places.
                    Dim netamount2 As String = FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("BMN_GRAMT").ToString) - tot_Disc, decimalCount)
                    str = str.Replace("[ActNet Amount]", FormatNumber(Math.Round(Convert.ToDecimal(netamount2), decimalCount), , , , ))
                    Dim net As String = FormatNumber((Convert.ToDecimal(dt.Rows(0).Item("BMN_GRAMT").ToString) + tot_vat) - tot_Disc, decimalCount)
                    ReceiptTotal = Math.Round(Convert.ToDecimal(net), decimalCount)
                    str = str.Replace("[Net Amount]", FormatNumber(ReceiptTotal, decimalCount))
                    If enamount > 0 Then
                        str = str.Replace("[noninsamt]", FormatNumber(enamount, decimalCount))
                    Else
                        str = str.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                    End If
                    str = str.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("RPN_PTPAYABLE").ToString), decimalCount))
                    Dim netamount As Decimal = Nothing
                    ' The GST layout prints RPN_FINALPTPAYABLE as the cash amount. A complimentary
                    ' "M" bill forces it to 0.
                    netamount = CDec(dt.Rows(0).Item("RPN_FINALPTPAYABLE").ToString)
                    If billType = "M" Then
                        netamount = Nothing
                    End If
                    str = str.Replace("[Cash]", FormatNumber(netamount, decimalCount))
                    ' A DBNull advance amount prints as 0.00.
                    str = str.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(dt.Rows(0).Item("BMN_ADVAMOUNT")), "0.00", dt.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount))
                    ' The outlet is filled only when the session holds one. Otherwise [Outlet]
                    ' stays in the output.
                    If Not IsNothing(Session("PHOUTLET")) Then
                        str = str.Replace("[Outlet]", Session("PHOUTLET").ToString)
                    End If
                    ' The print time uses the server clock in 12-hour form with seconds.
                    str = str.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                    str = str.Replace("[UserName]", Session("UserName").ToString)
                    Dim cashInWords As String = Nothing
                    ' The amount in words is written only for a positive cash amount. Zero, for
                    ' example on a complimentary bill, leaves [rupees] empty.
                    If netamount > 0 Then
                        cashInWords = _genfun.NumberToWords(netamount, decimalCount, currency, Rupees, "")
                        str = str.Replace("[rupees]", cashInWords)
                    Else
                        str = str.Replace("[rupees]", "")
                    End If
                    ' Without a positive claim, the "Rupees :" and "Crupees :" labels are removed
                    ' together with [Crupees]. No words line is shown for a claim that does not
                    ' exist.
                    If bmncredit > 0.0 Then
                        Dim AmtCLa As String = _genfun.NumberToWords(CDec(bmncredit), decimalCount, currency, Rupees, "")
                        str = str.Replace("[Crupees]", AmtCLa)
                    Else
                        str = str.Replace("Rupees :", "")
                        str = str.Replace("Crupees :", "")
                        str = str.Replace("[Crupees]", "")
                    End If
                    ' The settlement and pending sections are always removed from this bill, both
                    ' their labels and their placeholders.
                    str = str.Replace("Settled Amount", "")
                    str = str.Replace("[Settled Amount]", "")
                    str = str.Replace("[]", "")
                    str = str.Replace("Pending Amount", "")
                    str = str.Replace("[Pending Amount]", "")
                    str = str.Replace("[]", "")
                    ' The counter line joins the outlet description and the counter description
                    ' with two spaces.
                    str = str.Replace("[Counter]", dt.Rows(0).Item("OUC_DESC").ToString & "  " & dt.Rows(0).Item("PCC_DESC").ToString)
                    str = str.Replace("[Billother]", "")
                    str = str.Replace("[BillOtherAmt]", "")
                    ' The filename stamp goes down to the second, so two prints in the same second
                    ' get the same name. The inline content-disposition asks the browser to show
                    ' the PDF instead of saving it.
                    Dim pdfGen As PDFGenerator = New PDFGenerator
                    pdfGen.SourceHtmlString = str
                    Dim getFilename = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" & getFilename)
                    Response.Write(pdfGen.GeneratePdfDocument(True))
                    ' A non-empty ErrorString from the generator is logged twice: once with the
                    ' error text and once with the full HTML that was rendered. The print count
                    ' below is raised either way.
                    If pdfGen.ErrorString <> "" Then
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfGen.ErrorString, Nothing, "", "")
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Html Content: " & str, Nothing, "", "")
                    End If
                    pdfGen.DebugMode = False
                    ' The count is read again just before the update and stored as that value plus
                    ' one. The next print then sees a count above 1 and shows the duplicate mark.
                    ' An exception before this point leaves the count as it was.
                    prtcnt = po.GetPrintCount(billslno)
                    po.UpdateBillForPrint(billslno, prtcnt + 1)
                Else
                    ' The simple layout fills the same header placeholders as the GST layout, with
                    ' a few differences. This template's token label is the literal text "Token
                    ' No:", and the item table has one tax column and a per-row Amount.
                    billType = dt.Rows(0)("BMC_CACR")
                    If dtlicno.Rows.Count > 0 Then
                        str = str.Replace("[Drug Lic No]", dtlicno.Rows(0).Item("PHD_DLDATE").ToString)
                    End If
                    str = str.Replace("[Patient Id]", dt.Rows(0).Item("PT_NO").ToString)
                    If uppercase Then
                        str = str.Replace("[PatientName]", StrConv(dt.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & dt.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[PatientName]", StrConv(dt.Rows(0).Item("SAC_ALIAS").ToString.Replace(".", "") & ". " & dt.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase))
                    End If
                    Dim biltoken As Decimal = 0
                    biltoken = IIf(IsDBNull(dt.Rows(0).Item("BMN_BILLTOCKEN")), 0, dt.Rows(0).Item("BMN_BILLTOCKEN"))
                    If biltoken = 0.0 Then
                        ' Removes the literal "Token No:" label when there is no token. The number
                        ' is written without changing the label.
                        str = str.Replace("Token No:", "")
                        str = str.Replace("[Token]", "")
                    Else
                        str = str.Replace("[Token]", dt.Rows(0).Item("BMN_BILLTOCKEN").ToString)
                    End If
                    str = str.Replace("[Tin No]", dt.Rows(0).Item("PHC_TINNUMBER").ToString)
                    Dim gender As String = GetGender(dt.Rows(0).Item("PTC_SEX"))
                    If uppercase Then
                        gender = StrConv(gender, VbStrConv.Uppercase)
                    End If
                    If dt.Rows(0).Item("BMN_YEARAGE").ToString <> "0" Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    ElseIf ((dt.Rows(0).Item("BMN_YEARAGE").ToString = "0")) And Not (dt.Rows(0).Item("BMN_MONTHAGE").ToString = "0") Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_MONTHAGE").ToString & " M / " & gender)
                    ElseIf ((dt.Rows(0).Item("BMN_YEARAGE").ToString = "0") And dt.Rows(0).Item("BMN_MONTHAGE").ToString = "0") And Not (dt.Rows(0).Item("BMN_DAYAGE").ToString = "0") Then
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_DAYAGE").ToString & " D / " & gender)
                    Else
                        str = str.Replace("[Age]", dt.Rows(0).Item("BMN_YEARAGE").ToString & " Y / " & gender)
                    End If

                    If uppercase Then
                        If Not (dt.Rows(0).Item("BMC_LOADD1").ToString = "") And Not (dt.Rows(0).Item("BMC_LOADD2").ToString = "") Then
                            str = str.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString & "," & dt.Rows(0).Item("BMC_LOADD2").ToString, VbStrConv.Uppercase))
                        Else
                            str = str.Replace("[Address]", StrConv(dt.Rows(0).Item("BMC_LOADD1").ToString, VbStrConv.Uppercase))
                        End If
                    Else
                        If Not (dt.Rows(0).Item("BMC_LOADD1").ToString = "") And Not (dt.Rows(0).Item("BMC_LOADD2").ToString = "") Then
                            str = str.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString & "," & dt.Rows(0).Item("BMC_LOADD2").ToString)
                        Else
                            str = str.Replace("[Address]", dt.Rows(0).Item("BMC_LOADD1").ToString)
                        End If
                    End If

                    If uppercase Then
                        str = str.Replace("[Ptype]", StrConv(dt.Rows(0).Item("PTC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[Ptype]", dt.Rows(0).Item("PTC_DESC").ToString)
                    End If
                    str = str.Replace("[email]", "")
                    str = str.Replace("[Bill No]", dt.Rows(0).Item("BM_NO").ToString)
                    Dim dlen As Integer = dt.Rows(0).Item("BMD_DATE").ToString.Length
                    Dim bmddate = dt.Rows(0).Item("BMD_DATE").ToString
                    Dim billdate As String
                    If dlen > 10 Then
                        billdate = bmddate.Substring(0, 16) & " " & bmddate.Substring(19, 3)
                    Else
                        billdate = bmddate
                    End If
                    str = str.Replace("[Bill Date]", billdate)
                    If uppercase Then
                        str = str.Replace("[doctor]", StrConv(dt.Rows(0).Item("DOC_NAME").ToString, VbStrConv.Uppercase))
                        str = str.Replace("[department]", StrConv(dt.Rows(0).Item("DPC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        str = str.Replace("[doctor]", dt.Rows(0).Item("DOC_NAME").ToString)
                        str = str.Replace("[department]", dt.Rows(0).Item("DPC_DESC").ToString)
                    End If
                    Dim bll As New PharmacyBLL
                    Dim dtp As New DataTable
                    Dim objMenu As New MenuBLL
                    Dim allowOriginalPrint As Boolean = False
                    dtp = objMenu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                    If dtp.Rows.Count > 0 Then
                        For l = 0 To dtp.Rows.Count - 1
                            If dtp.Rows(l).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                                allowOriginalPrint = True
                            End If
                        Next
                    End If
                    ' As in the GST layout, the count read here decides the duplicate mark and is
                    ' raised only after the PDF is written.
                    Dim prtcnt As Integer = po.GetPrintCount(billslno)
                    Dim tot_text As String = ""
                    If prtcnt > 1 Then
                        If allowOriginalPrint = False Then
                            str = str.Replace("[DuplicateBill]", "Duplicate Bill")
                        Else
                            str = str.Replace("[DuplicateBill]", "")
                        End If
                    Else
                        str = str.Replace("[DuplicateBill]", "")
                    End If
                    Dim cancelstatus As String = ""
                    If Request("cancelStaus") = "Y" Then
                        cancelstatus = "CANCELLED"
                    End If
                    Select Case dt.Rows(0).Item("BMC_CACR").ToString
                        Case "O"
                            str = str.Replace("[Billtype]", "OP CREDIT BILL  " & cancelstatus)
                        Case "C"
                            str = str.Replace("[Billtype]", "CASH BILL  " & cancelstatus)
                        Case "R"
                            str = str.Replace("[Billtype]", "CREDIT BILL  " & cancelstatus)
                        Case "M"
                            str = str.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelstatus)
                        Case "I"
                            str = str.Replace("[Billtype]", "IP CREDIT BILL  " & cancelstatus)
                    End Select
                    ' [department] is replaced again here, after the uppercase or plain
                    ' replacement above.
                    str = str.Replace("[department]", dt.Rows(0).Item("DPC_DESC").ToString)
                    If (dt.Rows(0).Item("BMC_IPOP").ToString.Trim = "I" Or dt.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP") Then
                        str = str.Replace("[bed]", dt.Rows(0).Item("BDC_NO").ToString)
                    Else
                        str = str.Replace(" Bed No :", "")
                        str = str.Replace("[bed]", "")
                    End If
                    Dim dept As Object = IIf(IsDBNull(dt.Rows(0).Item("DPC_DESC")), "", dt.Rows(0).Item("DPC_DESC"))
                    If dept = "" Then
                        str = str.Replace(" Department :", "")
                        str = str.Replace("[department]", "")
                    End If
                    Dim deptcom As String = dt.Rows(0).Item("SC_CODE").ToString
                    ' The simple item table. It uses fixed narrow column widths, 80% of the page
                    ' width and a coloured header. It has no totals row; the totals go only into
                    ' the summary placeholders.
                    sb.AppendLine("        <table id='tblproList' style='width:80%;'>")
                    sb.AppendLine("    <thead>")
                    sb.AppendLine("      <tr style='background-color :#4FCDFF ;height:20px;' >")
                    sb.AppendLine("        <th align='left' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Sl#</th>")
                    sb.AppendLine("        <th  align='left' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>Item</th>")
                    sb.AppendLine("        <th  align='left' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>Exp.Date</th>")
                    sb.AppendLine("        <th  align='left' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>App.Code</th>")
                    sb.AppendLine("        <th  align='left' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>Batch No</th>")
                    sb.AppendLine("        <th align='right' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Qty</th>")
                    sb.AppendLine("        <th align='right' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Discount</th>")
                    ' The same rule as the GST header applies: the first row's copayment decides
                    ' the Copay column for the header and for every row.
                    If ((Convert.ToDouble(dt.Rows(0).Item("RPN_TOTCOPAYMENT")) > 0)) Then
                        Copayment = 1
                        sb.AppendLine("        <th align='right' style='width:2px;color:white;padding-top: .5em; padding-bottom: .5em;'>Copay</th>")
                    End If
                    sb.AppendLine("        <th align='right' style='color:white;padding-top: .5em; padding-bottom: .5em;'>Unit Price</th>")
                    sb.AppendLine("        <th  align='right' style='width:5px;color:white;padding-top: .5em; padding-bottom: .5em;'>Tax%</th>")
                    sb.AppendLine("        <th  align='right' style='color:white;padding-top: .5em; padding-bottom: .5em;'>Tax Amount</th>")
                    sb.AppendLine("        <th  align='right' style='color:white;padding-top: .5em; padding-bottom: .5em;'> Amount</th>")
                    sb.AppendLine("      </tr>")
                    sb.AppendLine("     </thead>")
                    sb.AppendLine("     <tbody >")
                    Dim enamount As Decimal = Nothing
                    Dim totPriceMrp As Decimal = Nothing
                    Dim dtcalloose As New DataTable
                    For Each dr In dt.Select()
                        Dim pricemrp As String = "0"
                        Dim loosemrp As String = "0"
                        count = count + 1
                        sb.AppendLine("<tr>")
                        sb.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & CStr(count) & "</td>")
                        sb.AppendLine("<td style='width:5px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & dr("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                        sb.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & dr("ITD_EXPDATE") & "</td>")
                        sb.AppendLine("<td style='width:2px;text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & dr("INS_PHdtlAPPROVALCODE") & "</td>")
                        sb.AppendLine("<td style='text-align:left;padding-top: .5em; padding-bottom: .5em;'>" & dr("ITC_BATCHNO") & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dr("BDN_QTY") & "." & dr("BDN_LOOSE"), decimalCount) & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dr("detdisamt"), decimalCount) & "</td>")
                        If ((Copayment = 1)) Then
                            sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dr("detcoamt"), decimalCount) & "</td>")
                        End If
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dr("ITN_MRP"), decimalCount) & "</td>")
                        ' The tax percent is printed as stored, not formatted. An empty value
                        ' prints as "0".
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & IIf(Not dr("TXN_SALPER").ToString = "", dr("TXN_SALPER"), "0") & "</td>")
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(dr("BMN_SALETAX"), decimalCount) & "</td>")
                        If dr("itc_mrpType") = "N" Then
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) * Convert.ToDouble(dr("BDN_QTY")), decimalCount)
                        ElseIf dr("itc_mrpType") = "B" Then
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString), decimalCount)
                        Else
                            pricemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString), decimalCount)
                        End If
                        Dim cs As Integer = 0
                        If dr("PBC_ITC_BREAKABLE") = "Y" And Convert.ToDecimal(dr("PBN_ITN_BREAKQTY")) <= 0 Then
                            cs = 1
                        Else
                            cs = dr("PBN_ITN_BREAKQTY")
                        End If
                        ' The loose price uses the same rule and break-quantity divisor as the GST
                        ' layout.
                        If dr("BDN_LOOSE") <> "0" And dr("PBC_ITC_BREAKABLE") = "Y" Then
                            If dr("itc_mrpType") = "N" Then
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP") / cs) * Convert.ToDouble(dr("BDN_LOOSE")), decimalCount)
                            ElseIf dr("itc_mrpType") = "B" Then
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) / cs * Convert.ToDouble(dr("BDN_LOOSE").ToString), decimalCount)
                            Else
                                loosemrp = FormatNumber(Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_LOOSE").ToString) / cs, decimalCount)
                            End If

                        Else
                            loosemrp = 0
                        End If
                        Dim total As Decimal = Nothing
                        ' The row's Amount is line price plus loose price plus sale tax, less the
                        ' row discount unless vatflag is set. For example, 30 + 15 + 5 with a
                        ' discount of 2 gives 48, or 50 when vatflag is True.
                        If vatflag Then
                            total = Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX"))
                        Else
                            total = Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX")) - Convert.ToDouble(dr("detdisamt"))
                        End If
                        sb.AppendLine("<td style='text-align:right;padding-top: .5em; padding-bottom: .5em;'>" & FormatNumber(total, decimalCount) & "</td>")
                        tot_amount = tot_amount + (Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX"))) - Convert.ToDouble(dr("detdisamt"))
                        sb.AppendLine("</tr>")
                        totPriceMrp = totPriceMrp + (Convert.ToDecimal(pricemrp) + Convert.ToDecimal(loosemrp) + Convert.ToDouble(dr("BMN_SALETAX")) - Convert.ToDouble(dr("detdisamt")))
                        tot_vat = tot_vat + Convert.ToDouble(dr("BMN_SALETAX"))
                        Cess = Cess + Convert.ToDouble(dr("BMN_CESS"))
                        tot_Disc = tot_Disc + Convert.ToDouble(dr("detdisamt"))
                        coamtper = coamtper + Convert.ToDouble(dr("detcoamt"))
                    Next
                    If billType = "M" Then
                        totPriceMrp = Nothing
                    End If
                    sb.AppendLine("        </tbody></table>")
                    str = str.Replace("[item List]", sb.ToString)
                    enamount = FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("noninsured").ToString), decimalCount)
                    If Convert.ToDouble(tot_Disc) > 0 Then
                        str = str.Replace("[Discount]", FormatNumber(tot_Disc, decimalCount))
                    Else
                        str = str.Replace("[Discount]", FormatNumber(0, decimalCount))
                    End If
                    str = str.Replace("[gross]", FormatNumber(dt.Rows(0).Item("BMN_GRAMT").ToString, decimalCount))
                    If Convert.ToDecimal(tot_vat) > 0 Then
                        str = str.Replace("[Vat]", FormatNumber(tot_vat, decimalCount))
                    Else
                        str = str.Replace("[Vat]", FormatNumber(0, decimalCount))
                    End If
                    If Convert.ToDecimal(Cess) > 0.0 Then
                        str = str.Replace("[Cess]", FormatNumber(Cess, decimalCount))
                    Else
                        str = str.Replace("[Cess]", FormatNumber(0, decimalCount))
                    End If
                    If Convert.ToDecimal(coamtper) > 0.0 Then
                        str = str.Replace("[CopaymentAnt]", FormatNumber(coamtper, decimalCount))
                    Else
                        str = str.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount))
                    End If
                    ' Only the simple layout prints the bill remark.
                    str = str.Replace("[Remarks]", dt.Rows(0).Item("BMC_REMARK").ToString)
                    ' The simple layout computes the claim differently: BMN_CREDIT plus the summed
                    ' sale tax and cess of the printed rows, and only when BMN_CREDIT is non-zero.
                    ' Example: a credit of 500, tax of 30 and cess of 2 give 532.
                    Dim ClaimedAmount As Double = 0.0
                    If Convert.ToDecimal(dt.Rows(0).Item("BMN_CREDIT").ToString) <> 0 Then
                        ClaimedAmount = Convert.ToDecimal(dt.Rows(0).Item("BMN_CREDIT").ToString) + (tot_vat) + (Cess)
                    End If
                    ' A claim of zero or less prints 0 and clears the insurer, policy and scheme
                    ' names.
                    If Convert.ToDecimal(ClaimedAmount) > 0 Then
                        str = str.Replace("[ClaimedAmount]", FormatNumber(ClaimedAmount, decimalCount))
                        Dim incdesc As Object = IIf(IsDBNull(dt.Rows(0).Item("inc_desc")), "", dt.Rows(0).Item("inc_desc"))
                        If incdesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[InsName]", StrConv(dt.Rows(0).Item("inc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[InsName]", dt.Rows(0).Item("inc_desc").ToString)
                            End If
                        Else
                            str = str.Replace("[InsName]", "")
                        End If
                        Dim Poldesc As Object = IIf(IsDBNull(dt.Rows(0).Item("po_name")), "", dt.Rows(0).Item("po_name"))
                        If Poldesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[PolicyName]", StrConv(dt.Rows(0).Item("po_name").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[PolicyName]", dt.Rows(0).Item("po_name").ToString)
                            End If
                        Else
                            str = str.Replace("[PolicyName]", "")
                        End If
                        Dim sdesc As Object = IIf(IsDBNull(dt.Rows(0).Item("scc_desc")), "", dt.Rows(0).Item("scc_desc"))
                        If sdesc <> "" Then
                            If uppercase Then
                                str = str.Replace("[SchemeName]", StrConv(dt.Rows(0).Item("scc_desc").ToString, VbStrConv.Uppercase))
                            Else
                                str = str.Replace("[SchemeName]", dt.Rows(0).Item("scc_desc").ToString)
                            End If
                        Else
                            str = str.Replace("[SchemeName]", "")
                        End If
                    Else
                        str = str.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount))
                        str = str.Replace("[InsName]", "")
                        str = str.Replace("[PolicyName]", "")
                        str = str.Replace("[SchemeName]", "")
                    End If
                    str = str.Replace("[Vat]", FormatNumber(tot_vat, decimalCount))
                    str = str.Replace("[Cess]", FormatNumber(Cess, decimalCount))
                    Dim netamount2 As String = FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("BMN_GRAMT").ToString) - tot_Disc, decimalCount)
                    str = str.Replace("[ActNet Amount]", FormatNumber(Math.Round(Convert.ToDecimal(netamount2), decimalCount), , , , ))
                    Dim net As String = FormatNumber((Convert.ToDecimal(dt.Rows(0).Item("BMN_GRAMT").ToString) + tot_vat) - tot_Disc, decimalCount)
                    ReceiptTotal = Math.Round(Convert.ToDecimal(net), decimalCount)
                    str = str.Replace("[Net Amount]", FormatNumber(ReceiptTotal, decimalCount))
                    If enamount > 0 Then
                        str = str.Replace("[noninsamt]", FormatNumber(enamount, decimalCount))
                    Else
                        str = str.Replace("[noninsamt]", FormatNumber(0, decimalCount))
                    End If
                    ' Credit "R" and complimentary "M" bills print a payable amount of 0. Other
                    ' types print RPN_PTPAYABLE.
                    If billType = "R" Or billType = "M" Then
                        str = str.Replace("[Payable Amount]", FormatNumber(0, decimalCount))
                    Else
                        str = str.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(dt.Rows(0).Item("RPN_PTPAYABLE").ToString), decimalCount))
                    End If
                    Dim netamount As Decimal = Nothing
                    ' The simple layout takes the cash figure from RPN_PTPAYABLE for every bill
                    ' type, not from the final payable column used by the GST layout. A
                    ' complimentary bill then resets it to 0.
                    If billType = "O" Then
                        netamount = Convert.ToDecimal(dt.Rows(0).Item("RPN_PTPAYABLE").ToString)
                    Else
                        netamount = CDec(dt.Rows(0).Item("RPN_PTPAYABLE").ToString)
                    End If
                    If billType = "M" Then
                        netamount = Nothing
                    End If
                    str = str.Replace("[Cash]", FormatNumber(netamount, decimalCount))
                    str = str.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(dt.Rows(0).Item("BMN_ADVAMOUNT")), "0.00", dt.Rows(0).Item("BMN_ADVAMOUNT")), decimalCount))
                    ' There is no null check here. A missing PHOUTLET session value makes ToString
                    ' throw, so the method ends in the Catch before any PDF is written.
                    str = str.Replace("[Outlet]", Session("PHOUTLET").ToString)
                    str = str.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                    str = str.Replace("[UserName]", Session("UserName").ToString)

                    ' Unlike the GST layout, the amount in words is requested for any cash value,
                    ' including 0.
                    Dim cashInWords As String = _genfun.NumberToWords(netamount, decimalCount, currency, Rupees, "")
                    str = str.Replace("[rupees]", cashInWords)
                    If ClaimedAmount > 0 Then
                        Dim AmtCLa As String = _genfun.NumberToWords(CDec(ClaimedAmount), decimalCount, currency, Rupees, "")
                        str = str.Replace("[Crupees]", AmtCLa)
                    Else
                        str = str.Replace("Rupees :", "")
                        str = str.Replace("Crupees :", "")
                        str = str.Replace("[Crupees]", "")
                    End If
                    str = str.Replace("Settled Amount", "")
                    str = str.Replace("[Settled Amount]", "")
                    str = str.Replace("[]", "")
                    str = str.Replace("Pending Amount", "")
                    str = str.Replace("[Pending Amount]", "")
                    str = str.Replace("[]", "")
                    str = str.Replace("[Billother]", "")
                    str = str.Replace("[BillOtherAmt]", "")
                    ' The render, error logging and print-count update follow the same order as in
                    ' the GST layout.
                    Dim pdfGen As PDFGenerator = New PDFGenerator
                    pdfGen.SourceHtmlString = str
                    Dim getFilename = "RES_" & DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") & ".pdf"
                    Response.ContentType = "application/pdf"
                    Response.AddHeader("content-disposition", "inline;filename=" & getFilename)
                    Response.Write(pdfGen.GeneratePdfDocument(True))
                    If pdfGen.ErrorString <> "" Then
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & pdfGen.ErrorString, Nothing, "", "")
                        _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Html Content: " & str, Nothing, "", "")
                    End If
                    pdfGen.DebugMode = False
                    prtcnt = po.GetPrintCount(billslno)
                    po.UpdateBillForPrint(billslno, prtcnt + 1)
                End If


            End If
        Catch ex As Exception
            ' Every exception in the method ends up here. Only the message and the requested URL
            ' are logged; nothing is rethrown. If the failure comes before Response.Write, the
            ' client receives no PDF.
            _genfun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
