' Builds one pharmacy bill as HTML from a template file and sends it to the browser as an inline
' PDF. PrintBill loads pharmacy parameters and currency texts, picks the standard or B2B template,
' and reads the bill rows twice: the second read uses options taken from marker comments in the
' template. It then fills the bracketed placeholders in the template text one after another. It
' builds the item table and, when the template defines one, an HSN-wise tax table, keeping running
' totals for the summary placeholders. After writing the PDF it raises the bill's stored print
' count, which later prints read to decide on the duplicate label.
Imports Cylaza.Mediware.CAS.Domain
Imports System.IO
Imports System.Text
Imports Cylaza.Mediware.PdfGenerator
Imports System.Reflection

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' billslno is the bill serial number and is passed to every data call. All the work runs
    ''' inside one Try, so any exception is logged with the request URL and nothing more is written
    ''' to the response. The order of the placeholder steps matters because String.Replace changes
    ''' every occurrence. A later removal of label text can also cut into placeholders that have not
    ''' been filled yet, which is why each placeholder is filled before its label is stripped.
    ''' </summary>
    Private Sub PrintBill(ByVal billslno As String)
        Dim BillingBLL As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
        Dim Billdetails As New DataTable
        Dim Currencydt As DataTable
        Dim Paramdetails As DataTable
        Dim Billh As New DataTable
        Dim uomdt As DataTable
        Dim strPrint As String = ""
        Dim Printstring As New StringBuilder
        ' GrandCessTotal, Copayamt and GrantDiscount start at zero below and grow with each item
        ' row. They feed the footer cells and the [CESS], [CopaymentAnt], [Discount] and [Net
        ' Amount] placeholders.
        Dim GrandCessTotal As Decimal
        Dim Copayamt As Decimal
        Dim GrantDiscount As Decimal
        ' copay works as a flag. It becomes 1 while the header row is built, but only when the
        ' first bill row has a positive RPN_TOTCOPAYMENT. Body and footer Copay cells are written
        ' only when it is 1, so the header, body and footer keep the same number of cells.
        Dim copay As Integer
        Dim GstFlag As String
        ' charityType is True only when the parameter phc_insseparatebillprint is exactly "Y". In
        ' that case each row's Amount leaves out the line discount (detdisamt).
        Dim charityType As Boolean
        ' counter_no feeds the "Sl#" column. It is raised before each item row is rendered, so the
        ' first row prints 1.
        Dim counter_no As Integer = 0
        ' termsCode takes BMC_CACR from the first bill row. "M" sets the printed cash figure to
        ' zero (which also blanks the amount in words), and for non-IP bills it decides which
        ' terms placeholders get "0".
        Dim termsCode As String
        Dim reader As StreamReader
        ' itemSubStr is the item-table layout parsed from the template. It changes to the IP or
        ' IGST variant depending on the bill's flags, with [Item List] as the fallback.
        Dim itemSubStr As PrintTable
        Dim PrintTables As PrintTableList
        Dim b2bBillPrint As String
        'added for others
        Dim cur_str As String
        Dim coin_notation As String
        'end
        Dim PhRoomNo As String
        Dim PharmacyName As String
        Dim vatamount As Double = 0
        ' pbillprintcount is first the stored print count read before this print. It is read again
        ' just before the increment at the end of the method.
        Dim pbillprintcount As Integer
        GrandCessTotal = 0
        GrantDiscount = 0
        termsCode = ""
        Copayamt = 0
        ' Paramdetails starts as an empty table so that the Rows.Count checks below work even when
        ' neither pharmacy code is in the session.
        Paramdetails = New DataTable
        charityType = False
        copay = 0
        GstFlag = ""
        cur_str = ""
        coin_notation = ""
        PrintTables = New PrintTableList
        itemSubStr = New PrintTable
        uomdt = New DataTable
        Printstring.Append("")
        b2bBillPrint = "N"
        PhRoomNo = ""
        PharmacyName = ""
        Try
            ' The parameter lookup uses the PHCode session value first and falls back to
            ' CAPHOuCode. If neither is set, Paramdetails stays empty and every value taken from
            ' it keeps its default: charityType False, GstFlag empty, b2bBillPrint "N", and blank
            ' room number and pharmacy name.
            If Session("PHCode") <> Nothing Then
                Paramdetails = BillingBLL.GetParamDetails(Session("HoCode").ToString(), Session("PHCode").ToString())
            ElseIf Session("CAPHOuCode") <> Nothing Then
                Paramdetails = BillingBLL.GetParamDetails(Session("HoCode").ToString(), Session("CAPHOuCode"))
            End If

            ' Only the first currency row is used. cur_str and coin_notation are later passed to
            ' NumberToWords for the [rupees] and [Crupees] texts, and they stay empty when the
            ' table has no rows.
            Currencydt = New Cylaza.Mediware.CAS.Domain.OPBillBLL().GetCurrencyAsDt

            If Currencydt.Rows.Count > 0 Then
                cur_str = Currencydt.Rows(0)("CURRANCY") & ""
                coin_notation = Currencydt.Rows(0)("COINNOTATION") & ""
            End If

            If Paramdetails.Rows.Count > 0 Then
                ' A null phc_insseparatebillprint is treated as "N". Any value other than "Y"
                ' leaves charityType False.
                Dim insSeparateBillPrint As Object = IIf(IsDBNull(Paramdetails.Rows(0)("phc_insseparatebillprint")) = True, "N", Paramdetails.Rows(0)("phc_insseparatebillprint"))
                If insSeparateBillPrint = "Y" Then
                    charityType = True
                Else
                    charityType = False
                End If
                ' GstFlag "V" switches later steps to VAT-style output: the GSTIN label is
                ' removed, [TaxAmt] gets the total sale tax and [GSTAmt] gets 0. Any other value,
                ' including an empty one, takes the GST path with [GSTAmt] set to CGST plus SGST.
                GstFlag = Paramdetails.Rows(0)("MHC_GST").ToString
                Dim vatnumber As Object = IIf(IsDBNull(Paramdetails.Rows(0)("MHC_GSTIN")) = True, "", Paramdetails.Rows(0)("MHC_GSTIN"))
                spTitle.InnerText = ""
                ' b2bBillPrint keeps its "N" default when there is no parameter row, which always
                ' selects the standard template.
                b2bBillPrint = Paramdetails.Rows(0)("mhc_B2BBillPrint").ToString
                ' phc_add4 and PHC_NAME are kept for the [PhRoomNo] and [PharmacyName]
                ' placeholders and stay empty when there is no parameter row.
                PhRoomNo = Paramdetails.Rows(0)("phc_add4").ToString
                PharmacyName = Paramdetails.Rows(0)("PHC_NAME").ToString
            End If
            ' This first read uses default options. Its only job is to supply the customer GSTIN
            ' needed to choose the template; the rows are cleared and read again once the
            ' template's own options are known.
            Billdetails = BillingBLL.PB_BilledDetails(billslno, False, False, "")

            ' Templates are read from the Html folder under the application root that
            ' Server.MapPath("~") resolves.
            Dim templatePath As String = String.Concat(Server.MapPath("~"), "\Html\")
            Dim fileName As String = "PharmacyBillNew.htm"
            Dim CustomerGSTIN As String = ""
            ' With no bill rows the GSTIN stays empty, which forces the standard template.
            If Billdetails.Rows.Count > 0 Then
                CustomerGSTIN = Billdetails.Rows(0)("cuc_gstin").ToString()
            End If
            ' The B2B template is used only when the parameter is "Y" and the first row's
            ' cuc_gstin is not blank. For example, a parameter of "Y" with an empty GSTIN still
            ' prints PharmacyBillNew.htm.
            If b2bBillPrint = "Y" And Not (CustomerGSTIN.Trim() = "") Then
                fileName = "PharmacyBillB2B.html"
            Else
                fileName = "PharmacyBillNew.htm"
            End If

            Dim templateFileInfo As New System.IO.FileInfo(templatePath + fileName)
            reader = templateFileInfo.OpenText()
            ' The whole template is HTML-decoded before any placeholder is replaced.
            ' Entity-encoded characters in the file therefore reach the PDF generator as literal
            ' characters.
            strPrint = Server.HtmlDecode(reader.ReadToEnd)
            reader.Close()
            'Added to Bind the Items in their Alpbabetical order
            Dim PrintInAsc As Boolean = False
            ' Each marker comment found in the template becomes one argument of the second
            ' PB_BilledDetails call. This lets a template choose how its own rows are fetched
            ' without any code change.
            If strPrint.Contains("<!--[nameInAsc=Y]-->") Then
                PrintInAsc = True
            End If
            'added for 11685
            Dim returnItemInfo As Boolean = False
            ' The NotShowReturnItem marker sets returnItemInfo, which is passed unchanged as the
            ' third argument of the second read.
            If strPrint.Contains("<!--[NotShowReturnItem=Y]-->") Then
                returnItemInfo = True
            End If
            'end
            Billdetails.Clear()
            Dim lowercase As String = ""
            ' The Lowercase marker is used three ways: it is passed to the second read, it makes
            ' the sub-detail row print in proper case, and it goes to NumberToWords for the
            ' amounts in words.
            If strPrint.Contains("<!--[Lowercase=Y]-->") Then
                lowercase = "Y"
            End If
            ' This second read produces the rows that drive every placeholder, the item table, the
            ' totals and the HSN tax table below.
            Billdetails = BillingBLL.PB_BilledDetails(billslno, PrintInAsc, returnItemInfo, lowercase)
            ' The print-table layouts are parsed from the template text before any placeholder is
            ' replaced, so they see the raw template. [Item List], [Item ListIP], [Item ListIGST]
            ' and [Item Tax] are all looked up in this list.
            PrintTables = _genfun.GetPrintTable(strPrint)
            _genfun.HospitalInformation(strPrint, "")
            'Added to get the Billed UOM
            uomdt = BillingBLL.GetBilledPrescDetails(billslno, "")
            Dim uppercase As Boolean = False
            ' The Uppercase marker upper-cases the patient name, gender, address, patient type,
            ' doctor, department, nursing station, customer, insurer, policy, scheme and payment
            ' texts. Without it, the patient name is proper-cased instead.
            If strPrint.Contains("<!--[Uppercase=Y]-->") Then
                uppercase = True
            End If
            'Added for drug lic no
            If Session("PHCode") <> Nothing Then
                ' The drug licence lookup uses the same session preference as the parameter
                ' lookup. If neither code is set, Billh stays an empty table and [Drug Lic No] is
                ' left unreplaced.
                Billh = BillingBLL.GetDrugLICNo(Session("PHCode").ToString())
            ElseIf Session("CAPHOuCode") <> Nothing Then
                Billh = BillingBLL.GetDrugLICNo(Session("CAPHOuCode").ToString())
            End If

            ' Everything from here on needs at least one bill row. An empty bill writes no PDF and
            ' leaves the print count unchanged. All header placeholders read the first row.
            If Billdetails.Rows.Count > 0 Then
                termsCode = CStr(Billdetails.Rows(0)("BMC_CACR"))

                strPrint = strPrint.Replace("[Mh_Code]", Session("HoCode").ToString())

                If Billh.Rows.Count > 0 Then
                    ' [Drug Lic No] is filled from the PHD_DLDATE column of the first licence row.
                    strPrint = strPrint.Replace("[Drug Lic No]", Billh.Rows(0)("PHD_DLDATE").ToString())
                End If

                ' When a parameter row exists, [vatregno] and [currency] are filled whatever
                ' GstFlag is. Without one, the " Vat Reg No:" label and its placeholder are
                ' removed, and [GST] and [currency] stay in the text.
                If Paramdetails.Rows.Count <> 0 Then
                    If GstFlag <> "V" Then
                        strPrint = strPrint.Replace("[GST]", Paramdetails.Rows(0)("MHC_GSTIN").ToString())
                    Else
                        ' The "GSTIN" label text is removed before its placeholder. Every
                        ' occurrence of that word in the template goes, not only the label.
                        strPrint = strPrint.Replace("GSTIN", "")
                        strPrint = strPrint.Replace("[GST]", "")
                    End If
                    ' [currency] comes from the parameter row's CURRANCY column, not from the
                    ' currency table read earlier.
                    strPrint = strPrint.Replace("[currency]", Paramdetails.Rows(0)("CURRANCY").ToString())
                    strPrint = strPrint.Replace("[vatregno]", Paramdetails.Rows(0)("MHC_GSTIN").ToString())
                Else
                    strPrint = strPrint.Replace(" Vat Reg No:", "")
                    strPrint = strPrint.Replace("[vatregno]", "")
                End If
                strPrint = strPrint.Replace("[PhRoomNo]", PhRoomNo)
                strPrint = strPrint.Replace("[PharmacyName]", PharmacyName)
                strPrint = strPrint.Replace("[Patient Id]", Billdetails.Rows(0)("PT_NO").ToString())
                If uppercase Then
                    ' The patient name is SAC_ALIAS with its dots stripped, then ". ", then
                    ' HOC_PTNAME, and the whole string is case-converted. For example, alias "Mr."
                    ' and name "ABC DEF" give "MR. ABC DEF" with the Uppercase marker and "Mr. Abc
                    ' Def" without it.
                    strPrint = strPrint.Replace("[PatientName]", StrConv(String.Concat(Billdetails.Rows(0)("SAC_ALIAS").ToString().Replace(".", ""), ". ", Billdetails.Rows(0)("HOC_PTNAME").ToString()), vbUpperCase))
                Else
                    strPrint = strPrint.Replace("[PatientName]", StrConv(String.Concat(Billdetails.Rows(0)("SAC_ALIAS").ToString().Replace(".", ""), ". ", Billdetails.Rows(0)("HOC_PTNAME").ToString()), vbProperCase))
                End If
                strPrint = strPrint.Replace("[contactno]", Billdetails.Rows(0)("BMC_MOBILENO").ToString())
                Dim tokenno As Decimal
                ' A null BMN_BILLTOCKEN counts as 0. A zero token blanks both the [Token No] label
                ' placeholder and the [Token] value; a nonzero token fills the label with "Token
                ' No" and the value with the token.
                tokenno = CDec(IIf(IsDBNull(Billdetails.Rows(0)("BMN_BILLTOCKEN")) = True, 0, Billdetails.Rows(0)("BMN_BILLTOCKEN")))
                If tokenno = 0 Then
                    strPrint = strPrint.Replace("[Token No]", "")
                    strPrint = strPrint.Replace("[Token]", "")
                Else
                    strPrint = strPrint.Replace("[Token No]", "Token No")
                    strPrint = strPrint.Replace("[Token]", Billdetails.Rows(0)("BMN_BILLTOCKEN").ToString())
                End If
                strPrint = strPrint.Replace("[FinYear]", Billdetails.Rows(0)("BMC_FINYEAR").ToString())
                strPrint = strPrint.Replace("[POnumber]", Billdetails.Rows(0)("bmc_ponumber").ToString())
                strPrint = strPrint.Replace("[Ewaybillno]", Billdetails.Rows(0)("bmc_EWAYBILLNO").ToString())
                strPrint = strPrint.Replace("[Carriername]", Billdetails.Rows(0)("bmc_CARRIERNAME").ToString())
                ' genderval comes from GetGender applied to PTC_SEX and is used only inside the
                ' [Age] text.
                Dim genderval As String = GetGender(Billdetails.Rows(0)("PTC_SEX"))

                If uppercase Then
                    genderval = StrConv(genderval, vbUpperCase)
                End If

                ' The checked-by and dispensed-by names are found by looking up the stored user
                ' code through GetUsers and taking Realname. A code with no matching user, or no
                ' code at all, leaves the name blank.
                If Billdetails.Rows(0)("BMC_CHECKEDUSCODE").ToString() <> "" Then
                    Dim NsdetBll As New NSProcedureBLL
                    'changed for 34304
                    Dim UsageDt As DataTable = New DataTable
                    'end 34304
                    UsageDt = NsdetBll.GetUsers("", Billdetails.Rows(0)("BMC_CHECKEDUSCODE").ToString())
                    If UsageDt.Rows.Count > 0 Then
                        strPrint = strPrint.Replace("[CheckedBy]", UsageDt.Rows(0)("Realname").ToString())
                    Else
                        strPrint = strPrint.Replace("[CheckedBy]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[CheckedBy]", "")
                End If

                If Billdetails.Rows(0)("BMC_DISPENSEDUSCODE").ToString() <> "" Then
                    Dim NsdetBll As New NSProcedureBLL
                    'changed for 34304
                    Dim UsageDt As DataTable = New DataTable
                    'end 34304
                    UsageDt = NsdetBll.GetUsers("", Billdetails.Rows(0)("BMC_DISPENSEDUSCODE").ToString())
                    If UsageDt.Rows.Count > 0 Then
                        strPrint = strPrint.Replace("[DispensedBy]", UsageDt.Rows(0)("Realname").ToString())
                    Else
                        strPrint = strPrint.Replace("[DispensedBy]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[DispensedBy]", "")
                End If

                strPrint = strPrint.Replace("[Tin No]", Billdetails.Rows(0)("PHC_TINNUMBER").ToString())
                ' Age values are compared as strings against "0". Years are used when nonzero,
                ' then months, then days; when all three are "0" it prints "0 Y". For example,
                ' year "0" and month "7" give "7 M / " followed by the gender text.
                If Billdetails.Rows(0)("BMN_YEARAGE").ToString() <> "0" Then
                    strPrint = strPrint.Replace("[Age]", String.Concat(Billdetails.Rows(0)("BMN_YEARAGE").ToString(), " Y / ", genderval))
                ElseIf (Billdetails.Rows(0)("BMN_YEARAGE").ToString() = "0" And Billdetails.Rows(0)("BMN_MONTHAGE").ToString() <> "0") Then
                    strPrint = strPrint.Replace("[Age]", String.Concat(Billdetails.Rows(0)("BMN_MONTHAGE").ToString(), " M / ", genderval))
                ElseIf (Billdetails.Rows(0)("BMN_YEARAGE").ToString() = "0" And Billdetails.Rows(0)("BMN_MONTHAGE").ToString() = "0" And Billdetails.Rows(0)("BMN_DAYAGE").ToString() <> "0") Then
                    strPrint = strPrint.Replace("[Age]", String.Concat(Billdetails.Rows(0)("BMN_DAYAGE").ToString(), " D / ", genderval))
                Else
                    strPrint = strPrint.Replace("[Age]", String.Concat(Billdetails.Rows(0)("BMN_YEARAGE").ToString(), " Y / ", genderval))
                End If
                If uppercase Then
                    ' The two address lines are joined with a comma only when both are non-empty.
                    ' If only BMC_LOADD2 has text, just BMC_LOADD1 is printed, which is then
                    ' empty.
                    If Billdetails.Rows(0)("BMC_LOADD1").ToString() <> "" And Billdetails.Rows(0)("BMC_LOADD2").ToString() <> "" Then
                        strPrint = strPrint.Replace("[Address]", StrConv(String.Concat(Billdetails.Rows(0)("BMC_LOADD1").ToString(), ",", Billdetails.Rows(0)("BMC_LOADD2").ToString()), vbUpperCase))
                    Else
                        strPrint = strPrint.Replace("[Address]", StrConv(Billdetails.Rows(0)("BMC_LOADD1").ToString(), vbUpperCase))
                    End If
                Else
                    If Billdetails.Rows(0)("BMC_LOADD1").ToString() <> "" And Billdetails.Rows(0)("BMC_LOADD2").ToString() <> "" Then
                        strPrint = strPrint.Replace("[Address]", String.Concat(Billdetails.Rows(0)("BMC_LOADD1").ToString(), ",", Billdetails.Rows(0)("BMC_LOADD2").ToString()))
                    Else
                        strPrint = strPrint.Replace("[Address]", Billdetails.Rows(0)("BMC_LOADD1").ToString())
                    End If
                End If
                If uppercase Then
                    strPrint = strPrint.Replace("[Ptype]", StrConv(Billdetails.Rows(0)("PTC_DESC").ToString(), vbUpperCase))
                Else
                    strPrint = strPrint.Replace("[Ptype]", Billdetails.Rows(0)("PTC_DESC").ToString())
                End If


                ' [email] is always blanked; no email value is read from the bill.
                strPrint = strPrint.Replace("[email]", "")
                strPrint = strPrint.Replace("[Bill No]", Billdetails.Rows(0)("BM_NO").ToString())
                strPrint = strPrint.Replace("[Bill NoPrefix]", Billdetails.Rows(0)("BMC_billnoprefix").ToString())
                Dim strLength As Int32
                ' BMD_DATE is turned into text once for its length and once for its value. The
                ' length decides whether the time part is trimmed.
                strLength = Billdetails.Rows(0)("BMD_DATE").ToString().Length()
                Dim strDate As String
                strDate = Billdetails.Rows(0)("BMD_DATE").ToString()
                Dim strTime As String
                ' Values longer than 10 characters keep their first 16 characters and the 3
                ' starting at index 19, so Substring needs at least 22 characters. For a value
                ' laid out as dd/MM/yyyy hh:mm:ss tt, the result is "dd/MM/yyyy hh:mm" followed by
                ' two spaces and the tt part, which drops the seconds. A value of 10 or fewer
                ' characters is printed whole.
                If strLength > 10 Then
                    strTime = String.Concat(strDate.Substring(0, 16), " ", strDate.Substring(19, 3))
                Else
                    strTime = strDate
                End If
                ' [BillDateTime] prints the billdate column as it is, while [Bill Date] gets the
                ' trimmed BMD_DATE text from above.
                strPrint = strPrint.Replace("[BillDateTime]", Billdetails.Rows(0)("billdate").ToString())
                strPrint = strPrint.Replace("[Bill Date]", strTime)

                If uppercase Then
                    strPrint = strPrint.Replace("[doctor]", StrConv(Billdetails.Rows(0)("DOC_NAME").ToString(), vbUpperCase))
                    strPrint = strPrint.Replace("[department]", StrConv(Billdetails.Rows(0)("DPC_DESC").ToString(), vbUpperCase))
                Else
                    strPrint = strPrint.Replace("[doctor]", Billdetails.Rows(0)("DOC_NAME").ToString())
                    strPrint = strPrint.Replace("[department]", Billdetails.Rows(0)("DPC_DESC").ToString())
                End If
                ' The doctor's qualification and registration number are printed without the
                ' Uppercase conversion that the doctor name gets.
                strPrint = strPrint.Replace("[DoctorQual]", Billdetails.Rows(0)("DOC_QUAL").ToString())
                strPrint = strPrint.Replace("[DrRegNo]", Billdetails.Rows(0)("DOC_REGNO").ToString())

                Dim PH As New Cylaza.Mediware.CAS.Domain.PharmacyBLL
                Dim UserDt As New DataTable
                Dim menu As New Cylaza.Mediware.CAS.Domain.MenuBLL
                Dim isallow As Boolean = False
                ' isallow becomes True when any of the user's "PB"/"S" menu entries has
                ' CMENU_UNIQUEID ALLOW_ORIGINAL_BILL_PRINT. That permission suppresses the
                ' duplicate label.
                UserDt = menu.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                If UserDt.Rows.Count > 0 Then
                    For k As Integer = 0 To UserDt.Rows.Count - 1
                        If UserDt.Rows(k)("CMENU_UNIQUEID").ToString() = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            isallow = True
                        End If
                    Next
                End If
                ' The count is read before this print's own increment, which happens at the end of
                ' the method. A count of 2 without the permission prints "Duplicate Bill"; with
                ' the permission, or with a count of 1 or less, the placeholder is blanked.
                pbillprintcount = BillingBLL.GetPrintCount(billslno)
                If (pbillprintcount > 1) Then
                    If isallow = False Then
                        strPrint = strPrint.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        strPrint = strPrint.Replace("[DuplicateBill]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[DuplicateBill]", "")

                End If
                Dim cancelStatus As String = ""

                ' The request value under the key "cancelStaus" must be exactly "Y" to add
                ' "CANCELLED" after the bill type.
                If Request("cancelStaus") = "Y" Then
                    cancelStatus = "CANCELLED"
                End If
                ' The bill-type text is chosen by BMC_CACR. For "M", the "Charity" configuration
                ' value is used when it is not blank, otherwise "COMPLIMENTARY BILL". Codes not
                ' listed here leave [Billtype] unreplaced.
                Select Case Billdetails.Rows(0)("BMC_CACR").ToString()
                    Case "O"
                        strPrint = strPrint.Replace("[Billtype]", String.Concat("OP CREDIT BILL  ", cancelStatus))
                    Case "C"
                        strPrint = strPrint.Replace("[Billtype]", String.Concat("CASH BILL  ", cancelStatus))
                    Case "R"
                        strPrint = strPrint.Replace("[Billtype]", String.Concat("CREDIT BILL  ", cancelStatus))
                    Case "M"
                        Dim charity As String = _genfun.GetConfiguration("Charity")
                        If charity.Trim() <> "" Then
                            strPrint = strPrint.Replace("[Billtype]", String.Concat(charity, "  ", cancelStatus))
                        Else
                            strPrint = strPrint.Replace("[Billtype]", String.Concat("COMPLIMENTARY BILL  ", cancelStatus))
                        End If
                    Case "I"
                        strPrint = strPrint.Replace("[Billtype]", String.Concat("IP CREDIT BILL  ", cancelStatus))
                End Select

                ' For "R" bills, [Cusname] becomes " - " plus CUC_NAME. Every other bill uses
                ' b2bcuc_name, or an empty string when that is null.
                If Billdetails.Rows(0)("BMC_CACR").ToString() = "R" Then
                    If uppercase Then
                        strPrint = strPrint.Replace("[Cusname]", String.Concat(" - ", StrConv(Billdetails.Rows(0)("CUC_NAME").ToString(), vbUpperCase)))
                    Else
                        strPrint = strPrint.Replace("[Cusname]", String.Concat(" - ", Billdetails.Rows(0)("CUC_NAME").ToString()))
                    End If
                Else
                    strPrint = strPrint.Replace("[Cusname]", IIf(IsDBNull(Billdetails.Rows(0)("b2bcuc_name")) = True, "", Billdetails.Rows(0)("b2bcuc_name")))
                End If
                strPrint = strPrint.Replace("[department]", Billdetails.Rows(0)("DPC_DESC").ToString())

                ' A bill counts as IP when BMC_IPOP, trimmed, is "I" or "IP". For other bills the
                ' bed label is removed only if the template spells it exactly " Bed No " and
                ' ":[bed]".
                If Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "I" Or Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "IP" Then
                    strPrint = strPrint.Replace("[bed]", Billdetails.Rows(0)("BDC_NO").ToString())
                Else
                    strPrint = strPrint.Replace(" Bed No ", "")
                    strPrint = strPrint.Replace(":[bed]", "")
                End If

                ' The nursing station follows the same IP test. For OP bills, the "Nursing
                ' Station" text and ":[NURSTATION]" are removed.
                If Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "I" Or Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "IP" Then
                    If uppercase Then
                        strPrint = strPrint.Replace("[NURSTATION]", StrConv(Billdetails.Rows(0)("NSC_DESC").ToString(), vbUpperCase))
                    Else
                        strPrint = strPrint.Replace("[NURSTATION]", Billdetails.Rows(0)("NSC_DESC").ToString())
                    End If
                Else
                    strPrint = strPrint.Replace("Nursing Station", "")
                    strPrint = strPrint.Replace(":[NURSTATION]", "")
                End If

                ' A null department becomes "", so the test below also removes the " Department :"
                ' label when the department is missing.
                Dim departstr As Object = IIf(IsDBNull(Billdetails.Rows(0)("DPC_DESC")) = True, "", Billdetails.Rows(0)("DPC_DESC"))
                If uppercase Then
                    departstr = StrConv(departstr, vbUpperCase)
                End If
                If departstr = "" Then
                    strPrint = strPrint.Replace(" Department :", "")
                    strPrint = strPrint.Replace("[department]", "")
                Else
                    strPrint = strPrint.Replace("[department]", departstr)
                End If

                ' The requested outlet comes from the first uomdt row. An empty OUC_DESC removes
                ' "Requested Outlet :". When uomdt has no rows, "Requested Outlet" and
                ' ":[ReqOutlet]" are removed as two separate pieces instead.
                If uomdt.Rows.Count > 0 Then
                    If uomdt.Rows(0)("OUC_DESC").ToString() <> "" Then
                        strPrint = strPrint.Replace("[ReqOutlet]", uomdt.Rows(0)("OUC_DESC"))
                    Else
                        strPrint = strPrint.Replace("Requested Outlet :", "")
                        strPrint = strPrint.Replace("[ReqOutlet]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("Requested Outlet", "")
                    strPrint = strPrint.Replace(":[ReqOutlet]", "")
                End If
                ' payType starts as "OP Credit" for "O" bills. A positive cash amount replaces
                ' that with "Cash", and card, cheque and credit are then added with " & ". For
                ' example, an "O" bill with cash 0, card 50 and credit 20 gives "OP Credit & Card
                ' & Credit".
                Dim payType As String = ""
                ' If anything in this block throws, payType keeps whatever it had built so far and
                ' [CardCredit] is still filled with it.
                Try
                    If Billdetails.Rows.Count > 0 Then
                        If Billdetails.Rows(0)("Bmc_Cacr").ToString() = "O" Then
                            payType = "OP Credit"
                        End If
                    End If
                    If Val(Billdetails.Rows(0)("Bmn_Cash")) > 0 Then
                        payType = "Cash"
                    End If
                    If Val(Billdetails.Rows(0)("Bmn_Card")) > 0 Then
                        payType = IIf(payType <> "", payType & " & Card", "Card")
                    End If
                    If Val(Billdetails.Rows(0)("Bmn_Cheque")) > 0 Then
                        payType = IIf(payType <> "", payType & " & Cheque", "Cheque")
                    End If
                    If Val(Billdetails.Rows(0)("Bmn_Credit")) > 0 Then
                        payType = IIf(payType <> "", payType & " & Credit", "Credit")
                    End If
                    If uppercase Then
                        payType = StrConv(payType, vbUpperCase)
                    End If
                Catch ex As Exception

                End Try
                strPrint = strPrint.Replace("[CardCredit]", payType)
                ' A non-empty Bmc_Empcode prints the "Employee Name" label and ":" plus EmpName. A
                ' null EmpName prints just ":".
                Dim bmcempcode As String = IIf(IsDBNull(Billdetails.Rows(0)("Bmc_Empcode")) = True, "", Billdetails.Rows(0)("Bmc_Empcode"))
                If bmcempcode <> "" Then
                    strPrint = strPrint.Replace("[StaffCredit]", "Employee Name")
                    strPrint = strPrint.Replace("[StaffName]", ":" & IIf(IsDBNull(Billdetails.Rows(0)("EmpName")) = True, "", Billdetails.Rows(0)("EmpName")))
                Else
                    strPrint = strPrint.Replace("[StaffCredit]", "")
                    strPrint = strPrint.Replace("[StaffName]", "")
                End If
                ' IP bills prefer [Item ListIP] and fall back to [Item List]. Indent details come
                ' from GetMedRequestDetails using the bill serial and patient number; when there
                ' is no indent row, [Indent No] becomes 0 and the date and name are blanked.
                If Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "I" Or Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "IP" Then
                    itemSubStr = PrintTables.GetPrintTable("[Item ListIP]")
                    If IsNothing(itemSubStr) Then
                        itemSubStr = PrintTables.GetPrintTable("[Item List]")
                    End If
                    Dim Indcurrdt As New DataTable
                    Indcurrdt = BillingBLL.GetMedRequestDetails(Billdetails.Rows(0)("BMC_SLNO").ToString(), Billdetails.Rows(0)("PT_NO").ToString())
                    If Indcurrdt.Rows.Count > 0 Then
                        strPrint = strPrint.Replace("[Indent Date]", Indcurrdt.Rows(0)("DRD_date").ToString())
                        strPrint = strPrint.Replace("[Indent No]", Indcurrdt.Rows(0)("DR_SLNO").ToString())
                        strPrint = strPrint.Replace("[Indent By]", Indcurrdt.Rows(0)("usc_name").ToString())
                    Else
                        strPrint = strPrint.Replace("[Indent Date]", "")
                        strPrint = strPrint.Replace("[Indent No]", 0)
                        strPrint = strPrint.Replace("[Indent By]", "")
                    End If
                    ' On IP bills, the OP, credit and complimentary terms placeholders are set to
                    ' "0", which leaves [IPTERMS] untouched.
                    strPrint = strPrint.Replace("[OPTERMS]", 0)
                    strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                    strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                Else
                    strPrint = strPrint.Replace("[Indent Date]", "")
                    strPrint = strPrint.Replace("[Indent No]", 0)
                    strPrint = strPrint.Replace("[Indent By]", "")
                    strPrint = strPrint.Replace("[IPTERMS]", 0)
                    itemSubStr = PrintTables.GetPrintTable("[Item List]")
                    ' On non-IP bills, termsCode "M" sets only [CREDITTERMS] to "0" and "R" sets
                    ' only [COMPLTERMS]. Any other code sets both, leaving [OPTERMS] untouched.
                    If termsCode = "M" Then
                        strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                    ElseIf termsCode = "R" Then
                        strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                    Else
                        strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                        strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                    End If
                End If
                ' An IGST bill overrides the table chosen above with [Item ListIGST] when the
                ' template has it. If the template defines none of these tables, itemSubStr is
                ' Nothing and the table-building line below throws into the outer Catch, so no PDF
                ' is written.
                If Billdetails.Rows(0)("BMC_IGSTBILL").ToString() = "Y" Then
                    itemSubStr = PrintTables.GetPrintTable("[Item ListIGST]")
                    If IsNothing(itemSubStr) Then
                        itemSubStr = PrintTables.GetPrintTable("[Item List]")
                    End If
                ElseIf Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "I" Or Billdetails.Rows(0)("BMC_IPOP").ToString().Trim() = "IP" Then
                    itemSubStr = PrintTables.GetPrintTable("[Item ListIP]")
                    If IsNothing(itemSubStr) Then
                        itemSubStr = PrintTables.GetPrintTable("[Item List]")
                    End If
                End If
                'Prepare the DataGrid
                Printstring.AppendLine(String.Concat("<table id='tblproList'  cellspacing='0' cellpadding='2' style='", itemSubStr.TableStyle, "'>"))
                ' The header row has one th for each visible field, in template order, and every
                ' body and footer row below walks the same field list. This keeps the columns
                ' aligned as long as each branch writes exactly one cell per visible field.
                Printstring.AppendLine("<thead>")
                Printstring.AppendLine(String.Concat("      <tr style='", itemSubStr.HeaderRowStyle, "' >"))
                For Each printField As PrintField In itemSubStr.Fields

                    If (printField.Visible) Then

                        Select Case printField.Id
                            Case "Copay"
                                If Convert.ToDouble(Billdetails.Rows(0)("RPN_TOTCOPAYMENT")) > 0 Then
                                    copay = 1
                                    Printstring.AppendLine(String.Concat("        <th style='", printField.HeaderStyle, itemSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                End If
                            Case "DescriptionWithRiskIndication"
                                ' DescriptionWithRiskIndication always shows the heading
                                ' "Description", because its Title holds the "~"-separated risk
                                ' labels rather than a caption.
                                Printstring.AppendLine(String.Concat("        <th style='", printField.HeaderStyle, itemSubStr.HeaderDefaultCellStyle, "'>Description</th>"))
                            Case Else
                                Printstring.AppendLine(String.Concat("        <th style='", printField.HeaderStyle, itemSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                        End Select

                    End If
                Next

                Printstring.AppendLine("      </tr>")
                Printstring.AppendLine("     </thead>")
                Printstring.AppendLine("     <tbody >")
                Dim GrandTaxableAmount As Double = 0
                Dim cgst As Double = 0
                Dim sgst As Double = 0
                Dim tottaxamount As Double = 0
                Dim GrandNetAmount As Double = 0
                Dim GrandIgstTotal As Double = 0
                Dim HSNCodeDetails As New List(Of String)
                Dim catColSpan As Integer
                ' Select() without a filter returns every row. Each bill row produces one item tr,
                ' plus a second tr when the layout has sub-detail text.
                For Each dr As DataRow In Billdetails.Select()
                    Dim med_rate As String = "0"
                    Dim med_looseRate As String = "0"
                    counter_no = counter_no + 1

                    ' HSN codes are collected once per row, including repeats. Distinct() later
                    ' turns them into one tax-table row per code, and rows with an empty code are
                    ' left out.
                    If dr("ITC_HSNCODE").ToString() <> "" Then
                        HSNCodeDetails.Add(dr("ITC_HSNCODE").ToString())
                    End If
                    ' Line value depends on itc_mrpType. "N" gives MRP × qty, e.g. 12.50 × 4 =
                    ' 50.00. "B" gives MRP ÷ pack ÷ strip × qty, e.g. 300 ÷ 10 ÷ 10 × 5 = 15.00.
                    ' Anything else gives MRP ÷ strip × qty, e.g. 100 ÷ 10 × 3 = 30.00. The result
                    ' is rounded to decimalCount as text.
                    If dr("itc_mrpType") = "N" Then
                        med_rate = FormatNumber((Convert.ToDouble(dr("ITN_MRP")) * Convert.ToDouble(dr("BDN_QTY"))), decimalCount)
                    ElseIf dr("itc_mrpType") = "B" Then
                        med_rate = FormatNumber((Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString())), decimalCount)
                    Else
                        med_rate = FormatNumber((Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_QTY").ToString())), decimalCount)
                    End If
                    Dim brkqty As Integer = 0
                    ' A breakable item whose break quantity is zero or negative is divided by 1
                    ' instead, so the loose-rate division below does not divide by zero.
                    ' Non-breakable items take the stored value, but their loose rate is never
                    ' computed.
                    If dr("PBC_ITC_BREAKABLE") = "Y" And Convert.ToDecimal(dr("PBN_ITN_BREAKQTY")) <= 0 Then
                        brkqty = 1
                    Else
                        brkqty = dr("PBN_ITN_BREAKQTY")
                    End If 'added on 16-09-2013 to prevent the loose qty is 0
                    ' Loose quantities are priced only for breakable items with BDN_LOOSE not "0",
                    ' using the same mrpType split divided by brkqty. For example, type "N" with
                    ' MRP 20, brkqty 10 and loose 3 gives 20 ÷ 10 × 3 = 6.00.
                    If dr("BDN_LOOSE") <> "0" And dr("PBC_ITC_BREAKABLE") = "Y" Then
                        If dr("itc_mrpType") = "N" Then
                            med_looseRate = FormatNumber((Convert.ToDouble(dr("ITN_MRP") / brkqty) * Convert.ToDouble(dr("BDN_LOOSE"))), decimalCount)
                        ElseIf dr("itc_mrpType") = "B" Then
                            med_looseRate = FormatNumber((Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_PACK")) / Convert.ToDouble(dr("ITN_STRIP")) / brkqty * Convert.ToDouble(dr("BDN_LOOSE").ToString())), decimalCount)
                        Else
                            med_looseRate = FormatNumber(((Convert.ToDouble(dr("ITN_MRP")) / Convert.ToDouble(dr("ITN_STRIP")) * Convert.ToDouble(dr("BDN_LOOSE").ToString())) / brkqty), decimalCount)
                        End If
                    Else
                        med_looseRate = 0
                    End If
                    Dim netamount As Decimal = 0

                    If charityType Then
                        ' For example, a rate of 30.00, loose 6.00, sale tax 1.80 and discount
                        ' 2.00 give 37.80 when charityType is True and 35.80 when it is False.
                        netamount = Convert.ToDecimal(med_rate) + Convert.ToDecimal(med_looseRate) + Convert.ToDouble(dr("BMN_SALETAX"))
                    Else
                        netamount = Convert.ToDecimal(med_rate) + Convert.ToDecimal(med_looseRate) + Convert.ToDouble(dr("BMN_SALETAX")) - Convert.ToDouble(dr("detdisamt"))
                    End If

                    Printstring.AppendLine(String.Concat("<tr style='", itemSubStr.ItemRowStyle, "' >"))
                    ' catColSpan counts the visible fields in this row. It is reset for every
                    ' item, and the sub-detail cell uses it as its colspan so it spans the whole
                    ' row.
                    catColSpan = 0
                    For Each printField As PrintField In itemSubStr.Fields
                        If (printField.Visible) Then


                            catColSpan = catColSpan + 1
                            Select Case printField.Id
                                Case "Sl#"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", counter_no, "</td>"))

                                Case "Category"
                                    ' Category and manufacturer aliases only get spaces around
                                    ' "&"; angle brackets are not escaped here as they are in the
                                    ' description columns.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("MCC_ALIAS").ToString().Replace("&", " & "), "</td>"))

                                Case "Manufacturer"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("MFC_ALIAS").ToString().Replace("&", " & "), "</td>"))

                                Case "Description"
                                    ' Description text has its angle brackets escaped, so item
                                    ' names with < or > print as text rather than being read as
                                    ' markup.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), "</td>"))
                                Case "DescriptionWithRiskIndication"
                                    ' The field Title is split on "~" into up to four labels.
                                    ' Medtype letters R, V, H and Y add labels 0 to 3 in that
                                    ' fixed order, and a missing label is skipped. For example,
                                    ' title "a~b~c~d" with Medtype "RY" prints the description, a
                                    ' space, and "ad".
                                    Dim termsWitRiskIndic As String() = printField.Title.Split("~"c)
                                    Dim riskindications As String = If(dr("Medtype") Is DBNull.Value, "", dr("Medtype").ToString())
                                    Dim desc As String = dr("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;")
                                    Dim type As String = ""
                                    If riskindications.Contains("R") Then
                                        If termsWitRiskIndic.Length > 0 Then
                                            If Not IsDBNull(termsWitRiskIndic(0)) Then
                                                If termsWitRiskIndic(0) IsNot Nothing Then
                                                    type += termsWitRiskIndic(0)
                                                End If
                                            End If
                                        End If
                                    End If

                                    If riskindications.Contains("V") Then
                                        If termsWitRiskIndic.Length > 1 Then

                                            If Not IsDBNull(termsWitRiskIndic(1)) Then
                                                If Not termsWitRiskIndic(1) Is Nothing Then
                                                    type += termsWitRiskIndic(1)
                                                End If
                                            End If
                                        End If
                                    End If

                                    If riskindications.Contains("H") Then

                                        If termsWitRiskIndic.Length > 2 Then

                                            If Not IsDBNull(termsWitRiskIndic(2)) Then
                                                If Not termsWitRiskIndic(2) Is Nothing Then

                                                    type += termsWitRiskIndic(2)
                                                End If
                                            End If
                                        End If
                                    End If
                                    If riskindications.Contains("Y") Then

                                        If termsWitRiskIndic.Length > 3 Then

                                            If Not IsDBNull(termsWitRiskIndic(3)) Then

                                                If Not termsWitRiskIndic(3) Is Nothing Then

                                                    type += termsWitRiskIndic(3)
                                                End If
                                            End If
                                        End If
                                    End If

                                    If type <> "" Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", desc + " " + type, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", desc, "</td>"))
                                    End If
                                Case "Generic"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("Genericname").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), "</td>"))

                                Case "GenericwithBrandName"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("Genericname").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), "(", dr("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), ")</td>"))

                                Case "BrandNamewithGeneric"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", dr("ITC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), "(", dr("Genericname").ToString().Replace("<", "&lt;").Replace(">", "&gt;"), ")</td>"))
                                Case "HSNCode"
                                    ' HSN code, batch number, expiry, rack name and rack alias are
                                    ' written as the raw column values, with no escaping or
                                    ' formatting.
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("ITC_HSNCODE"), "</td>"))
                                Case "BatchNo"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("ITC_BATCHNO"), "</td>"))
                                Case "Expiry"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("ITD_EXPDATE"), "</td>"))
                                Case "Rack Name"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("RKC_DESC"), "</td>"))
                                Case "Rack Alias"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("RKC_ALIAS"), "</td>"))
                                Case "ExpiryShort"
                                    ' ExpiryShort formats the ExpiryDate column as MM/yy through
                                    ' GetDateString, while Expiry prints ITD_EXPDATE unformatted.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", _genfun.GetDateString(dr("ExpiryDate"), "MM/yy"), "</td>"))
                                Case "ApprovalCode"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("INS_PHdtlAPPROVALCODE"), "</td>"))
                                Case "Qty"
                                    ' Quantities are printed with no decimals and no digit
                                    ' grouping.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_QTY"), 0,,, TriState.False), "</td>")) 'Billing Qty
                                Case "LooseQty"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_LOOSE"), 0,,, TriState.False), "</td>")) 'Billing Qty
                                Case "Rate"
                                    'changed for 43871
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("ITN_MRP"), decimalCount,,, TriState.False), "</td>"))
                                    'end 43871
                                Case "Gross"
                                    'changed for 43871
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber((dr("ITN_MRP") * dr("BDN_QTY")), decimalCount,,, TriState.False), "</td>"))
                                    'end 43871
                                Case "RateUnit"
                                    ' RateUnit prints the same MRP as Rate, followed by the
                                    ' literal "/1".
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("ITN_MRP"), decimalCount,,, TriState.False), "/1</td>"))
                                Case "MRP"
                                    ' MRP prints itn_originalmrp, while Rate, RateUnit and the
                                    ' line value are based on ITN_MRP.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("itn_originalmrp").ToString(), decimalCount,,, TriState.False), "</td>"))
                                Case "Discount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("detdisamt"), decimalCount,,, TriState.False), "</td>"))
                                Case "Copay"
                                    If copay = 1 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("detcoamt"), decimalCount,,, TriState.False), "</td>"))
                                    End If
                                Case "TaxableAmount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("TAXABLEAMT"), decimalCount,,, TriState.False), "</td>"))
                                Case "Tax%"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("TXN_SALPER"), decimalCount,,, TriState.False), "</td>"))
                                Case "TotalTaxAmount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("bmn_saletax"), decimalCount,,, TriState.False), "</td>"))
                                Case "Cess%"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("Cessperc"), decimalCount,,, TriState.False), "</td>"))
                                Case "Cess"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("bmn_Cess"), decimalCount,,, TriState.False), "</td>"))
                                Case "CGST%"
                                    ' Tax percentages are printed with two decimals and the
                                    ' default grouping, while tax amounts use decimalCount without
                                    ' grouping.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_CGSTPER"), 2,,, TriState.UseDefault), "</td>"))

                                Case "CGSTAmt"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_CGSTAMT"), decimalCount,,, TriState.False), "</td>"))

                                Case "SGST%"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_SGSTPER"), 2,,, TriState.UseDefault), "</td>"))

                                Case "SGSTAmt"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_SGSTAMT"), decimalCount,,, TriState.False), "</td>"))
                                Case "CGST%/Amt"
                                    ' The combined "%/Amt" cells print the percentage as its raw
                                    ' value and only format the amount.
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("BDN_CGSTPER")), "/"), FormatNumber(dr("BDN_CGSTAMT"), decimalCount,,, TriState.False)), "</td>"))
                                Case "SGST%/Amt"
                                    Printstring.AppendLine(String.Concat(String.Concat(String.Concat(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), itemSubStr.ItemDefaultCellStyle, "'>"), dr("BDN_SGSTPER")), "/"), FormatNumber(dr("BDN_SGSTAMT"), decimalCount,,, TriState.False)), "</td>"))
                                Case "Amount"
                                    ' Amount is the netamount computed above for this row. Its sum
                                    ' over all rows is the footer Amount total.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(netamount, decimalCount,,, TriState.False), "</td>"))
                                Case "AmountWithCess"
                                    ' AmountWithCess adds the row's bmn_Cess to netamount, e.g.
                                    ' 35.80 + 0.90 = 36.70.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(netamount + dr("bmn_Cess"), decimalCount,,, TriState.False), "</td>"))
                                Case "UOM"
                                    ' Each prescription column looks up uomdt by IT_CODE and uses
                                    ' the first matching row. An item with no prescription row
                                    ' gets an empty cell, so the column count stays the same.
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable.Rows(0)("UNC_DESC").ToString), "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "STRENGTH"
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("VSC_STRENGTH").ToString, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "FREQUENCY"
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("DOSAGE").ToString, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "PERIOD"
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        ' PERIOD joins DAYS and PERIOD_TYPE with one space.
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("DAYS").ToString, " ", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("PERIOD_TYPE").ToString, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "ROUTE"
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("MR_DESC").ToString, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "REMARKS"
                                    If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("REMARKS").ToString, "</td>"))
                                    Else
                                        Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'></td>"))
                                    End If
                                Case "IGST%"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_IGSTPER"), 2,,, TriState.UseDefault), "</td>"))

                                Case "IGSTAmt"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.ItemStyle, itemSubStr.ItemDefaultCellStyle, "'>", FormatNumber(dr("BDN_IGSTAMT"), decimalCount,,, TriState.False), "</td>"))
                            End Select
                        End If
                    Next
                    Printstring.AppendLine("</tr>")
                    'ADDED FOR SUB ITEM DETAILS
                    Dim SummaryItemDetails As String
                    ' ItemSubDetails is a per-row text pattern from the template. The sub-detail
                    ' row is written only when that pattern is not empty, with [Generic] replaced
                    ' first.
                    SummaryItemDetails = itemSubStr.ItemSubDetails.ToString()
                    If (itemSubStr.ItemSubDetails.ToString() <> "") Then
                        Printstring.AppendLine(String.Concat("<tr style='", itemSubStr.ItemRowStyle, "' >"))
                        SummaryItemDetails = SummaryItemDetails.Replace("[Generic]", dr("Genericname").ToString().Replace("<", "&lt;").Replace(">", "&gt;"))
                        ' Each ToUpper().Replace step upper-cases the whole detail text before
                        ' removing a label such as "UOM :". So once any value is missing, the rest
                        ' of the text prints in capitals, and the placeholders still match because
                        ' they are already upper case.
                        If uomdt.Rows.Count > 0 Then
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[UOM]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("UNC_DESC").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[UOM]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("UOM :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                ' The dose is VSN_QTY passed through Val, so a zero or non-numeric
                                ' value removes both the placeholder and the "DOSE :" label.
                                Dim DOSAGE As String = Val((uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("VSN_QTY").ToString)
                                If Val(DOSAGE) <> 0 Then
                                    SummaryItemDetails = SummaryItemDetails.Replace("[DOSE]", DOSAGE)

                                Else
                                    SummaryItemDetails = SummaryItemDetails.Replace("[DOSE]", "")
                                    SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("DOSE :", "")
                                End If
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[DOSE]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("DOSE :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[STRENGTH]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("VSC_STRENGTH").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[STRENGTH]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("STRENGTH :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[FREQUENCY]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("DOSAGE").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[FREQUENCY]", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[PERIOD]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("DAYS").ToString & " " & (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("PERIOD_TYPE").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[PERIOD]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("PERIOD :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[ROUTE]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("MR_DESC").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[ROUTE]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("ROUTE :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                SummaryItemDetails = SummaryItemDetails.Replace("[REMARKS]", (uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").CopyToDataTable).Rows(0)("REMARKS").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[REMARKS]", "")
                                SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("REMARKS :", "")
                            End If
                            If uomdt.Select("IT_CODE='" & dr("IT_CODE") & "'").Length > 0 Then
                                ' Here [HSNCODE] is filled only when the item has a prescription
                                ' row; otherwise it is blanked.
                                SummaryItemDetails = SummaryItemDetails.Replace("[HSNCODE]", dr("ITC_HSNCODE").ToString)
                            Else
                                SummaryItemDetails = SummaryItemDetails.Replace("[HSNCODE]", "")
                            End If
                            ' After filling, braces are stripped, "$" becomes "<" and "@@" becomes
                            ' ">", so the pattern can carry markup that survived template parsing.
                            ' This conversion happens only when uomdt has rows.
                            SummaryItemDetails = SummaryItemDetails.Replace("{", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("}", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("$", "<")
                            SummaryItemDetails = SummaryItemDetails.Replace("@@", ">")
                        Else
                            ' When uomdt is empty, the first {…} span is cut out, but only if "{"
                            ' appears after the first character. All labels are then stripped, and
                            ' the HSN code is still filled.
                            Dim cntidx As Integer = SummaryItemDetails.IndexOf("{")
                            If cntidx > 0 Then
                                Dim cntlastidx As Integer = SummaryItemDetails.IndexOf("}")
                                Dim ditemstr As String = SummaryItemDetails.Substring(cntidx, cntlastidx - cntidx + 1).Trim
                                SummaryItemDetails = SummaryItemDetails.Replace(ditemstr, "")
                            End If
                            SummaryItemDetails = SummaryItemDetails.Replace("[UOM]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("UOM :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[STRENGTH]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("STRENGTH :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[FREQUENCY]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("FREQUENCY :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[PERIOD]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("PERIOD :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[ROUTE]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("ROUTE :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[REMARKS]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("REMARKS :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[DOSE]", "")
                            SummaryItemDetails = SummaryItemDetails.ToUpper().Replace("DOSE :", "")
                            SummaryItemDetails = SummaryItemDetails.Replace("[HSNCODE]", dr("ITC_HSNCODE").ToString)
                        End If

                        ' With the Lowercase marker the detail text is proper-cased, which also
                        ' reverses the capitals introduced by the label removal above.
                        If lowercase = "Y" Then
                            'changed for 12126
                            Printstring.AppendLine(String.Concat("<td colspan='", catColSpan, "' style='", itemSubStr.ItemDefaultCellStyle, "'>", StrConv(SummaryItemDetails, vbProperCase), "</td>"))
                        Else
                            'changed for 12126
                            Printstring.AppendLine(String.Concat("<td colspan='", catColSpan, "' style='", itemSubStr.ItemDefaultCellStyle, "'>", SummaryItemDetails, "</td>"))
                        End If
                        Printstring.AppendLine("</tr>")
                    End If

                    ' These are running totals for the footer and the summary placeholders.
                    ' vatamount and tottaxamount both add BMN_SALETAX, GrandCessTotal adds the
                    ' line cess, and GrandNetAmount adds each row's Amount.
                    vatamount = vatamount + Convert.ToDouble(dr("BMN_SALETAX"))
                    GrandCessTotal = GrandCessTotal + Convert.ToDouble(dr("BMN_CESS"))
                    ' Discount, copay, CGST, SGST, taxable and IGST sums feed the footer cells,
                    ' [Discount], [CGST], [SGST], [IGSTAmt] and [GSTAmt]. The tax table works
                    ' these out again on its own through Compute.
                    GrantDiscount = GrantDiscount + Convert.ToDouble(dr("detdisamt"))
                    Copayamt = Copayamt + Convert.ToDouble(dr("detcoamt"))
                    cgst = cgst + Convert.ToDouble(dr("BDN_CGSTAMT"))
                    sgst = sgst + Convert.ToDouble(dr("BDN_SGSTAMT"))
                    tottaxamount = tottaxamount + Convert.ToDouble(dr("BMN_SALETAX"))
                    GrandNetAmount = GrandNetAmount + Convert.ToDouble(netamount)
                    GrandTaxableAmount = GrandTaxableAmount + Convert.ToDouble(dr("TAXABLEAMT"))
                    GrandIgstTotal = GrandIgstTotal + Convert.ToDouble(dr("BDN_IGSTAMT"))
                Next

                Printstring.AppendLine("        </tbody>")
                ' The footer row is added only when the layout asks for a subtotal. The "Rate"
                ' column carries the word "Total", and columns without a total get empty cells.
                If itemSubStr.ItemSubTotal Then
                    Printstring.AppendLine(String.Concat("<tr style='", itemSubStr.FooterRowStyle, "' >"))
                    For Each printField As PrintField In itemSubStr.Fields
                        If (printField.Visible) Then

                            Select Case printField.Id
                                Case "Rate"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>Total</td>"))
                                Case "Copay"
                                    If copay = 1 Then
                                        Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(Copayamt, decimalCount,,, TriState.False), "</td>"))
                                    End If
                                Case "Gross"
                                    ' The Gross footer shows the header's BMN_GRAMT, not a sum of
                                    ' the Gross cells.
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(Billdetails.Rows(0)("BMN_GRAMT").ToString(), decimalCount,,, TriState.False), "</td>"))
                                Case "Discount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(GrantDiscount, decimalCount,,, TriState.False), "</td>"))
                                Case "TaxableAmount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(GrandTaxableAmount, decimalCount,,, TriState.False), "</td>"))
                                Case "TotalTaxAmount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(tottaxamount, decimalCount,,, TriState.False), "</td>"))
                                Case "CGSTAmt"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(cgst, decimalCount,,, TriState.False), "</td>"))
                                Case "SGSTAmt"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(sgst, decimalCount,,, TriState.False), "</td>"))
                                Case "Amount"
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'>", FormatNumber(GrandNetAmount, decimalCount,,, TriState.False), "</td>"))
                                Case Else
                                    Printstring.AppendLine(String.Concat("<td style='", printField.FooterStyle, itemSubStr.FooterDefaultCellStyle, "'></td>"))

                            End Select
                        End If
                    Next
                    Printstring.AppendLine("</tr>")
                End If
                Printstring.AppendLine("</table>")
                ' The finished item table replaces the [item List] placeholder in the template.
                strPrint = strPrint.Replace("[item List]", Printstring.ToString())
                Dim taxval As Double
                ' taxval = CGST + SGST and is printed as [GSTAmt] on the GST path; IGST goes
                ' separately into [IGSTAmt].
                taxval = cgst + sgst

                Dim noninsuredvalue As Decimal
                ' noninsured is rounded to decimalCount through text before it is compared and
                ' printed.
                noninsuredvalue = CType(FormatNumber(Convert.ToDecimal(Billdetails.Rows(0)("noninsured").ToString()), decimalCount,,, TriState.False), Decimal)
                If GrantDiscount > 0.0 Then
                    strPrint = strPrint.Replace("[Discount]", FormatNumber(GrantDiscount, decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[Discount]", FormatNumber(0, decimalCount,,, TriState.False))
                End If

                ' On the GST path the "Tax Amount" label and [TaxAmt] are removed. On the VAT path
                ' [GSTAmt] becomes 0 here, and [TaxAmt] is filled a few steps below.
                If GstFlag <> "V" Then


                    If taxval <> 0 Then
                        strPrint = strPrint.Replace("[GSTAmt]", FormatNumber(taxval, decimalCount,,, TriState.False))
                    Else
                        strPrint = strPrint.Replace("[GSTAmt]", FormatNumber(0, decimalCount,,, TriState.False))
                    End If


                    strPrint = strPrint.Replace("[TaxAmt]", "")
                    strPrint = strPrint.Replace("Tax Amount", "")

                Else
                    strPrint = strPrint.Replace("[GSTAmt]", 0)
                End If

                ' A positive IGST total is formatted; otherwise [IGSTAmt] becomes a bare "0"
                ' without decimals.
                If GrandIgstTotal > 0 Then
                    strPrint = strPrint.Replace("[IGSTAmt]", FormatNumber(GrandIgstTotal, decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[IGSTAmt]", 0)
                End If

                If GstFlag = "V" Then
                    strPrint = strPrint.Replace("[TaxAmt]", FormatNumber(tottaxamount, decimalCount,,, TriState.False))
                    strPrint = strPrint.Replace("[GSTAmt]", 0)
                End If


                ' [gross] comes from the header BMN_GRAMT, formatted to decimalCount.
                strPrint = strPrint.Replace("[gross]", FormatNumber(Billdetails.Rows(0)("BMN_GRAMT").ToString(), decimalCount,,, TriState.False))
                If Copayamt > 0 Then
                    strPrint = strPrint.Replace("[CopaymentAnt]", FormatNumber(Copayamt, decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[CopaymentAnt]", FormatNumber(0, decimalCount,,, TriState.False))
                End If
                ' A non-null remark is printed as "Remarks :" followed by the remark in proper
                ' case.
                If Not IsDBNull(Billdetails.Rows(0)("BMC_REMARK")) Then
                    strPrint = strPrint.Replace("[Remarks]", String.Concat("Remarks :", StrConv(Billdetails.Rows(0)("BMC_REMARK").ToString(), vbProperCase)))
                Else
                    strPrint = strPrint.Replace("[Remarks]", String.Empty)
                End If
                Dim ClaimedCreditamount As Double = 0
                ' The claimed credit is computed only when BMN_CREDIT is nonzero, as credit +
                ' BMN_SALETAXCR1 + BMN_CESSCR1. For example, 500 + 30 + 2 = 532. This figure
                ' drives the insurance block, [Received Amount], [Due Amount] and [Crupees].
                If Convert.ToDecimal(Billdetails.Rows(0)("BMN_CREDIT").ToString()) <> 0 Then
                    ClaimedCreditamount = Convert.ToDecimal(Billdetails.Rows(0)("BMN_CREDIT").ToString()) + Convert.ToDecimal(CDbl(Billdetails.Rows(0)("BMN_SALETAXCR1").ToString()) + Val(Billdetails.Rows(0)("BMN_CESSCR1").ToString()))
                End If
                ' The customer is cuc_name, or b2bcuc_name when that is empty, and an empty string
                ' when both are null.
                Dim customer As Object = IIf(IsDBNull(Billdetails.Rows(0)("cuc_name")) = True, "", Billdetails.Rows(0)("cuc_name"))
                If customer = "" Then
                    customer = IIf(IsDBNull(Billdetails.Rows(0)("b2bcuc_name")) = True, "", Billdetails.Rows(0)("b2bcuc_name"))
                End If
                If uppercase Then
                    customer = StrConv(customer, vbUpperCase)
                End If

                If customer <> "" Then
                    strPrint = strPrint.Replace("[Customer]", customer)
                    ' "[:]" is the template's separator after the customer label. It becomes ":"
                    ' when there is a customer and is removed otherwise.
                    strPrint = strPrint.Replace("[:]", ":")


                    Dim customerinsuarnce As New Cylaza.Mediware.CAS.Domain.InsuranceBLL
                    Dim gstcustomerdt As New DataTable
                    ' The address, phone and email are looked up by the bill's cu_code.
                    ' [CustomerGST] uses the GSTIN read before the template was chosen.
                    gstcustomerdt = customerinsuarnce.Getcorperate_Customer(Billdetails.Rows(0)("cu_code").ToString(), Session("HoCode"), "")
                    If gstcustomerdt.Rows.Count > 0 Then
                        strPrint = strPrint.Replace("[CustomerAddress1]", gstcustomerdt.Rows(0)("CUC_ADD1").ToString())
                        strPrint = strPrint.Replace("[CustomerAddress2]", gstcustomerdt.Rows(0)("CUC_ADD2").ToString())
                        strPrint = strPrint.Replace("[CustomerAddress3]", gstcustomerdt.Rows(0)("CUC_PHONE").ToString())
                        strPrint = strPrint.Replace("[CustomerAddress4]", gstcustomerdt.Rows(0)("CUC_EMAIL").ToString())
                        strPrint = strPrint.Replace("[CustomerGST]", CustomerGSTIN)
                    Else
                        strPrint = strPrint.Replace("[CustomerAddress1]", "")
                        strPrint = strPrint.Replace("[CustomerAddress2]", "")
                        strPrint = strPrint.Replace("[CustomerAddress3]", "")
                        strPrint = strPrint.Replace("[CustomerAddress4]", "")
                        strPrint = strPrint.Replace("[CustomerGST]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[Customer]", "")
                    strPrint = strPrint.Replace("[CustomerAddress1]", "")
                    strPrint = strPrint.Replace("[CustomerAddress2]", "")
                    strPrint = strPrint.Replace("[CustomerAddress3]", "")
                    strPrint = strPrint.Replace("[CustomerAddress4]", "")
                    strPrint = strPrint.Replace("[CustomerGST]", "")
                    ' The word "Customer" is removed only after every [Customer…] placeholder has
                    ' been replaced. Doing it earlier would turn "[Customer]" into "[]" and
                    ' "[CustomerAddress1]" into "[Address1]".
                    strPrint = strPrint.Replace("Customer", "")
                    strPrint = strPrint.Replace("[:]", "")
                End If
                Dim customerGST As String = ""
                ' The customer VAT number is handled only on the VAT path. On the GST path,
                ' [custvatregno] is left as it is.
                If GstFlag = "V" Then
                    customerGST = IIf(IsDBNull(Billdetails.Rows(0)("cuc_gstin")) = True, "", Billdetails.Rows(0)("cuc_gstin"))
                    If customerGST <> "" Then
                        strPrint = strPrint.Replace("[custvatregno]", customerGST)
                    Else
                        strPrint = strPrint.Replace("[custvatregno]", "")
                        strPrint = strPrint.Replace("Cust.Vat Reg No:", "")
                    End If
                End If
                ' Insurance details print only when the claimed credit is positive. [PolicyName]
                ' is filled from po_name when it is non-empty.
                If Convert.ToDecimal(ClaimedCreditamount) > 0 Then
                    strPrint = strPrint.Replace("[ClaimedAmount]", FormatNumber(ClaimedCreditamount, decimalCount,,, TriState.False))
                    Dim inscomp As Object = IIf(IsDBNull(Billdetails.Rows(0)("inc_desc")) = True, "", Billdetails.Rows(0)("inc_desc"))
                    If inscomp <> "" Then
                        If uppercase Then
                            strPrint = strPrint.Replace("[InsName]", StrConv(Billdetails.Rows(0)("inc_desc").ToString(), vbUpperCase))
                        Else
                            strPrint = strPrint.Replace("[InsName]", Billdetails.Rows(0)("inc_desc").ToString())
                        End If

                    Else
                        strPrint = strPrint.Replace("[InsName]", "")
                    End If
                    Dim policyname As Object = IIf(IsDBNull(Billdetails.Rows(0)("po_name")) = True, "", Billdetails.Rows(0)("po_name"))
                    If policyname <> "" Then
                        If uppercase Then
                            strPrint = strPrint.Replace("[PolicyName]", StrConv(Billdetails.Rows(0)("po_name").ToString(), vbUpperCase))
                        Else
                            strPrint = strPrint.Replace("[PolicyName]", Billdetails.Rows(0)("po_name").ToString())
                        End If
                    Else
                        strPrint = strPrint.Replace("[PolicyName]", "")
                    End If
                    Dim schemename As Object = IIf(IsDBNull(Billdetails.Rows(0)("scc_desc")) = True, "", Billdetails.Rows(0)("scc_desc"))
                    If schemename <> "" Then
                        If uppercase Then
                            strPrint = strPrint.Replace("[SchemeName]", StrConv(Billdetails.Rows(0)("scc_desc").ToString(), vbUpperCase))
                        Else
                            strPrint = strPrint.Replace("[SchemeName]", Billdetails.Rows(0)("scc_desc").ToString())
                        End If
                    Else
                        strPrint = strPrint.Replace("[SchemeName]", "")
                    End If
                Else
                    ' When there is no claim, each insurance placeholder is blanked before its
                    ' label text is removed. Otherwise removing "PolicyName" first would leave
                    ' "[]" behind.
                    strPrint = strPrint.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount,,, TriState.False))
                    strPrint = strPrint.Replace("[SchemeName]", "")
                    strPrint = strPrint.Replace("[PolicyName]", "")
                    strPrint = strPrint.Replace("[InsName]", "")
                    strPrint = strPrint.Replace("Insurance Com.", "")
                    strPrint = strPrint.Replace("[PolicyNo]", "")
                    strPrint = strPrint.Replace("PolicyNo.", "")
                    strPrint = strPrint.Replace("PolicyName", "")
                    strPrint = strPrint.Replace("Policy Name", "")
                    strPrint = strPrint.Replace("Policy No.", "")

                End If
                ' [Vat] shows the summed BMN_SALETAX whichever tax path is used.
                strPrint = strPrint.Replace("[Vat]", FormatNumber(vatamount, decimalCount,,, TriState.False))

                'added for Payslitup changes
                Dim acutalNet As String
                ' The actual net is the header gross minus the summed discount, e.g. 1000 − 50 =
                ' 950.00, rounded to decimalCount.
                acutalNet = FormatNumber(Convert.ToDecimal(Billdetails.Rows(0)("BMN_GRAMT").ToString()) - GrantDiscount, decimalCount,,, TriState.False)
                strPrint = strPrint.Replace("[ActNet Amount]", FormatNumber(Math.Round(Convert.ToDecimal(acutalNet), decimalCount), decimalCount,,, TriState.False))
                Dim strNetamt As String
                Dim Netamt As Decimal
                ' [Net Amount] = gross + sale tax + cess − discount, e.g. 1000 + 60 + 5 − 50 =
                ' 1015.00. It is built from the bill header gross and the row totals, not from the
                ' row Amounts summed in GrandNetAmount.
                strNetamt = FormatNumber(Convert.ToDecimal(Billdetails.Rows(0)("BMN_GRAMT").ToString()) + vatamount + CType(GrandCessTotal, Double) - CType(GrantDiscount, Double), decimalCount,,, TriState.False)
                Netamt = Math.Round(Convert.ToDecimal(strNetamt), decimalCount)
                strPrint = strPrint.Replace("[Net Amount]", FormatNumber(Netamt, decimalCount,,, TriState.False))

                ' The CGST, SGST and CESS totals are the running sums from the item loop.
                strPrint = strPrint.Replace("[CGST]", FormatNumber(cgst, decimalCount,,, TriState.False))
                strPrint = strPrint.Replace("[SGST]", FormatNumber(sgst, decimalCount,,, TriState.False))
                strPrint = strPrint.Replace("[CESS]", FormatNumber(GrandCessTotal, decimalCount,,, TriState.False))
                If noninsuredvalue > 0 Then
                    strPrint = strPrint.Replace("[noninsamt]", FormatNumber(noninsuredvalue, decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[noninsamt]", FormatNumber(0, decimalCount,,, TriState.False))
                End If


                ' [Payable Amount] prints RPN_FINALPTPAYABLE directly; [Cash] below starts from
                ' the same value.
                strPrint = strPrint.Replace("[Payable Amount]", FormatNumber(Convert.ToDecimal(Billdetails.Rows(0)("RPN_FINALPTPAYABLE").ToString()), decimalCount,,, TriState.False))
                Dim Duamt As Decimal = 0
                ' The received amount and the due amount apply only when there is a claim. The due
                ' amount is claim minus Crrecvd, e.g. 532 − 200 = 332. Without a claim, or when
                ' the due is not positive, the bare text "0" is printed.
                If ClaimedCreditamount > 0 Then
                    Duamt = CDec(ClaimedCreditamount - Convert.ToDouble(Billdetails.Rows(0)("Crrecvd").ToString()))
                    strPrint = strPrint.Replace("[Received Amount]", FormatNumber(Billdetails.Rows(0)("Crrecvd"), decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[Received Amount]", "0")
                End If
                If Duamt > 0 Then
                    strPrint = strPrint.Replace("[Due Amount]", FormatNumber(Duamt, decimalCount,,, TriState.False))
                Else
                    strPrint = strPrint.Replace("[Due Amount]", "0")
                End If
                Dim cashval As Decimal = 0
                cashval = CType(Billdetails.Rows(0)("RPN_FINALPTPAYABLE").ToString(), Decimal)
                ' Bills with termsCode "M" print a cash figure of 0. This also blanks [rupees],
                ' because the amount in words is built only when cashval is positive.
                If termsCode = "M" Then
                    cashval = 0
                End If
                strPrint = strPrint.Replace("[Cash]", FormatNumber(cashval, decimalCount,,, TriState.False))
                ' A null advance is printed as 0.00.
                strPrint = strPrint.Replace("[Adavnce Amount]", FormatNumber(IIf(IsDBNull(Billdetails.Rows(0)("BMN_ADVAMOUNT")) = True, "0.00", Billdetails.Rows(0)("BMN_ADVAMOUNT")), decimalCount,,, TriState.False))
                ' The session outlet fills [Outlet] first. The OUC_DESC replacement further down
                ' only affects templates where no session outlet was set.
                If Not IsNothing(Session("PHOUTLET")) Then
                    strPrint = strPrint.Replace("[Outlet]", Session("PHOUTLET").ToString())
                End If

                ' [PrintDate] is the server's current time with a 12-hour clock and AM/PM.
                strPrint = strPrint.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))
                ' [UserName] is the user who is printing, taken from the session; [User] is
                ' USC_NAME from the bill row.
                strPrint = strPrint.Replace("[UserName]", Session("UserName").ToString())
                strPrint = strPrint.Replace("[User]", Billdetails.Rows(0)("USC_NAME").ToString())
                If (cashval > 0) Then
                    ' The cash amount is spelled out by NumberToWords using the currency texts and
                    ' the Lowercase setting.
                    Dim cashtot As String = _genfun.NumberToWords(cashval, decimalCount, cur_str, coin_notation, lowercase)
                    strPrint = strPrint.Replace("[rupees]", cashtot)
                Else
                    strPrint = strPrint.Replace("[rupees]", "")
                End If

                If ClaimedCreditamount > 0 Then
                    Dim cashtotCr As String = _genfun.NumberToWords(ClaimedCreditamount, decimalCount, cur_str, coin_notation, lowercase)
                    strPrint = strPrint.Replace("[Crupees]", cashtotCr)
                Else
                    ' Without a claim, the "Rupees :" and "Crupees :" label texts are removed
                    ' along with [Crupees].
                    strPrint = strPrint.Replace("Rupees :", "")
                    strPrint = strPrint.Replace("Crupees :", "")
                    strPrint = strPrint.Replace("[Crupees]", "")
                End If
                ' The label is removed before its placeholder, which turns "[Settled Amount]" into
                ' "[]". The "[]" replacements right after clean up that leftover; the same applies
                ' to "Pending Amount".
                strPrint = strPrint.Replace("Settled Amount", "")
                strPrint = strPrint.Replace("[Settled Amount]", "")
                strPrint = strPrint.Replace("[]", "")
                strPrint = strPrint.Replace("Pending Amount", "")
                strPrint = strPrint.Replace("[Pending Amount]", "")
                strPrint = strPrint.Replace("[]", "")
                strPrint = strPrint.Replace("[Outlet]", Billdetails.Rows(0)("OUC_DESC").ToString())
                strPrint = strPrint.Replace("[Counter]", Billdetails.Rows(0)("PCC_DESC").ToString())
                ' [Billother] and [BillOtherAmt] are always blanked.
                strPrint = strPrint.Replace("[Billother]", "")
                strPrint = strPrint.Replace("[BillOtherAmt]", "")
                ' The payment split runs only when the <!--[PaymentSplit]--> marker appears after
                ' the start of the template. Otherwise both split placeholders are blanked.
                If strPrint.IndexOf("<!--[PaymentSplit]-->") > 0 Then
                    Dim paysplit As String = ""
                    Dim cassplitupdt As New DataTable
                    Dim paysplittable As String = ""
                    ' Only the first row of the payment-mode amounts is read.
                    cassplitupdt = BillingBLL.GetPaymentModewiseAmount(billslno)
                    If (cassplitupdt.Rows.Count > 0) Then
                        ' A table is built when bank, credit and cheque together are positive or a
                        ' card amount is present. Then it needs a positive cash amount, a BP_code,
                        ' or (because And binds tighter than Or) a Bkc_code together with a
                        ' positive card amount.
                        If ((Val(cassplitupdt.Rows(0)("Bank").ToString()) + Val(cassplitupdt.Rows(0)("credit").ToString()) + Val(cassplitupdt.Rows(0)("cheque").ToString()) > 0) Or Val(cassplitupdt.Rows(0)("card").ToString())) Then
                            If (Val(cassplitupdt.Rows(0)("cash").ToString()) > 0 Or cassplitupdt.Rows(0)("BP_code").ToString() <> "" Or cassplitupdt.Rows(0)("Bkc_code").ToString() <> "" And Val(cassplitupdt.Rows(0)("card").ToString()) > 0) Then
                                paysplittable = "<table id='tblpayslitup' cellspacing='0' cellpadding='2'>"
                                If (Val(cassplitupdt.Rows(0)("cash").ToString()) > 0) Then
                                    paysplittable = paysplittable + "<tr>"
                                    paysplittable = paysplittable + "<td>Cash</td>"
                                    paysplittable = paysplittable + "<td>" & FormatNumber(Val(cassplitupdt.Rows(0)("cash").ToString()), decimalCount,,, TriState.UseDefault) & "</td>"
                                    paysplittable = paysplittable + "</tr>"
                                    paysplit = paysplit & "Cash"
                                End If
                                ' Bank, credit and cheque are shown as one row with their combined
                                ' amount, e.g. 200 + 0 + 100 = 300. The row is labelled BKC_DESC,
                                ' or BPC_PAYTYPES when BKC_DESC is empty.
                                If (cassplitupdt.Rows(0)("BP_code").ToString() <> "" AndAlso (Val(cassplitupdt.Rows(0)("Bank").ToString()) + Val(cassplitupdt.Rows(0)("credit").ToString()) + Val(cassplitupdt.Rows(0)("cheque").ToString()) > 0)) Then
                                    paysplittable = paysplittable + "<tr>"
                                    paysplittable = paysplittable + "<td>" & IIf(cassplitupdt.Rows(0)("BKC_DESC").ToString() = "", cassplitupdt.Rows(0)("BPC_PAYTYPES").ToString(), cassplitupdt.Rows(0)("BKC_DESC").ToString()) & "</td>"
                                    paysplittable = paysplittable + "<td>" & FormatNumber(Val(cassplitupdt.Rows(0)("Bank").ToString()) + Val(cassplitupdt.Rows(0)("credit").ToString()) + Val(cassplitupdt.Rows(0)("cheque").ToString()), decimalCount,,, TriState.UseDefault) & "</td>"
                                    paysplittable = paysplittable + "</tr>"
                                    If paysplit <> "" Then
                                        paysplit = paysplit & ","
                                    End If
                                    paysplit = paysplit & IIf(cassplitupdt.Rows(0)("BKC_DESC").ToString() = "", cassplitupdt.Rows(0)("BPC_PAYTYPES").ToString(), cassplitupdt.Rows(0)("BKC_DESC").ToString())
                                End If
                                ' The card row is labelled BPC_PAYTYPES. paysplit collects the row
                                ' labels joined by commas, e.g. "Cash" followed by the card label.
                                If (cassplitupdt.Rows(0)("Bkc_code").ToString() <> "" And Val(cassplitupdt.Rows(0)("card").ToString()) > 0) Then
                                    paysplittable = paysplittable + "<tr>"
                                    paysplittable = paysplittable + "<td>" & cassplitupdt.Rows(0)("BPC_PAYTYPES").ToString() & "</td>"
                                    paysplittable = paysplittable + "<td>" & FormatNumber(Val(cassplitupdt.Rows(0)("card").ToString()), decimalCount,,, TriState.UseDefault) & "</td>"
                                    paysplittable = paysplittable + "</tr>"
                                    If paysplit <> "" Then
                                        paysplit = paysplit & ","
                                    End If
                                    paysplit = paysplit & cassplitupdt.Rows(0)("BPC_PAYTYPES").ToString()
                                End If
                                paysplittable = paysplittable + "</table>"
                            End If
                        End If
                        ' When the conditions above fail, paysplittable and paysplit stay empty
                        ' strings and both placeholders are blanked.
                        strPrint = strPrint.Replace("[PaySplitTable]", paysplittable)
                        strPrint = strPrint.Replace("[PaySplit]", paysplit)
                    Else
                        strPrint = strPrint.Replace("[PaySplitTable]", "")
                        strPrint = strPrint.Replace("[PaySplit]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[PaySplitTable]", "")
                    strPrint = strPrint.Replace("[PaySplit]", "")
                End If

                'Prepare the DataGrid TAX Table
                Dim PrintItemTAXSubStr As New PrintTable
                ' The HSN tax table is built only when the template defines [Item Tax]. Otherwise
                ' that placeholder is left as it is.
                PrintItemTAXSubStr = PrintTables.GetPrintTable("[Item Tax]")
                If Not IsNothing(PrintItemTAXSubStr) Then
                    Dim PrintingstringItemTax As StringBuilder
                    PrintingstringItemTax = New StringBuilder
                    PrintingstringItemTax.AppendLine(String.Concat("<table id='tblTaxList'  cellspacing='0' cellpadding='0' style='", PrintItemTAXSubStr.TableStyle, "'>"))
                    PrintingstringItemTax.AppendLine("<thead>")
                    PrintingstringItemTax.AppendLine(String.Concat("      <tr style='", PrintItemTAXSubStr.HeaderRowStyle, "' >"))
                    ' Only the listed field ids get a header cell; any other visible field is
                    ' skipped in the header, the body and the footer alike.
                    For Each printField As PrintField In PrintItemTAXSubStr.Fields

                        If (printField.Visible) Then

                            Select Case printField.Id
                                Case "HSN"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "Taxable"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "CGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))

                                Case "CGSTValue"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))

                                Case "SGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "SGSTValue"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "IGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "IGSTValue"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                                Case "Total"
                                    PrintingstringItemTax.AppendLine(String.Concat("<th style='", printField.HeaderStyle, PrintItemTAXSubStr.HeaderDefaultCellStyle, "'>", printField.Title, "</th>"))
                            End Select

                        End If
                    Next

                    PrintingstringItemTax.AppendLine("      </tr>")
                    PrintingstringItemTax.AppendLine("     </thead>")
                    PrintingstringItemTax.AppendLine("     <tbody>")
                    Dim TaxCode As List(Of String)
                    ' Distinct() gives one tax row per HSN code, in the order each code first
                    ' appears in the bill rows.
                    TaxCode = HSNCodeDetails.Distinct().ToList()
                    Dim parthsn As String
                    Dim parthsnvalue As DataRow()
                    For Each parthsn In TaxCode
                        PrintingstringItemTax.AppendLine(String.Concat("      <tr  style='", PrintItemTAXSubStr.ItemRowStyle, "'>"))
                        ' Percentages are taken from the first row with this HSN code. Amounts are
                        ' summed over all rows with that code.
                        parthsnvalue = Billdetails.Select("ITC_HSNCODE='" & parthsn & "'")
                        For Each printField As PrintField In PrintItemTAXSubStr.Fields
                            If (printField.Visible) Then

                                Select Case printField.Id
                                    Case "HSN"
                                        PrintingstringItemTax.AppendLine(String.Concat("<td style='", printField.ItemStyle, PrintItemTAXSubStr.ItemDefaultCellStyle, "'>", parthsnvalue(0)("ITC_HSNCODE").ToString, "</td>"))

                                    Case "Taxable"
                                        ' Compute sums TAXABLEAMT over the rows with this HSN
                                        ' code, e.g. 100 + 50 = 150. A null result prints 0.
                                        Dim taxabletotal As Object = Billdetails.Compute("sum(TAXABLEAMT)", "ITC_HSNCODE = '" & parthsn & "'")
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), IIf(IsDBNull(taxabletotal) = True, 0, FormatNumber(Val(taxabletotal), decimalCount,,, TriState.UseDefault)), "</td>"))
                                    Case "CGST%"
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), parthsnvalue(0)("BDN_CGSTPer").ToString, "%</td>"))
                                    Case "CGSTValue"
                                        Dim cgsttotal As Object = Billdetails.Compute("sum(BDN_CGSTAMT)", "ITC_HSNCODE = '" & parthsn & "'")
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), IIf(IsDBNull(cgsttotal) = True, 0, FormatNumber(Val(cgsttotal), decimalCount,,, TriState.UseDefault)), "</td>"))
                                    Case "SGST%"
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), parthsnvalue(0)("BDN_SGSTPer").ToString, "%</td>"))
                                    Case "SGSTValue"
                                        Dim sgsttotal As Object = Billdetails.Compute("sum(BDN_SGSTAMT)", "ITC_HSNCODE = '" & parthsn & "'")
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), IIf(IsDBNull(sgsttotal) = True, 0, FormatNumber(Val(sgsttotal), decimalCount,,, TriState.UseDefault)), "</td>"))
                                    Case "IGST%"
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), parthsnvalue(0)("BDN_IGSTPer").ToString, "%</td>"))
                                    Case "IGSTValue"
                                        Dim igsttotal As Object = Billdetails.Compute("sum(BDN_IGSTAMT)", "ITC_HSNCODE = '" & parthsn & "'")
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), IIf(IsDBNull(igsttotal) = True, 0, FormatNumber(Val(igsttotal), decimalCount,,, TriState.UseDefault)), "</td>"))
                                    Case "Total"
                                        ' Total adds the CGST, SGST and IGST sums for the code,
                                        ' e.g. 9 + 9 + 0 = 18.
                                        Dim total As Object = Billdetails.Compute("sum(BDN_CGSTAMT)+sum(BDN_SGSTAMT)+sum(BDN_IGSTAMT)", "ITC_HSNCODE = '" & parthsn & "'")
                                        PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.ItemDefaultCellStyle, "'>"), IIf(IsDBNull(total) = True, 0, FormatNumber(Val(total), decimalCount,,, TriState.UseDefault)), "</td>"))
                                End Select
                            End If
                        Next

                        PrintingstringItemTax.AppendLine("</tr>")
                    Next
                    PrintingstringItemTax.Append("</tbody>")

                    ' The footer row comes after the closing tbody, and the percentage columns in
                    ' it are left empty.
                    PrintingstringItemTax.AppendLine(String.Concat("<tr style='", PrintItemTAXSubStr.FooterRowStyle, "'>"))

                    For Each printField As PrintField In PrintItemTAXSubStr.Fields
                        If (printField.Visible) Then
                            Select Case printField.Id
                                Case "HSN"
                                    PrintingstringItemTax.AppendLine(String.Concat("<td style='", printField.ItemStyle, PrintItemTAXSubStr.FooterDefaultCellStyle, "'>", "</td>"))
                                Case "Taxable"
                                    Dim totaltaxableamtamount As Double = 0
                                    ' Footer sums cover every row whose HSN code is not null.
                                    totaltaxableamtamount = Val(Billdetails.Compute("sum(TAXABLEAMT)", "ITC_HSNCODE is not null").ToString)

                                    PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.FooterDefaultCellStyle, "'>"), IIf(IsDBNull(totaltaxableamtamount) = True, 0, FormatNumber(Val(totaltaxableamtamount), decimalCount,,, TriState.UseDefault)), "</td>"))

                                Case "CGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<td style='", printField.ItemStyle, PrintItemTAXSubStr.FooterDefaultCellStyle, "'>", "</td>"))
                                Case "CGSTValue"
                                    Dim cgstamount As Double = 0
                                    cgstamount = Val(Billdetails.Compute("sum(BDN_CGSTAMT)", "ITC_HSNCODE is not null").ToString)

                                    PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.FooterDefaultCellStyle, "'>"), IIf(IsDBNull(cgstamount) = True, 0, FormatNumber(Val(cgstamount), decimalCount,,, TriState.UseDefault)), "</td>"))
                                Case "SGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<td style='", printField.ItemStyle, PrintItemTAXSubStr.FooterDefaultCellStyle, "'>", "</td>"))
                                Case "SGSTValue"
                                    Dim sgstamount As Double = 0
                                    sgstamount = Val(Billdetails.Compute("sum(BDN_SGSTAMT)", "ITC_HSNCODE is not null").ToString)

                                    PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.FooterDefaultCellStyle, "'>"), IIf(IsDBNull(sgstamount) = True, 0, FormatNumber(Val(sgstamount), decimalCount,,, TriState.UseDefault)), "</td>"))
                                Case "IGST%"
                                    PrintingstringItemTax.AppendLine(String.Concat("<td style='", printField.ItemStyle, PrintItemTAXSubStr.FooterDefaultCellStyle, "'>", "</td>"))
                                Case "IGSTValue"
                                    Dim igstamount As Double = 0
                                    igstamount = Val(Billdetails.Compute("sum(BDN_IGSTAMT)", "ITC_HSNCODE is not null").ToString)

                                    PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.FooterDefaultCellStyle, "'>"), IIf(IsDBNull(igstamount) = True, 0, FormatNumber(Val(igstamount), decimalCount,,, TriState.UseDefault)), "</td>"))
                                Case "Total"
                                    Dim totalamount As Double = 0
                                    totalamount = Val(Billdetails.Compute("sum(BDN_CGSTAMT)+sum(BDN_SGSTAMT)+sum(BDN_IGSTAMT)", "ITC_HSNCODE is not null").ToString)

                                    PrintingstringItemTax.AppendLine(String.Concat(String.Concat(String.Concat("<td style='", printField.ItemStyle), PrintItemTAXSubStr.FooterDefaultCellStyle, "'>"), IIf(IsDBNull(totalamount) = True, 0, FormatNumber(Val(totalamount), decimalCount,,, TriState.UseDefault)), "</td>"))
                            End Select
                        End If
                    Next
                    PrintingstringItemTax.AppendLine("</tr>")
                    PrintingstringItemTax.Append("</table>")
                    ' The finished tax table replaces the [Item Tax] placeholder, which is the
                    ' last template change before rendering.
                    strPrint = strPrint.Replace("[Item Tax]", PrintingstringItemTax.ToString())
                End If

                'End of DataGrid TAX Table

                Dim printDoc As New PDFGenerator
                ' The fully filled template is handed to the PDF generator as HTML text.
                printDoc.SourceHtmlString = strPrint


                ' The file name is RES_ plus the current time down to the second. The inline
                ' disposition makes the browser show the PDF rather than save it.
                Dim fileNamePDF As String = "RES_" + System.DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & fileNamePDF)
                Response.Write(printDoc.GeneratePdfDocument(True))

                ' When the generator reports an error, both the error and the complete HTML are
                ' logged. The response has already been written by this point.
                If printDoc.ErrorString <> "" Then

                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Exception Name: " & printDoc.ErrorString, Nothing, "", "")
                    _genfun.AddToLogFile("PrintPharmacy ; Method Name : " & MethodBase.GetCurrentMethod().Name & ", Html Content: " & strPrint, Nothing, "", "")

                End If

                printDoc.DebugMode = False

                ' The print count is read again through the second PharmacyBLL instance and stored
                ' plus one, e.g. 2 becomes 3. This runs after Response.Write, even when the
                ' generator reported an error.
                If billslno <> "" Then
                    'added for 33110
                    pbillprintcount = PH.GetPrintCount(billslno)
                    PH.UpdateBillForPrint(billslno, pbillprintcount + 1)
                    'end 33110
                End If
            End If

        Catch ex As Exception
            ' Any failure above ends up here. It is logged with the method name, the message and
            ' the raw URL, and the response gets no PDF.
            _genfun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub
End Class
