' Builds the printable medicine-return bill for one bill serial number: it loads the return rows,
' picks an HTML template from the Html folder, fills the template's bracketed placeholders and a
' generated item table, renders the result as a PDF download and then asks the browser to print.
' Control runs in a fixed order: pharmacy and currency settings from the session, a first data
' fetch that chooses between the standard and B2B template, a second fetch shaped by flags inside
' that template, header substitutions, a per-line loop that writes table rows and accumulates
' totals, and finally the summary figures that read those totals. HTML comment markers and
' item-list definitions inside the template steer letter case and column layout. Session keys
' HoCode, PHCode, CAPHOuCode, UserCode and UserName are read throughout. Any exception, including
' a PDF generation failure, is logged inside the method and not rethrown.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Web
Imports System.Web.UI

Imports System.Text
Imports System.Globalization
Imports Cylaza.Mediware.PdfGenerator
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain


Partial Class Pharmacy_PrintPharmacy

    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Printing"

    ''' <summary>
    ''' Renders the return identified by billslno. Nothing is returned to the caller; the outputs
    ''' are the PDF written to the response, the incremented print count and a startup script that
    ''' prints the page. Every placeholder substitution works on the single string strlstrHTML, so
    ''' later Replace calls only see text the earlier ones left behind.
    ''' </summary>
    Private Sub PrintMedicineReturn(ByVal billslno As String)


        ' dtMedRet holds one row per returned item line. Header-level columns such as the bill
        ' number, patient name and gross amount are read from row 0 only, so those columns are
        ' expected to repeat on every row.
        Dim dtMedRet As New DataTable
        Dim oMedRet As New MedicineReturnBLL
        Dim dtCurrency As DataTable
        Dim drUnitDetails, dtLicNo, dtOldBilldetl, dtBillCategory, dtPhDetails, dtHocInfo As DataTable
        Dim strStyle As String = ""
        Dim strlstrHTML As String = ""
        Dim oHocData As New MultiHospitalBLL
        Dim dthospital As DataTable
        ' Collects the item table markup. It is substituted into the template once, after every
        ' row and the optional footer have been appended.
        Dim stritems As New StringBuilder
        ' Running totals: these are filled inside the item loop and read only after it, for the
        ' summary placeholders and for the claimed amount.
        Dim decSaleTax As Decimal
        Dim dbDisamt As Decimal
        Dim intsino As Integer = 0
        Dim dtDetails As New DataTable
        Dim dblIGSTAmt, deccgstamt, decsgstamt As Decimal
        Dim strBillDetail As String

        Dim deccess As Decimal = 0
        Dim decvat As Decimal = 0
        Dim declsctax As Decimal = 0
        Dim deccstax As Decimal = 0
        Dim strcoinnotation As String = ""
        Dim strCurrency As String = ""
        Dim strtotaldisc As Decimal = 0
        Dim strtotalamt As Decimal = 0
        Dim strtaxamt As Decimal = 0
        Dim decLineAmt As Decimal = 0
        Dim strbilltype As String = ""
        Dim strguatamount As Decimal = 0
        Dim strDeptDesc As String = ""
        Dim strPhName As String = ""
        Dim strroomno As String = ""
        ' Stays "N" when no pharmacy code is in the session, which keeps the standard template in
        ' use.
        Dim strIGSTBill As String = "N"

        Dim oPhBll As New PharmacyBLL
        Dim dblIGSTTotamt As Double = 0
        Dim strGSTFlag, drGST As String
        stritems.Append("")
        Dim dtPresc As New DataTable
        Try
            ' Currency name and coin notation are passed to NumberToWords later, so the amounts
            ' printed in words carry these units.
            dtCurrency = New OPBillBLL().GetCurrencyAsDt
            If dtCurrency.Rows.Count > 0 Then
                strCurrency = dtCurrency.Rows(0).Item("CURRANCY") & ""
                strcoinnotation = dtCurrency.Rows(0).Item("COINNOTATION") & ""
            End If
            ' Hides the page title and removes the top margin so that only the bill body shows
            ' when the page is printed.
            RunScript("$('.TitleDisplay').hide();", True)
            RunScript("$('#PGBorder').css({'margin-top': '0px'});", True)
            '...Getting the pharmacy details
            If Len(Session("PHCode")) > 0 Then
                dtPhDetails = oPhBll.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)
                drUnitDetails = dtPhDetails
                strGSTFlag = drUnitDetails.Rows(0).Item("MHC_GST").ToString
                strIGSTBill = drUnitDetails.Rows(0).Item("mhc_B2BBillPrint").ToString
                strroomno = drUnitDetails.Rows(0).Item("phc_add4").ToString
                strPhName = drUnitDetails.Rows(0).Item("PHC_NAME").ToString
            End If

            Dim strFormName As String = "MedicineReturn.htm"

            ' First fetch, with an empty lowercase flag. It is needed only to read the customer
            ' GSTIN and the bill slno, because the template choice depends on the GSTIN and the
            ' casing flag cannot be known until a template has been read.
            dtMedRet = oMedRet.GetMedicineReturnDetailsForPrint(billslno, "")
            Dim CustomerGST As String = ""

            If dtMedRet.Rows.Count > 0 Then
                CustomerGST = dtMedRet.Rows(0).Item("cuc_gstin").ToString
                ' Prescription lines of the original bill. The item loop looks them up by IT_CODE
                ' to fill the sub-detail row (UOM, strength, dose, frequency, period, route,
                ' remarks).
                dtPresc = New PharmacyBLL().GetBilledPrescDetails(dtMedRet.Rows(0).Item("bmc_slno").ToString, "")
            End If
            ' The B2B layout is used only when the pharmacy's B2B print flag is exactly "Y" and
            ' the return has a non-blank customer GSTIN; every other combination prints the
            ' standard layout.
            If strIGSTBill = "Y" And CustomerGST.Trim <> "" Then
                strFormName = "MedicineReturnB2B.htm"
            Else
                strFormName = "MedicineReturn.htm"
            End If
            spTitle.InnerText = ""
            ' Templates are loaded from the Html folder under the application root. Changing
            ' strFormName without adding a matching file makes OpenText throw, and the outer Catch
            ' then logs it.
            Dim strFilePath As String = Server.MapPath("~") & "\Html\"
            Dim strInputFile As New FileInfo(strFilePath & strFormName)
            Dim oRead As StreamReader = strInputFile.OpenText()
            ' The whole template is HTML-decoded before use, so placeholders and markup written as
            ' entities in the file become literal text that the Replace calls can match.
            strlstrHTML = Server.HtmlDecode(oRead.ReadToEnd())
            oRead.Close()
            _genfun.HospitalInformation(strlstrHTML, "")
            Dim strlowercase As String = ""
            ' A template that contains the comment marker <!--[Lowercase=Y]--> switches on
            ' lowercase mode. That flag is sent to the second data fetch and to NumberToWords, and
            ' it makes sub-detail rows proper-cased.
            If strlstrHTML.Contains("<!--[Lowercase=Y]-->") Then
                strlowercase = "Y"
            End If
            ' Second fetch, made after the casing flag is known. From here on dtMedRet holds the
            ' rows that every substitution below uses.
            dtMedRet = oMedRet.GetMedicineReturnDetailsForPrint(billslno, strlowercase)
            Dim printtable As New PrintTable
            Dim tablelist As New PrintTableList
            ' Parses the item-list definitions declared in the template. Each definition supplies
            ' table, row and cell styles, the ordered field list with visibility and titles,
            ' sub-detail text and a subtotal switch.
            tablelist = _genfun.GetPrintTable(strlstrHTML)
            '******************* For Header *******************
            dtLicNo = New DataTable

            Dim dtLicenseDetails As New DataTable
            ' In VB an empty string compares equal to Nothing, so an empty PHCode also falls
            ' through to CAPHOuCode. With neither key present, dtLicNo stays an empty table and
            ' the license placeholder is not filled.
            If Session("PHCode") <> Nothing Then
                dtLicNo = oPhBll.GetDrugLICNo(Session("PHCode").ToString)
            ElseIf Session("CAPHOuCode") <> Nothing Then
                dtLicNo = oPhBll.GetDrugLICNo(Session("CAPHOuCode").ToString)
            End If
            Dim blnupershow As Boolean = False
            ' The marker <!--[Uppercase=Y]--> upper-cases the patient name, address, patient type,
            ' doctor, department, customer name and nursing station. Without it, the patient name
            ' is proper-cased and the other fields print as stored.
            If strlstrHTML.Contains("<!--[Uppercase=Y]-->") Then
                blnupershow = True
            End If
            If dtMedRet.Rows.Count > 0 Then
                If dtMedRet.Rows(0).Item("MRC_IGSTBILL").ToString = "Y" Then
                    printtable = tablelist.GetPrintTable("[Item ListIGST]")
                    If IsNothing(printtable) Then
                        printtable = tablelist.GetPrintTable("[Item List]")
                    End If

                Else
                    If (dtMedRet.Rows(0).Item("BMC_IPOP").ToString.Trim = "I" Or dtMedRet.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP") Then
                        printtable = tablelist.GetPrintTable("[Item ListIP]")
                        If IsNothing(printtable) Then
                            printtable = tablelist.GetPrintTable("[Item List]")
                        End If
                    Else
                        printtable = tablelist.GetPrintTable("[Item List]")
                    End If

                End If

                '0000022 ADDED NEW REPORT HEAD CUSTOMER
                If CustomerGST <> "" Then
                    ' A customer with a GSTIN gets the name and four address lines. The third and
                    ' fourth slots carry phone and email. The lines come from the corporate
                    ' customer lookup, and all of them are blanked when that lookup returns no
                    ' row.
                    strlstrHTML = strlstrHTML.Replace("[Customer]", dtMedRet.Rows(0).Item("CUC_NAME").ToString)
                    Dim dtcust As New DataTable
                    Dim oinsbll As New InsuranceBLL
                    dtcust = oinsbll.Getcorperate_Customer(dtMedRet.Rows(0).Item("cu_code").ToString, Session("HoCode"), "")
                    If dtcust.Rows.Count > 0 Then
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress1]", dtcust.Rows(0).Item("CUC_ADD1").ToString)
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress2]", dtcust.Rows(0).Item("CUC_ADD2").ToString)
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress3]", dtcust.Rows(0).Item("CUC_PHONE").ToString)
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress4]", dtcust.Rows(0).Item("CUC_EMAIL").ToString)
                        strlstrHTML = strlstrHTML.Replace("[CustomerGST]", CustomerGST)
                    Else
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress1]", "")
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress2]", "")
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress3]", "")
                        strlstrHTML = strlstrHTML.Replace("[CustomerAddress4]", "")
                        strlstrHTML = strlstrHTML.Replace("[CustomerGST]", "")

                    End If
                Else
                    ' Without a GSTIN, every customer placeholder is blanked first, and then every
                    ' remaining literal "Customer" in the template is removed as well. The order
                    ' matters: stripping the word first would leave "[]" and "[Address1]"-style
                    ' fragments behind.
                    strlstrHTML = strlstrHTML.Replace("[Customer]", "")
                    strlstrHTML = strlstrHTML.Replace("[CustomerAddress1]", "")
                    strlstrHTML = strlstrHTML.Replace("[CustomerAddress2]", "")
                    strlstrHTML = strlstrHTML.Replace("[CustomerAddress3]", "")
                    strlstrHTML = strlstrHTML.Replace("[CustomerAddress4]", "")
                    strlstrHTML = strlstrHTML.Replace("[CustomerGST]", "")
                    strlstrHTML = strlstrHTML.Replace("Customer", "")
                End If

                ' Keeps the credit/cash type code for later. The value "M" forces the payable
                ' amount and the amount in words to zero.
                strBillDetail = dtMedRet.Rows(0).Item("MRC_CACR").ToString

                strlstrHTML = strlstrHTML.Replace("[Patient Id]", dtMedRet.Rows(0).Item("PT_NO").ToString)

                If blnupershow = True Then
                    ' The salutation alias has its dots removed and gets ". " appended before the
                    ' name. For example, alias "Mr." and a stored name produce "Mr. " followed by
                    ' the name. The whole string is then upper-cased, or proper-cased in the
                    ' branch below.
                    strlstrHTML = strlstrHTML.Replace("[PatientName]", StrConv((dtMedRet.Rows(0).Item("SAC_ALIAS").ToString & "").Replace(".", "") & ". " & dtMedRet.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.Uppercase))
                    ' The second address line is added after a comma only when both lines are
                    ' non-empty. Otherwise only the first line prints, even if the first is empty
                    ' and the second is not.
                    If dtMedRet.Rows(0).Item("BMC_LOADD1").ToString <> "" And dtMedRet.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                        strlstrHTML = strlstrHTML.Replace("[Address]", StrConv(dtMedRet.Rows(0).Item("BMC_LOADD1").ToString & "," & dtMedRet.Rows(0).Item("BMC_LOADD2").ToString, VbStrConv.Uppercase))
                    Else
                        strlstrHTML = strlstrHTML.Replace("[Address]", StrConv(dtMedRet.Rows(0).Item("BMC_LOADD1").ToString, VbStrConv.Uppercase))
                    End If
                Else
                    strlstrHTML = strlstrHTML.Replace("[PatientName]", StrConv((dtMedRet.Rows(0).Item("SAC_ALIAS").ToString & "").Replace(".", "") & ". " & dtMedRet.Rows(0).Item("HOC_PTNAME").ToString, VbStrConv.ProperCase))
                    If dtMedRet.Rows(0).Item("BMC_LOADD1").ToString <> "" And dtMedRet.Rows(0).Item("BMC_LOADD2").ToString <> "" Then
                        strlstrHTML = strlstrHTML.Replace("[Address]", dtMedRet.Rows(0).Item("BMC_LOADD1").ToString & "," & dtMedRet.Rows(0).Item("BMC_LOADD2").ToString)
                    Else
                        strlstrHTML = strlstrHTML.Replace("[Address]", dtMedRet.Rows(0).Item("BMC_LOADD1").ToString)
                    End If

                End If

                strlstrHTML = strlstrHTML.Replace("[Tin No]", dtMedRet.Rows(0).Item("PHC_TINNUMBER").ToString)
                strlstrHTML = strlstrHTML.Replace("[Age]", dtMedRet.Rows(0).Item("AGE").ToString)
                strlstrHTML = strlstrHTML.Replace("[contactno]", "")
                If dtLicNo.Rows.Count > 0 Then
                    ' The license placeholder is filled from the PHD_DLDATE column. When no
                    ' license row exists, [Drug Lic No] stays in the output as literal text.
                    strlstrHTML = strlstrHTML.Replace("[Drug Lic No]", dtLicNo.Rows(0).Item("PHD_DLDATE").ToString)
                End If
                strlstrHTML = strlstrHTML.Replace("[PhRoomNo]", strroomno)
                strlstrHTML = strlstrHTML.Replace("[PharmacyName]", strPhName)
                Dim strPatType As String
                ' The patient type is looked up separately by patient number and hospital code,
                ' and it is upper-cased in uppercase mode.
                strPatType = oMedRet.GetPatientType(dtMedRet.Rows(0).Item("PT_NO").ToString, Session("HoCode").ToString)
                If blnupershow = True Then
                    strPatType = StrConv(strPatType, VbStrConv.Uppercase)
                End If
                strlstrHTML = strlstrHTML.Replace("[Ptype]", strPatType)
                strlstrHTML = strlstrHTML.Replace("[email]", "")
                strlstrHTML = strlstrHTML.Replace("[Bill No]", dtMedRet.Rows(0).Item("BM_NO").ToString)
                strlstrHTML = strlstrHTML.Replace("[Bill Date]", dtMedRet.Rows(0).Item("BMD_DATE").ToString)
                If blnupershow = True Then
                    strlstrHTML = strlstrHTML.Replace("[doctor]", StrConv(dtMedRet.Rows(0).Item("DOC_NAME").ToString, VbStrConv.Uppercase))
                    strlstrHTML = strlstrHTML.Replace("[department]", StrConv(dtMedRet.Rows(0).Item("DPC_DESC").ToString, VbStrConv.Uppercase))
                Else
                    strlstrHTML = strlstrHTML.Replace("[doctor]", dtMedRet.Rows(0).Item("DOC_NAME").ToString)
                    strlstrHTML = strlstrHTML.Replace("[department]", dtMedRet.Rows(0).Item("DPC_DESC").ToString)
                End If
                strlstrHTML = strlstrHTML.Replace("[Refund No]", dtMedRet.Rows(0).Item("MR_NO").ToString)
                strlstrHTML = strlstrHTML.Replace("[Refund Date]", dtMedRet.Rows(0).Item("MRD_DATE").ToString)
                strlstrHTML = strlstrHTML.Replace("[BillDateTime]", dtMedRet.Rows(0).Item("Retndate").ToString)
                '***********************Print HOC PH TIN***************************
                Dim crHoc As New Criteria
                crHoc.Clear()
                crHoc.Add("MH_Code", "=", Session("HoCode").ToString, "")
                ' Reads the hospital row for the session's HoCode. Unless its GST flag is exactly
                ' "N", the GSTIN value, the label "Tax Reg. No." and a colon are printed; with "N"
                ' all three are blanked, so the whole line disappears.
                dthospital = oHocData.RetrieveAsDt(crHoc)
                If dthospital.Rows(0).Item("Mhc_Gst").ToString <> "N" Then
                    strlstrHTML = strlstrHTML.Replace("[HocTinValue]", dthospital.Rows(0).Item("Mhc_Gstin").ToString)
                    strlstrHTML = strlstrHTML.Replace("[HocTin]", "Tax Reg. No.")
                    strlstrHTML = strlstrHTML.Replace("[HocCol]", ":")
                Else
                    strlstrHTML = strlstrHTML.Replace("[HocTinValue]", "")
                    strlstrHTML = strlstrHTML.Replace("[HocTin]", "")
                    strlstrHTML = strlstrHTML.Replace("[HocCol]", "")
                End If

                '*******************************************
                Dim strCancel As String = ""
                ' A cancelled return has "CANCELLED" appended to the bill-type caption after two
                ' spaces, for example "CASH BILL  CANCELLED".
                If dtMedRet.Rows(0).Item("MRC_CANCEL").ToString = "Y" Then


                    strCancel = "CANCELLED"
                End If

                Dim strType As String = dtMedRet.Rows(0).Item("MRC_CACR").ToString
                If strType = "O" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "OP CREDIT BILL  " & strCancel)
                ElseIf strType = "C" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "CASH BILL  " & strCancel)
                ElseIf strType = "R" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "CREDIT BILL  " & strCancel)
                ElseIf strType = "M" Then

                    ' For complimentary bills, a non-blank "Charity" configuration value replaces
                    ' the default caption text.
                    Dim CharityTitle As String = _genfun.GetConfiguration("Charity")
                    If CharityTitle.Trim <> "" Then
                        strlstrHTML = strlstrHTML.Replace("[Billtype]", CharityTitle & "  " & strCancel)
                    Else
                        strlstrHTML = strlstrHTML.Replace("[Billtype]", "COMPLIMENTARY BILL  " & strCancel)
                    End If

                ElseIf strType = "I" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "IP CREDIT BILL  " & strCancel)
                End If

                '********************Print CAPTION START******************************

                Dim drRole As DataTable
                Dim objBum As New MenuBLL
                drRole = New DataTable
                Dim blnPrintOption As Boolean = False
                ' Loads the user's menu rights. Holding the item ALLOW_ORIGINAL_BILL_PRINT
                ' suppresses the duplicate marker on reprints.
                drRole = objBum.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                If drRole.Rows.Count > 0 Then
                    For i As Integer = 0 To drRole.Rows.Count - 1
                        If drRole.Rows(i).Item("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            blnPrintOption = True
                        End If
                    Next
                End If
                Dim prn As Integer


                ' The stored print count is read before this print is recorded. Any value above 1
                ' marks a reprint. For example, a stored count of 2 prints "Duplicate Bill" for a
                ' user without the right and nothing for one with it.
                prn = oMedRet.GetPrintCount(billslno)
                Dim strDuplicate As String = ""

                If prn > 1 Then
                    If blnPrintOption = False Then
                        strlstrHTML = strlstrHTML.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        strlstrHTML = strlstrHTML.Replace("[DuplicateBill]", "")
                    End If
                Else
                    strlstrHTML = strlstrHTML.Replace("[DuplicateBill]", "")
                End If

                Dim strcactype As String = dtMedRet.Rows(0).Item("MRC_CACR").ToString
                If strcactype = "O" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "OP CREDIT BILL  " & strCancel)
                ElseIf strcactype = "C" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "CASH BILL  " & strCancel)
                ElseIf strcactype = "R" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "CREDIT BILL  " & strCancel)
                ElseIf strcactype = "M" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "COMPLIMENTARY BILL  " & strCancel)
                ElseIf strcactype = "I" Then
                    strlstrHTML = strlstrHTML.Replace("[Billtype]", "IP CREDIT BILL  " & strCancel)
                End If

                ' Only credit (R) and IP credit (I) returns show a customer name. A null name, and
                ' every other type, prints the literal "0" in [Cusname].
                If dtMedRet.Rows(0).Item("MRC_CACR").ToString = "R" Then
                    If Not IsDBNull(dtMedRet.Rows(0).Item("CUC_NAME")) Then
                        If blnupershow = True Then
                            strlstrHTML = strlstrHTML.Replace("[Cusname]", StrConv(dtMedRet.Rows(0).Item("CUC_NAME").ToString, VbStrConv.Uppercase))
                        Else
                            strlstrHTML = strlstrHTML.Replace("[Cusname]", dtMedRet.Rows(0).Item("CUC_NAME").ToString)
                        End If

                    Else
                        strlstrHTML = strlstrHTML.Replace("[Cusname]", "0")
                    End If
                ElseIf dtMedRet.Rows(0).Item("MRC_CACR") = "I" Then
                    If Not IsDBNull(dtMedRet.Rows(0).Item("cuc_name")) Then
                        If blnupershow = True Then
                            strlstrHTML = strlstrHTML.Replace("[Cusname]", StrConv(dtMedRet.Rows(0).Item("CUC_NAME").ToString, VbStrConv.Uppercase))
                        Else
                            strlstrHTML = strlstrHTML.Replace("[Cusname]", dtMedRet.Rows(0).Item("cuc_name").ToString)
                        End If

                    Else
                        strlstrHTML = strlstrHTML.Replace("[Cusname]", "0")
                    End If
                Else
                    strlstrHTML = strlstrHTML.Replace("[Cusname]", "0")
                End If

                ' Bed and nursing station are filled only when BMC_IPOP trims to exactly "IP". A
                ' value of "I" chooses the IP item layout above but still prints "0" here, as
                ' outpatients do.
                If dtMedRet.Rows(0).Item("BMC_IPOP").ToString.Trim = "IP" Then
                    strlstrHTML = strlstrHTML.Replace("[BED]", dtMedRet.Rows(0).Item("BDC_NO").ToString)
                    If blnupershow = True Then
                        strlstrHTML = strlstrHTML.Replace("[NURSTATION]", StrConv(dtMedRet.Rows(0).Item("NSC_DESC").ToString, VbStrConv.Uppercase))
                    Else
                        strlstrHTML = strlstrHTML.Replace("[NURSTATION]", dtMedRet.Rows(0).Item("NSC_DESC").ToString)
                    End If
                Else
                    strlstrHTML = strlstrHTML.Replace("[BED]", "0")
                    strlstrHTML = strlstrHTML.Replace("[NURSTATION]", "0")
                End If
                Dim dbltotal As Decimal = 0
                Dim dblVat As Decimal = 0
                Dim dblprardisc As Decimal = 0
                Dim dblDiscount As Decimal = 0
                Dim dblIGST As Double = 0


                '********************************item list****************************


                stritems.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & printtable.TableStyle & "'>")
                ' The header row emits one th for each visible field, in template order. The
                ' field's own header style comes before the table's default cell style.
                stritems.AppendLine("<thead>")
                stritems.AppendLine("      <tr style='" & printtable.HeaderRowStyle & "' >")
                For Each printfield In printtable.Fields
                    If printfield.Visible Then
                        stritems.AppendLine("        <th style='" & printfield.HeaderStyle & printtable.HeaderDefaultCellStyle & "'>" & printfield.Title & "</th>")
                    End If
                Next
                stritems.AppendLine("      </tr>")
                stritems.AppendLine("     </thead>")
                stritems.AppendLine("     <tbody >")
                ' Select() with no filter returns every row. Each row becomes one table row, plus
                ' an optional sub-detail row, and adds into the running totals.
                For Each drMedRet As DataRow In dtMedRet.Select

                    dbDisamt = Convert.ToDouble(drMedRet.Item("detldiscamt"))

                    decLineAmt = Convert.ToDouble(drMedRet.Item("detlmrnamount"))

                    ' Line amount = gross line amount - line discount + sale tax, where the tax is
                    ' formatted to decimalCount places (0 when blank) and converted back to
                    ' Decimal. For example, 100 - 10 + 5.5 gives 95.50. This value feeds the
                    ' Amount column and the Amount footer total.
                    strtaxamt = decLineAmt - dbDisamt + IIf(drMedRet.Item("MRN_SALETAX").ToString <> "", FormatNumber(drMedRet.Item("MRN_SALETAX"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault), FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                    intsino += 1
                    stritems.AppendLine("<tr style='" & printtable.ItemRowStyle & "' >")
                    Dim irowfldscnt As Integer = 0
                    For Each printfield In printtable.Fields
                        ' Only visible fields produce cells and count toward irowfldscnt, which
                        ' later sets the colspan of the sub-detail row. A visible field whose Id
                        ' matches no Case still counts but emits no cell.
                        If printfield.Visible Then
                            irowfldscnt += 1
                            Select Case printfield.Id
                                Case "Sl#"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & intsino & "</td>")
                                Case "Category"
                                    ' Category and manufacturer text has spaces added around "&";
                                    ' description text has "<" and ">" converted to entities, so
                                    ' they print as text rather than being read as tags.
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("MCC_ALIAS").ToString.Replace("&", " & ") & "</td>")
                                Case "Description"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("ITC_DESC").ToString.Replace("<", "&lt;").Replace(">", "&gt;") & "</td>")
                                Case "Manufacturer"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("MFC_ALIAS").ToString.Replace("&", " & ") & "</td>")
                                Case "HSNCode"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("ITC_HSNCODE") & "</td>")
                                Case "BatchNo"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("ITC_BATCHNO") & "</td>")
                                Case "Expiry"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("ITD_EXPDATE") & "</td>")
                                Case "ExpiryShort"
                                    Dim dtexdate As New Date
                                    ' Parses the expiry as dd/MM/yyyy and prints it as two-digit
                                    ' month and year (MM/yy) with the invariant culture. If
                                    ' parsing fails, dtexdate is still the default Date and prints
                                    ' that date's month and year.
                                    _genfun.ConvertToDate(drMedRet.Item("ITD_EXPDATE"), dtexdate, "dd/MM/yyyy")
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & dtexdate.ToString("MM/yy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                                Case "Qty"
                                    ' FormatNumber arguments are digits, leading digit, negatives
                                    ' in parentheses and digit grouping. Quantities use 0 decimals
                                    ' and no thousands grouping.
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("retqty"), 0, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "LooseQty"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("retloose"), 0, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "Rate"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("ITN_MRP"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "RateUnit"
                                    ' Same rate as the Rate column, with the literal "/1"
                                    ' appended.
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("ITN_MRP"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "/1</td>")
                                Case "MRP"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("itn_originalmrp"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "Discount"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("detldiscamt"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                Case "Tax%"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("TXN_SALPER"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "TotalTaxAmount"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_SALETAX"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                Case "CGST%"
                                    ' GST percentages are always shown with 2 decimals, whatever
                                    ' decimalCount is, while the amounts use decimalCount.
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_CGSTPER"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                Case "CGSTAmt"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_CGSTAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                Case "SGST%"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_SGSTPER"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                Case "SGSTAmt"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_SGSTAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                Case "Amount"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(strtaxamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                Case "IGST%"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_IGSTPER"), 2, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & "</td>")
                                Case "IGSTAmt"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & FormatNumber(drMedRet.Item("MRN_IGSTAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "CGST%/Amt"
                                    ' The combined column prints the raw stored percentage
                                    ' unformatted, then "/" and the amount formatted to
                                    ' decimalCount.
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("MRN_CGSTPER") & "/" & FormatNumber(drMedRet.Item("MRN_CGSTAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                                Case "SGST%/Amt"
                                    stritems.AppendLine("<td style='" & printfield.ItemStyle & printtable.ItemDefaultCellStyle & "'>" & drMedRet.Item("MRN_SGSTPER") & "/" & FormatNumber(drMedRet.Item("MRN_SGSTAMT"), decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")

                            End Select

                        End If
                    Next
                    stritems.AppendLine("</tr>")
                    ' Sub-detail text comes from the item-list definition. When it is empty, no
                    ' second row is written for the item.
                    Dim strsubdetails As String = printtable.ItemSubDetails.ToString
                    If Not printtable.ItemSubDetails.ToString = "" Then
                        stritems.AppendLine("<tr style='" & printtable.ItemRowStyle & "' >")

                        ' The generic name always replaces [Generic], with angle brackets escaped
                        ' so they print as text.
                        strsubdetails = strsubdetails.Replace("[Generic]", drMedRet.Item("Genericname").ToString.Replace("<", "&lt;").Replace(">", "&gt;"))
                        If dtPresc.Rows.Count > 0 Then
                            ' Only the first prescription row for the item's IT_CODE is used. When
                            ' there is no match, the placeholder is blanked and its label is
                            ' removed. Removing the label calls ToUpper on the whole string, so
                            ' from that point the sub-detail text is upper case.
                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[UOM]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("UNC_DESC").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[UOM]", "")
                                strsubdetails = strsubdetails.ToUpper.Replace("UOM :", "")
                            End If

                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[STRENGTH]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("VSC_STRENGTH").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[STRENGTH]", "")
                                strsubdetails = strsubdetails.ToUpper.Replace("STRENGTH :", "")
                            End If

                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                ' Val reads the leading number of the dose quantity; for example
                                ' "2.5 ml" gives 2.5. A zero or non-numeric value blanks [DOSE]
                                ' and removes its "DOSE :" label.
                                Dim dostrength As String = Val(dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("VSN_QTY").ToString)
                                If Val(dostrength) <> 0 Then
                                    strsubdetails = strsubdetails.Replace("[DOSE]", dostrength)
                                Else
                                    strsubdetails = strsubdetails.Replace("[DOSE]", "")
                                    strsubdetails = strsubdetails.ToUpper.Replace("DOSE :", "")
                                End If

                            Else
                                strsubdetails = strsubdetails.Replace("[DOSE]", "")
                                strsubdetails = strsubdetails.ToUpper.Replace("DOSE :", "")
                            End If


                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[FREQUENCY]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("DOSAGE").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[FREQUENCY]", "")
                            End If
                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[PERIOD]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("DAYS").ToString & " " & dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("PERIOD_TYPE").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[PERIOD]", "")
                            End If
                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[ROUTE]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("MR_DESC").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[ROUTE]", "")
                                strsubdetails = strsubdetails.ToUpper.Replace("ROUTE :", "")
                            End If
                            If dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").Length > 0 Then
                                strsubdetails = strsubdetails.Replace("[REMARKS]", dtPresc.Select("IT_CODE='" & drMedRet.Item("IT_CODE") & "'").CopyToDataTable.Rows(0).Item("REMARKS").ToString)
                            Else
                                strsubdetails = strsubdetails.Replace("[REMARKS]", "")
                                strsubdetails = strsubdetails.ToUpper.Replace("REMARKS :", "")
                            End If

                            strsubdetails = strsubdetails.Replace("{", "")
                            strsubdetails = strsubdetails.Replace("}", "")
                            strsubdetails = strsubdetails.Replace("$", "<")
                            strsubdetails = strsubdetails.Replace("@@", ">")
                        Else
                            ' Without prescription data, the text between the first "{" and the
                            ' first "}" is cut out, braces included. This happens only when "{" is
                            ' not the first character. Every placeholder and its label are then
                            ' removed.
                            Dim startIndexstien As Integer = strsubdetails.IndexOf("{")
                            If startIndexstien > 0 Then
                                Dim endIndexstien As Integer = strsubdetails.IndexOf("}")
                                Dim oesubheader As String = strsubdetails.Substring(startIndexstien, endIndexstien - startIndexstien + 1).Trim
                                strsubdetails = strsubdetails.Replace(oesubheader, "")
                            End If


                            strsubdetails = strsubdetails.Replace("[UOM]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("UOM :", "")

                            strsubdetails = strsubdetails.Replace("[STRENGTH]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("STRENGTH :", "")

                            strsubdetails = strsubdetails.Replace("[FREQUENCY]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("FREQUENCY :", "")

                            strsubdetails = strsubdetails.Replace("[PERIOD]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("PERIOD :", "")

                            strsubdetails = strsubdetails.Replace("[ROUTE]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("ROUTE :", "")


                            strsubdetails = strsubdetails.Replace("[REMARKS]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("REMARKS :", "")

                            strsubdetails = strsubdetails.Replace("[DOSE]", "")
                            strsubdetails = strsubdetails.ToUpper.Replace("DOSE :", "")
                        End If
                        ' The HSN code is filled in both branches, after the prescription fields.
                        strsubdetails = strsubdetails.Replace("[HSNCODE]", drMedRet.Item("ITC_HSNCODE").ToString)

                        ' In lowercase mode the sub-detail row is proper-cased, which also undoes
                        ' the upper-casing caused by label removal. The single cell spans all
                        ' visible columns so it lines up under the item row.
                        If strlowercase = "Y" Then
                            stritems.AppendLine("<td colspan='" & irowfldscnt & "' style='" & printtable.ItemDefaultCellStyle & "'>" & StrConv(strsubdetails, VbStrConv.ProperCase) & "</td>")
                        Else
                            stritems.AppendLine("<td colspan='" & irowfldscnt & "' style='" & printtable.ItemDefaultCellStyle & "'>" & strsubdetails & "</td>")
                        End If

                        stritems.AppendLine("</tr>")
                    End If
                    ' Totals for the footer and summary: sale tax (printed as [Vat] and added to
                    ' the claimed amount), cess, discounts, gross line amounts and the three GST
                    ' components. dblDiscount holds the summed discounts, which the net amount
                    ' subtracts from gross.
                    decSaleTax += Convert.ToDouble(drMedRet.Item("MRN_SALETAX"))
                    deccess += Convert.ToDouble(drMedRet.Item("MRN_CESS"))
                    dblDiscount += Convert.ToDouble(drMedRet.Item("detldiscamt"))
                    dbltotal += Convert.ToDouble(drMedRet.Item("detlmrnamount"))
                    strtotaldisc += Convert.ToDouble(drMedRet.Item("detldiscamt"))
                    deccgstamt += Convert.ToDouble(drMedRet.Item("MRN_CGSTAMT"))
                    decsgstamt += Convert.ToDouble(drMedRet.Item("MRN_SGSTAMT"))
                    dblIGSTTotamt += Convert.ToDouble(drMedRet.Item("MRN_IGSTAMT"))
                    ' Sums the per-line amounts that include tax, for the Amount footer cell.
                    strtotalamt = strtotalamt + strtaxamt
                Next

                stritems.AppendLine("     </tbody>")

                ' When the definition asks for a subtotal row, every visible field gets one cell
                ' so the row matches the header. Rate holds the "Total" label; Discount, CGSTAmt,
                ' SGSTAmt and Amount hold the sums; all other cells are empty.
                If printtable.ItemSubTotal Then
                    stritems.AppendLine("<tr style='" & printtable.FooterRowStyle & "' >")
                    For Each printfield In printtable.Fields
                        If printfield.Visible Then
                            Select Case printfield.Id
                                Case "Rate"
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'>Total" & "</td>")
                                Case "Discount"
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'>" & FormatNumber(strtotaldisc, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "CGSTAmt"
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'>" & FormatNumber(deccgstamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "SGSTAmt"
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'>" & FormatNumber(decsgstamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case "Amount"
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'>" & FormatNumber(strtotalamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False) & "</td>")
                                Case Else
                                    stritems.AppendLine("<td style='" & printfield.FooterStyle & printtable.FooterDefaultCellStyle & "'></td>")
                            End Select
                        End If
                    Next
                    stritems.AppendLine("</tr>")
                End If
                stritems.AppendLine("     </table>")
                ' The finished table replaces [Item List] only, whichever item-list definition was
                ' chosen for the layout.
                strlstrHTML = strlstrHTML.Replace("[Item List]", stritems.ToString)


                ' Net = header gross amount minus the summed line discounts, formatted to
                ' decimalCount places and parsed back, so the Decimal is already rounded. For
                ' example, 500 - 12.344 gives 487.66.
                Dim strNet As String = FormatNumber(Convert.ToDecimal(dtMedRet.Rows(0).Item("MRN_GRAMT").ToString) - dblDiscount, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                Dim decNet As Decimal = Convert.ToDecimal(strNet)
                strlstrHTML = strlstrHTML.Replace("[Net Amount]", FormatNumber(decNet, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Dim decnisAmt As Decimal
                ' The GST query parameter picks the non-insured amount rule. If it is missing or
                ' not "V", the stored value is used, with 0 for null. With "V", a credit (R)
                ' return that has an empty SC_CODE prints 0.
                If Not IsNothing(Request("GST")) Then
                    If Request("GST").ToString <> "V" Then
                        decnisAmt = Convert.ToDecimal(IIf(IsDBNull(dtMedRet.Rows(0).Item("nonisured")), "0.00", dtMedRet.Rows(0).Item("nonisured").ToString))
                    Else
                        decnisAmt = Convert.ToDecimal(IIf(IsDBNull(dtMedRet.Rows(0).Item("nonisured")), "0.00", dtMedRet.Rows(0).Item("nonisured").ToString))
                        If dtMedRet.Rows(0).Item("MRC_CACR").ToString = "R" AndAlso dtMedRet.Rows(0).Item("SC_CODE").ToString = "" Then
                            decnisAmt = 0
                        End If
                    End If
                Else
                    decnisAmt = Convert.ToDecimal(IIf(IsDBNull(dtMedRet.Rows(0).Item("nonisured")), "0.00", dtMedRet.Rows(0).Item("nonisured").ToString))
                End If
                If decnisAmt > 0 Then
                    strlstrHTML = strlstrHTML.Replace("[noninsamt]", FormatNumber(decnisAmt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    strlstrHTML = strlstrHTML.Replace("[noninsamt]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If

                ' Gross comes from the header row, not from the summed line amounts in dbltotal.
                strlstrHTML = strlstrHTML.Replace("[gross]", FormatNumber(dtMedRet.Rows(0).Item("MRN_GRAMT").ToString, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                ' The same GST parameter hides one summary section: the VAT block unless GST=V,
                ' and the GST block when GST=V.
                If Not IsNothing(Request("GST")) Then
                    If Request("GST").ToString <> "V" Then
                        strlstrHTML = strlstrHTML.Replace("[VAT_STYLE]", "style='display:none;'")
                    Else
                        strlstrHTML = strlstrHTML.Replace("[GST_STYLE]", "style='display:none;'")
                    End If
                Else
                    strlstrHTML = strlstrHTML.Replace("[VAT_STYLE]", "style='display:none;'")
                End If
                ' Summary tax figures are the per-line totals from the item loop; sale tax fills
                ' [Vat].
                strlstrHTML = strlstrHTML.Replace("[CGST]", FormatNumber(deccgstamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                strlstrHTML = strlstrHTML.Replace("[SGST]", FormatNumber(decsgstamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                strlstrHTML = strlstrHTML.Replace("[CESS]", FormatNumber(deccess, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                strlstrHTML = strlstrHTML.Replace("[Vat]", FormatNumber(decSaleTax, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))

                ' The [Discount] placeholder prints the header-level MRN_DISAMT, while the net
                ' amount above subtracts the summed line discounts.
                strlstrHTML = strlstrHTML.Replace("[Discount]", FormatNumber(dtMedRet.Rows(0).Item("MRN_DISAMT").ToString, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Dim decclaimsetAmt As Decimal

                ' The claimed amount is the header credit plus the summed sale tax and cess, and
                ' only when the credit is positive. For example, 200 + 18 + 2 gives 220. A zero or
                ' negative credit prints 0.
                decclaimsetAmt = Convert.ToDecimal(dtMedRet.Rows(0).Item("BMN_RTCREDIT").ToString)
                If decclaimsetAmt > 0 Then
                    decclaimsetAmt = decclaimsetAmt + decSaleTax + deccess
                    strlstrHTML = strlstrHTML.Replace("[ClaimedAmount]", FormatNumber(decclaimsetAmt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    strlstrHTML = strlstrHTML.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If


                ' Complimentary returns (type M) always print a payable amount of 0. The words
                ' below use the same rule.
                If strBillDetail = "M" Then
                    strlstrHTML = strlstrHTML.Replace("[Payable Amount]", FormatNumber(0, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                Else
                    strlstrHTML = strlstrHTML.Replace("[Payable Amount]", FormatNumber(dtMedRet.Rows(0).Item("RPN_FINALRTPTPAYABLE").ToString, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault))
                End If
                If dblIGSTTotamt > 0 Then
                    strlstrHTML = strlstrHTML.Replace("[IGSTAmt]", FormatNumber(dblIGSTTotamt, decimalCount, TriState.UseDefault, TriState.UseDefault, TriState.False))
                Else
                    ' With no IGST, the placeholder gets the unformatted text "0" instead of a
                    ' value padded to decimalCount places.
                    strlstrHTML = strlstrHTML.Replace("[IGSTAmt]", 0)
                End If
                ' The print timestamp uses the invariant culture, day first, with a 12-hour clock
                ' and AM/PM.
                strlstrHTML = strlstrHTML.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                ' [UserName] is the user printing now, from the session; [User] is the user
                ' recorded on the return.
                strlstrHTML = strlstrHTML.Replace("[UserName]", Session("UserName").ToString)
                strlstrHTML = strlstrHTML.Replace("[User]", dtMedRet.Rows(0).Item("USC_NAME").ToString)
                strlstrHTML = strlstrHTML.Replace("[Counter]", dtMedRet.Rows(0).Item("PCC_DESC").ToString)
                strlstrHTML = strlstrHTML.Replace("[Outlet]", dtMedRet.Rows(0).Item("OUC_DESC").ToString)
                Dim strPayableWords As String

                strPayableWords = _genfun.NumberToWords(IIf(strBillDetail = "M", 0D, CDec(dtMedRet.Rows(0).Item("RPN_FINALRTPTPAYABLE"))), decimalCount, strCurrency, strcoinnotation, strlowercase)
                strlstrHTML = strlstrHTML.Replace("[rupees]", strPayableWords)

                ' Without a claimed amount, the "Rupees :" and "Crupees :" label texts are removed
                ' along with the placeholder. The Replace is case-sensitive, so the first call
                ' does not alter "Crupees :".
                If decclaimsetAmt > 0 Then
                    Dim strclaimedrupees As String
                    strclaimedrupees = _genfun.NumberToWords(decclaimsetAmt, decimalCount, strCurrency, strcoinnotation, strlowercase)
                    strlstrHTML = strlstrHTML.Replace("[Crupees]", strclaimedrupees)
                Else
                    strlstrHTML = strlstrHTML.Replace("Rupees :", "")
                    strlstrHTML = strlstrHTML.Replace("Crupees :", "")
                    strlstrHTML = strlstrHTML.Replace("[Crupees]", "")
                End If
                ' Non-null remarks print with a "Remarks:" prefix and are proper-cased.
                If Not IsDBNull(dtMedRet.Rows(0).Item("MRC_REMARKS")) Then
                    strlstrHTML = strlstrHTML.Replace("[Remarks]", "Remarks:" & StrConv(dtMedRet.Rows(0).Item("MRC_REMARKS").ToString, VbStrConv.ProperCase))
                Else
                    strlstrHTML = strlstrHTML.Replace("[Remarks]", "")
                End If


                Dim objPDF As New PDFGenerator
                Dim strFileName As String = "MedicineReturn.pdf"
                objPDF.SourceHtmlString = strlstrHTML
                ' Renders strlstrHTML and sends it as MedicineReturn.pdf. Failure is reported
                ' through ErrorString, not by an exception from this call.
                objPDF.GenerateAndDownloadPdf(strFileName, False, False)
                If objPDF.ErrorString.Length > 0 Then
                    If objPDF.DebugMode Then
                        Dim oFs As FileStream = Nothing
                        Dim osw As StreamWriter
                        Dim strErrorPath As String
                        ' In debug mode the failing HTML is written to the Errorlog folder. The
                        ' file name carries a timestamp down to the second, so a second failure
                        ' within that second appends to the same file.
                        strErrorPath = Server.MapPath("../Errorlog/") & "PharmMedRet_" & Date.Now.ToString("dd-MM-yyyy hh-mm-ss") & ".html"
                        If Not File.Exists(strErrorPath) Then
                            oFs = File.Create(strErrorPath)
                        Else
                            oFs = File.Open(strErrorPath, FileMode.Append)
                        End If

                        osw = New StreamWriter(oFs)
                        osw.Write(strlstrHTML)
                        osw.Close()
                        oFs.Dispose()
                    End If
                    ' Throwing here skips the print-count update and the print script. The Catch
                    ' below then logs the generator's message.
                    Throw New Exception(objPDF.ErrorString)
                End If
                Dim oMedRetBll As New MedicineReturnBLL
                ' The count is read again and stored plus one, so this successful print is what
                ' later reprints are compared against by the duplicate check.
                Dim printCount As Integer = oMedRetBll.GetPrintCount(billslno)
                oMedRetBll.UpdateBillForPrint(billslno, printCount + 1)

                ' Asks the browser to print once the window has finished loading.
                RunScript(" $(window).load(function () { window.print(); });", True)
            End If

        Catch ex As Exception

            ' Logs the method name, message and request URL. The exception is not rethrown, so the
            ' caller gets no error signal.
            _genfun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

#End Region

End Class
