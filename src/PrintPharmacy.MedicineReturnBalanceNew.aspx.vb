Imports System.IO
Imports System.Globalization
Imports System.Web.UI
Imports Cylaza.Mediware.CAS.Domain
Imports System.Data
Imports Cylaza.Mediware.PdfGenerator


Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    ''' <summary>
    ''' Builds the balance bill that remains after medicine returns for one bill. It fills the
    ''' template, writes a PDF and shows the page for printing. bmcSlno may arrive wrapped in single
    ''' quotes.
    ''' </summary>
    Private Sub PrintMedicineReturnBalanceNew(ByVal bmcSlno As String, ByVal mrcslno As String)
        ' Each call starts from fresh locals. The figures that reach the printed bill are the
        ' item-loop sums (TotTax, totdisamt, grandtotamt, totcgstamt, totsgstamt, totcessamt,
        ' totTaxamt, totextrachrge, totalcgst, copayment, nonInsuredAmount) and the amounts
        ' derived from them after the loop. Their starting value of zero comes either from these
        ' initialisers or from the resets just before the item table is built.
        Dim dtMeBa As New DataTable
        Dim strPrint As String = ""
        Dim dtCurrency As DataTable
        Dim objPharmacyBLL As New PharmacyBLL
        Dim dtInsCheck As DataTable
        Dim dtPharmacyStoreData As DataTable
        Dim objMedicineReturnBLL As New MedicineReturnBLL
        Dim romVal As New DataTable
        Dim sb As New Text.StringBuilder
        Dim StoreObj As PharmacyBLL
        Dim FinalRomval As DataTable
        Dim dtReim As DataTable
        Dim vatdecmValformat As Double = 0.0
        Dim totvatdecval As Decimal = 0
        Dim totalDisc As Decimal = 0
        Dim iCount As Integer = 0
        Dim availableMedAmount As Decimal
        Dim TotAvailmedamt As Decimal = 0
        Dim rupeesintowords As String
        Dim netcopay As Decimal = 0
        Dim vatdecval As Decimal
        Dim Insscheme As String = ""
        Dim PatScheme As String = ""
        Dim PatPayabaleAmount As Decimal
        Dim TotRoundPatPayabaleAmount As Decimal = 0
        Dim CurrAmt As String = ""
        Dim dtCurrAmt As DataTable
        Dim objHCBLL As New PharmacyBLL
        Dim strCoinNotation As String = ""
        Dim strcurr As String = ""
        Dim PreviousRefund As Decimal = 0.0
        Dim remarkval As String = ""
        Dim Amount As Decimal = 0.0
        Dim TotAmount As Decimal = 0.0
        Dim totventaxamt As Decimal = 0.0
        Dim totinsamt As Decimal = 0.0
        Dim insamt As Decimal = 0.0
        Dim patamt As Decimal = 0.0
        Dim scode As String = ""
        Dim totSch As Decimal = 0.0
        Dim totpatamt As Decimal = 0.0
        Dim totcessamt As Decimal = 0.0
        Dim totreimamt As Decimal = 0.0
        Dim totpathotamt As Decimal = 0.0
        Dim totcgstamt As Decimal = 0.00
        Dim totsgstamt As Decimal = 0.00
        Dim totcessamount As Decimal = 0.00
        Dim nonInsuredAmount As Decimal = 0.00
        Dim TotTax As Decimal = 0.00
        Dim totbalamt As Decimal = 0
        Dim decITSEXPDATE As String = ""
        Dim dtPharmacyPrint As DataTable
        Dim tableList As New PrintTableList
        Dim patientAddress As String = ""
        Dim pharmacyRoomNo As String = ""
        Dim table As New PrintTable
        Dim dtDuptemp As DataTable
        Dim dtPharmacyParamDetails As New DataTable
        Dim dtPharmacyDetails As DataTable
        Dim dtPharmacyLIC As DataTable
        Dim gstfooter As String = ""
        Dim hospitalgstin As String = ""
        Dim hsnslno As Integer = 0
        Dim gst As String = ""
        Dim strFilePath As String
        Dim dirInfo As System.IO.FileInfo
        Dim strHtmlPath As String
        Dim ReadFile As StreamReader
        Dim printText As String = ""
        Dim lowerCaseEnable As String
        Dim dtPrintDup As DataTable
        Dim strprintcount, strdupPrint As String
        Dim pdfRowWid As Integer
        Dim billprintcount As Integer
        Dim totidshamt As Decimal
        Dim totaladshamt As Decimal
        Dim totidssharing As Decimal
        Dim totamountwithoutadshadis As Decimal
        Dim payLabelAmountWithTax As Decimal
        Dim totidshcess As Decimal
        Dim paylabledisamt As Decimal
        Dim TotPayLabelAmountWithTax As Decimal
        Dim roundedFinalAmount As Decimal
        Dim ClaimAmount As Double
        Dim rupeesinTextlabel As String
        Dim roundHsnCodeCurr As Decimal
        Dim roundHSNAdditionCurr As Decimal
        Dim rowspan As Integer
        Dim dtComapny As DataTable
        Dim Company As String = ""

        Dim strBmcSlno As String = ""
        Dim strTaxableVal As String = ""
        Dim strCGSTamt As String = ""
        Dim strSGSTamt As String = ""
        Dim strICSTAmt As String = ""
        Dim expiryDate As DateTime
        Dim Lic20 As String = ""
        Dim Lic21 As String = ""
        Dim RegnNO As String = ""
        Dim Gstno As String = ""
        Dim scsc As String = ""

        Dim medamtwtax As Decimal = 0.00
        Dim totAddAmt As Decimal = 0.00
        Dim ClaimAmount1 As Decimal = 0.00
        Dim totalsch As Decimal = 0.00

        Dim dtSplitupDiscount As DataTable
        Dim Disc As Decimal = 0.00
        Dim DiscValue As String = ""


        Dim rowcount As Integer
        Dim intOutletAddress As String = ""
        Dim totrowcount As Integer
        Dim dtTemp As DataTable
        Dim dtTaxDetails As DataTable
        Dim currperc As Decimal = 0.00
        Dim currtaxamt As Decimal = 0.00
        Dim taxamtdecimal As Integer

        Dim dtMrBil As DataTable
        Dim strNetamount As String = ""

        Dim Amountwithtax As Decimal = 0.0
        Dim Amountwithouttax As Decimal = 0.0
        Dim hsncode, bno, Days, Period_Type, Mr_desc, Remarks, bExpdate As String
        Dim dtAuth As DataTable
        Dim pdf As String
        Dim FilNm As String
        Dim dtTaxSplitups As DataTable


        Dim totalcgst As Decimal = 0.00
        Dim totalsgst As Decimal = 0.00
        Dim taxRateSplit As String
        Dim granTot As Decimal = 0.00
        Dim totdisamt As Decimal = 0.00
        Dim TotMedAmt As Decimal = 0.00
        Dim copayment As Decimal = 0.00
        Dim pharmQty As Double = 0

        Dim spampm As String = ""
        Dim patientId As String = ""

        Dim strPTName As String = ""
        Dim strDoctor As String = ""
        Dim RoundableBalAmount As String = ""

        Dim rcpYear As String = ""
        Dim rcPMonth As String = ""
        Dim rcpday As String = ""
        Dim patAge As String = ""
        Dim Gender As String = ""
        Dim BalanceAmount As Decimal = 0.00
        Dim netamt As Decimal = 0.00
        Dim SavedImage As String = ""
        Dim modBalanceAmount As Decimal = 0.00
        Dim totrefund As Decimal = 0.00
        Dim totTaxamt As Decimal = 0.00
        Dim totextrachrge As Decimal = 0.00

        Dim dtitemSale As DataTable
        Dim dtSaleDC As DataTable
        Dim dtpharm As DataTable
        Dim totalcess As Decimal = 0.00
        Dim dtReturnTo As DataTable
        Dim bmnreturn As String

        Dim totreturntopatcash As Decimal = 0.00
        Dim pharmacyBmcCacr As String = ""
        Dim medamount As Decimal = 0.00
        Dim sno As Integer = 0
        Dim billdate As String = ""
        Dim descrMHC_GSTIN As String = ""
        Dim descrMHC_LIC6B As String = ""
        Dim Descminfo As String = ""
        Dim descmcode As String = ""
        Dim descdatemin As String = ""
        Dim descdateMax As String = ""
        Dim decprice As String = ""
        Dim currperc1 As String = ""
        Dim DXCODE As String = ""
        Dim DXCODE1 As String = ""
        Dim LEVEL As Char()
        Dim CIcode As Char()
        Dim Cicodevalue As String
        Dim DiagCode As String = ""
        Dim splDiscountName() As String
        Dim TotDiscountAmount As Decimal = 0.00
        Dim GrandTotDisAmount As Decimal = 0
        Dim dtDoctor As DataTable
        Dim dtPatCategory As DataTable
        Dim intOutlet As Integer
        Dim strOutlet As String = ""
        Dim intDepartment As Integer
        Dim strDepartment As String = ""
        Dim soltcd As String = ""


        Dim intRow As Integer
        Dim astr() As String
        Dim intCatCount As Integer = 0
        Dim dtTempPatCat As DataTable

        Dim totadsamt As Decimal = 0.00

        Dim printcata As String = ""
        Dim Cntra As Integer = 0
        Dim boxno As String = ""
        Dim dtapplyitemox As DataTable
        Dim dataPrvret As DataTable
        Dim dblprevRet As Decimal = 0.00
        Dim strPrevRet As String = ""
        Dim customerName As String = ""

        Dim strCash As String = ""
        Dim strVAT As String = ""

        Dim dblNetAmt As Decimal = 0.0
        Dim dblTotAmt As Decimal = 0.0
        Dim dblgstTxAmt As Decimal = 0.0
        Dim strSplitWords As String = ""
        Dim strSplitPrevRet As String = ""

        Dim dblSalbr As Decimal = 0.00
        Dim postamt As String = ""
        Dim phrmcysaletype As String = ""


        Dim dtdPrescriptionDetails As New DataTable
        Dim dtoutlet As DataTable
        Dim phcResult As String = ""
        ' sb collects only the item table markup: the header, one or two rows per item and the
        ' optional footer. It is placed into the template in one step once the table is closed.
        sb.Append("")
        ' Every failure below, from a missing template or parameter row to a PDF error, is caught
        ' by the single Catch at the end. The Catch logs it and returns, so no bill is inserted
        ' into the page and no print is started.
        Try

            ' With no currency row, strcurr and strCoinNotation stay empty and are passed to
            ' NumberToWords as they are. [currency] is filled separately from the param table.
            dtCurrency = New OPBillBLL().GetCurrencyAsDt
            If dtCurrency.Rows.Count > 0 Then
                ' Appending "" turns a DBNull column into empty text instead of raising a cast
                ' error.
                strcurr = dtCurrency.Rows(0)("CURRANCY") & ""
                strCoinNotation = dtCurrency.Rows(0)("COINNOTATION") & ""
            End If

            ' The template is read from Html\MedicineReturnBalance.htm under the application root.
            ' If it is missing, OpenText throws and the Catch logs it with nothing printed.
            dirInfo = New System.IO.FileInfo(Server.MapPath("~") & "\Html\" & "MedicineReturnBalance.htm")
            ' The title text is cleared on the server side, while the scripts below hide the title
            ' block and margin on the client.
            spTitle.InnerText = ""
            ' Hides the page title and top margin so only the bill shows in print.
            RunScript("$('.TitleDisplay').hide();", True)
            RunScript("$('#PGBorder').css({'margin-top': '0px'});", True)

            ' Rows(0) is read without a count check; an empty result throws into the Catch.
            dtPharmacyParamDetails = objHCBLL.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)

            ' These three values are read from the first parameter row for the current head office
            ' and pharmacy codes. The room number and name are substituted later, and only inside
            ' the branch that has balance rows.
            gst = dtPharmacyParamDetails.Rows(0)("MHC_GST").ToString
            pharmacyRoomNo = dtPharmacyParamDetails.Rows(0)("phc_add4").ToString
            Company = dtPharmacyParamDetails.Rows(0)("PHC_NAME").ToString


            ' The whole template is read in one pass. All later edits work on the in-memory
            ' string, so the template file itself is never changed.
            ReadFile = dirInfo.OpenText()
            ' The template is HTML-decoded once after reading, so the markers and tokens below are
            ' matched in decoded form.
            strPrint = Server.HtmlDecode(ReadFile.ReadToEnd())
            ReadFile.Close()

            ' This runs on the decoded template before any bill data is substituted, so bill
            ' values inserted later are not processed by it.
            _genfun.HospitalInformation(strPrint, "")

            ' Strips single quotes around the bill number; quotes inside it stay.
            bmcSlno = bmcSlno.TrimStart("'")
            bmcSlno = bmcSlno.TrimEnd("'")


            ' Any value other than "Y" means normal case. The flag is set before the data fetch,
            ' so the query and the amount-in-words text use the same setting.
            lowerCaseEnable = ""
            ' This flag is passed to the data fetch and to NumberToWords, and it makes the
            ' sub-details line proper case.
            If strPrint.Contains("<!--[Lowercase=Y]-->") Then
                lowerCaseEnable = "Y"
            End If


            ' mrcslno is passed unchanged; only bmcSlno is unquoted. Each returned row is one
            ' remaining item. Bill-level fields such as BMC_CACR, the patient details and REMARKS
            ' are read from row 0 only.
            dtMeBa = objMedicineReturnBLL.GetMedicineReturnBalanceDetails(bmcSlno, mrcslno, lowerCaseEnable)
            ' The item table layouts are parsed out of the template text. One of them is chosen
            ' below by its bracketed name, such as [Item ListIGST].
            tableList = _genfun.GetPrintTable(strPrint)

            ' Prescription rows of the same bill feed the UOM, STRENGTH, FREQUENCY, PERIOD, ROUTE
            ' and REMARKS cells and the sub-details line. They are matched to items by IT_CODE,
            ' and an item without a prescription row gets blanks.
            dtdPrescriptionDetails = objPharmacyBLL.GetBilledPrescDetails(bmcSlno, "")
            Dim isTableCapital As Boolean = False
            ' The Uppercase marker upper-cases the patient name, department, patient type,
            ' address, doctor, customer name and nurse station. Item cells keep their stored case.
            If strPrint.Contains("<!--[Uppercase=Y]-->") Then
                isTableCapital = True
            End If

            Dim gstt As String = ""
            ' Inside this branch Rows(0) is read without further checks, because the count test
            ' guarantees a first row.
            If dtMeBa.Rows.Count > 0 Then

                ' The IGST layout takes precedence over the IP layout. Each falls back to [Item
                ' List] when the template lacks it.
                If dtMeBa.Rows(0)("BMC_IGSTBILL").ToString = "Y" Then
                    ' Because of the IsNothing fallback, a template without the IGST layout still
                    ' prints, using the general item layout.
                    table = tableList.GetPrintTable("[Item ListIGST]")
                    If IsNothing(table) Then
                        table = tableList.GetPrintTable("[Item List]")
                    End If
                ElseIf dtMeBa.Rows(0)("BMC_IPOP").ToString.Trim = "I" Or dtMeBa.Rows(0)("BMC_IPOP").ToString.Trim = "IP" Then
                    table = tableList.GetPrintTable("[Item ListIP]")
                    If IsNothing(table) Then
                        table = tableList.GetPrintTable("[Item List]")
                    End If
                    ' Terms tokens that do not apply become the text "0"; the Integer is converted
                    ' to match Replace's String parameter.
                    strPrint = strPrint.Replace("[OPTERMS]", 0)
                    strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                    strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                Else
                    table = tableList.GetPrintTable("[Item List]")
                    strPrint = strPrint.Replace("[IPTERMS]", 0)
                    ' Credit-type bills keep exactly one terms token: "M" keeps [COMPLTERMS] and
                    ' "R" keeps [CREDITTERMS]. Any other code, such as "C", blanks both. [OPTERMS]
                    ' is not touched in this branch.
                    If dtMeBa.Rows(0)("BMC_CACR").ToString = "M" Then
                        strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                    ElseIf dtMeBa.Rows(0)("BMC_CACR").ToString = "R" Then
                        strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                    Else
                        strPrint = strPrint.Replace("[CREDITTERMS]", 0)
                        strPrint = strPrint.Replace("[COMPLTERMS]", 0)
                    End If
                End If

                ' The label puts two spaces before the cancelled text, so an uncancelled bill type
                ' ends in two trailing spaces, which HTML collapses.
                Dim cancelled As String = ""
                If dtMeBa.Rows(0)("BMC_CANCEL").ToString = "Y" Then
                    cancelled = "CANCELLED"
                End If

                ' The bill-type label is keyed on BMC_CACR. A code outside these five leaves
                ' [Billtype] in the output.
                Dim bmcCacr As String = dtMeBa.Rows(0)("BMC_CACR").ToString
                Select Case bmcCacr
                    Case "O"
                        strPrint = strPrint.Replace("[Billtype]", "OP CREDIT BILL  " & cancelled)
                    Case "C"
                        strPrint = strPrint.Replace("[Billtype]", "CASH BILL  " & cancelled)
                    Case "R"
                        strPrint = strPrint.Replace("[Billtype]", "CREDIT BILL  " & cancelled)
                    Case "M"
                        ' A non-blank "Charity" setting replaces the complimentary label.
                        Dim Charity As String = _genfun.GetConfiguration("Charity")
                        If Charity.Trim <> "" Then
                            strPrint = strPrint.Replace("[Billtype]", Charity & "  " & cancelled)
                        Else
                            strPrint = strPrint.Replace("[Billtype]", "COMPLIMENTARY BILL  " & cancelled)
                        End If
                    Case "I"
                        strPrint = strPrint.Replace("[Billtype]", "IP CREDIT BILL  " & cancelled)
                End Select


                ' These two values come from the parameter row read near the top of the method,
                ' not from the bill rows.
                strPrint = strPrint.Replace("[PhRoomNo]", pharmacyRoomNo)
                strPrint = strPrint.Replace("[PharmacyName]", Company)


                Dim dtUserMenuData As New DataTable
                Dim objMenuBLL As New MenuBLL
                Dim allowOriginalBillPrint As Boolean = False
                ' Any menu row with the ALLOW_ORIGINAL_BILL_PRINT id grants the right; repeated
                ' rows make no difference.
                dtUserMenuData = objMenuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "PB", "S", "")
                If dtUserMenuData.Rows.Count > 0 Then
                    For i As Integer = 0 To dtUserMenuData.Rows.Count - 1
                        ' Only an exact match on CMENU_UNIQUEID counts; other menu rows returned
                        ' by the "PB"/"S" query are ignored.
                        If dtUserMenuData.Rows(i)("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_BILL_PRINT" Then
                            allowOriginalBillPrint = True
                        End If
                    Next
                End If


                Dim printcount As Integer
                ' The print count is looked up with the unquoted bill number, and it only decides
                ' whether the duplicate label appears.
                printcount = objMedicineReturnBLL.GetPrintCount(bmcSlno)

                Dim strPrCount As String = ""
                ' A count of 0 or 1 is the original print. From the second print on, "Duplicate
                ' Bill" appears unless the user has the ALLOW_ORIGINAL_BILL_PRINT menu right.
                If printcount > 1 Then 'Only 2nd print & Prints Onwards
                    If allowOriginalBillPrint = False Then
                        strPrint = strPrint.Replace("[DuplicateBill]", "Duplicate Bill")
                    Else
                        strPrint = strPrint.Replace("[DuplicateBill]", "")
                    End If
                Else
                    strPrint = strPrint.Replace("[DuplicateBill]", "")
                End If


                ' Free-text values go through EncodeText, so characters such as "<" or "&" print
                ' literally and cannot be mistaken for the sub-details markers.
                strPrint = strPrint.Replace("[Patient Id]", EncodeText(dtMeBa.Rows(0)("PT_NO").ToString))
                ' [contactno] is always blanked; no contact number is printed on this bill.
                strPrint = strPrint.Replace("[contactno]", "")

                If isTableCapital Then
                    ' IIf evaluates both arms, but the DBNull test still picks empty text for a
                    ' missing name before StrConv upper-cases it.
                    strPrint = strPrint.Replace("[PatientName]", EncodeText(StrConv(IIf(IsDBNull(dtMeBa.Rows(0)("ptc_ptname")), "", dtMeBa.Rows(0)("ptc_ptname")), VbStrConv.Uppercase)))
                    strPrint = strPrint.Replace("[department]", EncodeText(StrConv(dtMeBa.Rows(0)("DPC_DESC"), VbStrConv.Uppercase)))
                Else
                    strPrint = strPrint.Replace("[PatientName]", EncodeText(IIf(IsDBNull(dtMeBa.Rows(0)("ptc_ptname")), "", dtMeBa.Rows(0)("ptc_ptname"))))
                    strPrint = strPrint.Replace("[department]", EncodeText(dtMeBa.Rows(0)("DPC_DESC")))
                End If
                ' The bill number and dates are inserted as the query returns them, with no
                ' reformatting here.
                strPrint = strPrint.Replace("[Bill No]", dtMeBa.Rows(0)("BM_NO"))
                strPrint = strPrint.Replace("[Bill Date]", dtMeBa.Rows(0)("BMD_DATE"))
                strPrint = strPrint.Replace("[Bill DateTime]", dtMeBa.Rows(0)("bildateTime"))

                patAge = ""
                ' Only one age unit is printed: years if positive, else months, else days.
                ' Example: 0 years, 5 months and 12 days prints "5 M". A null or zero age leaves
                ' only "/ " and the gender.
                If Not IsDBNull(dtMeBa.Rows(0)("bmn_yearage")) AndAlso Val(dtMeBa.Rows(0)("bmn_yearage")) > 0 Then
                    patAge = dtMeBa.Rows(0)("bmn_yearage") & " Y"
                End If
                If Not IsDBNull(dtMeBa.Rows(0)("bmn_monthage")) And patAge = "" AndAlso Val(dtMeBa.Rows(0)("bmn_monthage")) > 0 Then
                    patAge = dtMeBa.Rows(0)("bmn_monthage") & " M"
                End If

                If Not IsDBNull(dtMeBa.Rows(0)("bmn_dayage")) And patAge = "" AndAlso Val(dtMeBa.Rows(0)("bmn_dayage")) > 0 Then
                    patAge = dtMeBa.Rows(0)("bmn_dayage") & " D"
                End If

                Gender = GetGender(dtMeBa.Rows(0)("PTC_SEX").ToString)



                ' Example: a patAge of "45 Y" prints "45 Y/ " followed by the text GetGender
                ' returned.
                strPrint = strPrint.Replace("[Age]", patAge & "/ " & Gender)
                If isTableCapital Then
                    strPrint = strPrint.Replace("[Ptype]", EncodeText(StrConv(IIf(IsDBNull(dtMeBa.Rows(0)("pattype")), "", dtMeBa.Rows(0)("pattype")), VbStrConv.Uppercase)))
                Else
                    strPrint = strPrint.Replace("[Ptype]", EncodeText(IIf(IsDBNull(dtMeBa.Rows(0)("pattype")), "", dtMeBa.Rows(0)("pattype"))))
                End If
                If Not IsDBNull(dtMeBa.Rows(0)("fulladdress")) Then
                    If isTableCapital Then
                        strPrint = strPrint.Replace("[Address]", EncodeText(StrConv(dtMeBa.Rows(0)("fulladdress"), VbStrConv.Uppercase)))
                    Else
                        strPrint = strPrint.Replace("[Address]", EncodeText(dtMeBa.Rows(0)("fulladdress")))
                    End If
                Else
                    ' With no address, both the placeholder and its label are removed. The second
                    ' Replace acts on the whole template, so any other "Address" text goes as
                    ' well.
                    strPrint = strPrint.Replace(": [Address]", "")
                    strPrint = strPrint.Replace("Address", "")
                End If
                If isTableCapital Then
                    strPrint = strPrint.Replace("[doctor]", EncodeText(StrConv(dtMeBa.Rows(0)("DOC_NAME"), VbStrConv.Uppercase)))
                Else
                    strPrint = strPrint.Replace("[doctor]", EncodeText(dtMeBa.Rows(0)("DOC_NAME")))
                End If
                ' ToString turns a null registration number into empty text, so the placeholder
                ' simply disappears.
                strPrint = strPrint.Replace("[DrRegNo]", EncodeText(dtMeBa.Rows(0)("DOC_REGNO").ToString))
                ' The customer name is printed only on "R" and "I" bills. Other bills, and a null
                ' name, print "0".
                If dtMeBa.Rows(0)("BMC_CACR").ToString = "R" Then
                    If Not IsDBNull(dtMeBa.Rows(0)("CUC_NAME")) Then
                        If isTableCapital Then
                            strPrint = strPrint.Replace("[Cusname]", EncodeText(StrConv(dtMeBa.Rows(0)("CUC_NAME").ToString, VbStrConv.Uppercase)))
                        Else
                            strPrint = strPrint.Replace("[Cusname]", EncodeText(dtMeBa.Rows(0)("CUC_NAME").ToString))
                        End If
                    Else
                        strPrint = strPrint.Replace("[Cusname]", "0")
                    End If

                ElseIf dtMeBa.Rows(0)("BMC_CACR") = "I" Then
                    ' The test reads cuc_name and the value reads CUC_NAME. DataRow column lookup
                    ' falls back to a case-insensitive match, so both names refer to the same
                    ' column.
                    If Not IsDBNull(dtMeBa.Rows(0)("cuc_name")) Then
                        If isTableCapital Then
                            strPrint = strPrint.Replace("[Cusname]", EncodeText(StrConv(dtMeBa.Rows(0)("CUC_NAME").ToString, VbStrConv.Uppercase)))
                        Else
                            strPrint = strPrint.Replace("[Cusname]", EncodeText(dtMeBa.Rows(0)("CUC_NAME").ToString))
                        End If
                    Else
                        strPrint = strPrint.Replace("[Cusname]", "0")
                    End If
                Else
                    strPrint = strPrint.Replace("[Cusname]", "0")
                End If

                ' An "I" bill takes the Else branch and prints "0" for bed and nurse station, as
                ' an outpatient bill does.
                If dtMeBa.Rows(0)("BMC_IPOP").ToString.Trim = "IP" Then
                    strPrint = strPrint.Replace("[bed]", EncodeText(dtMeBa.Rows(0)("BDC_NO").ToString))
                    If isTableCapital Then
                        strPrint = strPrint.Replace("[NURSTATION]", EncodeText(StrConv(dtMeBa.Rows(0)("NSC_DESC").ToString, VbStrConv.Uppercase)))
                    Else
                        strPrint = strPrint.Replace("[NURSTATION]", EncodeText(dtMeBa.Rows(0)("NSC_DESC").ToString))
                    End If
                Else
                    strPrint = strPrint.Replace("[bed]", "0")
                    strPrint = strPrint.Replace("[NURSTATION]", "0")
                End If

                Dim dtParam1 As New DataTable
                ' An empty session code compares equal to Nothing here, so it falls through to
                ' CAPHOuCode. If neither is set, dtParam1 has no rows and Rows(0) below throws
                ' into the Catch.
                If Session("PHCode") <> Nothing Then
                    dtParam1 = objPharmacyBLL.GetParamDetails(Session("HoCode").ToString, Session("PHCode").ToString)
                ElseIf Session("CAPHOuCode") <> Nothing Then
                    dtParam1 = objPharmacyBLL.GetParamDetails(Session("HoCode").ToString, Session("CAPHOuCode"))
                End If

                ' A null GSTIN is a DBNull, not Nothing, so this test passes. ToString then gives
                ' empty text and the placeholder prints blank, the same result as the Else branch.
                If Not IsNothing(dtParam1.Rows(0)("MHC_GSTIN")) Then
                    strPrint = strPrint.Replace("[gstin]", dtParam1.Rows(0)("MHC_GSTIN").ToString)
                Else
                    strPrint = strPrint.Replace("[gstin]", "")
                End If
                ' This uses the same session fallback as the parameter lookup. With neither code
                ' set, dtLicType stays an empty table and [Drug Lic No] is blanked instead of
                ' throwing.
                Dim dtLicType As New DataTable
                If Session("PHCode") <> Nothing Then
                    dtLicType = objPharmacyBLL.GetDrugLICNo(Session("PHCode").ToString)
                ElseIf Session("CAPHOuCode") <> Nothing Then
                    dtLicType = objPharmacyBLL.GetDrugLICNo(Session("CAPHOuCode").ToString)
                End If
                If dtLicType.Rows.Count > 0 Then
                    strPrint = strPrint.Replace("[Drug Lic No]", dtLicType.Rows(0)("PHD_DLDATE").ToString)
                Else
                    strPrint = strPrint.Replace("[Drug Lic No]", "")
                End If


                ' [currency] takes CURRANCY from this parameter row, while the amount-in-words
                ' text uses the currency read at the start of the method.
                If Not IsDBNull(dtParam1.Rows(0)("CURRANCY")) Then
                    strPrint = strPrint.Replace("[currency]", dtParam1.Rows(0)("CURRANCY"))
                Else
                    strPrint = strPrint.Replace("[currency]", "")
                End If

                ' grandtotamt is local to this branch. It becomes the Amount footer, [Net Amount]
                ' and, with the discount added, [gross].
                Dim grandtotamt As Decimal = 0.00
                TotMedAmt = 0.0
                totdisamt = 0.00

                totTaxamt = 0.00
                totalcess = 0.00
                granTot = 0.00
                totsgstamt = 0.00
                totcgstamt = 0.00

                totalcgst = 0.00
                totalsgst = 0.00
                totreturntopatcash = 0.00
                totextrachrge = 0

                medamount = 0.00

                ' The table, header and cell styles are copied from the chosen layout into inline
                ' style attributes.
                sb.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='0' style='" & table.TableStyle & "'>")
                sb.AppendLine("<thead>")
                sb.AppendLine("      <tr style='" & table.HeaderRowStyle & "' >")

                For Each field In table.Fields
                    If field.Visible Then

                        ' The field's own style comes first and the table's default cell style
                        ' last, so where both set the same CSS property the default wins.
                        sb.AppendLine("        <th style='" & field.HeaderStyle & table.HeaderDefaultCellStyle & "'>" & field.Title & "</th>")
                    End If
                Next
                sb.AppendLine("      </tr>")
                sb.AppendLine("     </thead>")

                sb.AppendLine("<tbody>") 'Patient Item Details - Start
                ' Select with no filter returns every row in table order, so items print in the
                ' order the query returned them.
                Dim drs As DataRow() = dtMeBa.Select()
                Dim drdis() As DataRow
                For rowno As Integer = 0 To drs.Length - 1

                    Dim dr As DataRow = drs(rowno)
                    ' sno counts every item row from 1, including rows that are later left out of
                    ' the non-insured total.
                    sno = sno + 1

                    sb.AppendLine("<tr style='" & table.ItemRowStyle & "' >")
                    Dim index As Integer = 0
                    ' Cells follow the same order and visibility as the header. index ends as the
                    ' count of visible columns and becomes the colspan of the sub-details row.
                    For Each field In table.Fields
                        If field.Visible Then
                            index = index + 1

                            Select Case field.Id
                                Case "Sl#"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & sno & "</td>")
                                Case "Category"
                                    ' Spaces are put around "&" before encoding, so "A&B" prints
                                    ' as "A & B".
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dr("MCC_ALIAS").ToString.Replace("&", " & ")) & "</td>")
                                Case "Description"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dr("ITC_DESC").ToString) & "</td>")
                                Case "Manufacturer"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dr("mfc_alias").ToString.Replace("&", " & ")) & "</td>")
                                Case "HSNCode"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dr("ITC_HSNCODE").ToString) & "</td>")
                                Case "BatchNo"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dr("ITC_BATCHNO").ToString) & "</td>")
                                Case "Expiry"
                                    ' Expiry prints ITD_EXPDATE as stored, while ExpiryShort
                                    ' parses the same value before formatting it.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & dr("ITD_EXPDATE") & "</td>")

                                Case "ExpiryShort"
                                    ' ExpiryShort reads the expiry as dd/MM/yyyy and prints the
                                    ' month and a two-digit year.
                                    _genfun.ConvertToDate(dr("ITD_EXPDATE"), expiryDate, "dd/MM/yyyy")
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & expiryDate.ToString("MM/yy", System.Globalization.CultureInfo.InvariantCulture) & "</td>")
                                Case "Qty"
                                    ' FormatNumber's last argument controls digit grouping.
                                    ' TriState.False gives "1234.50"; TriState.UseDefault follows
                                    ' the regional setting and may give "1,234.50". Quantities
                                    ' print with no decimals.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("qty"), 0, , , TriState.False) & "</td>")
                                Case "LooseQty"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("LOOSEQTY"), 0, , , TriState.False) & "</td>")
                                Case "Rate"
                                    ' Money cells use decimalCount decimal places; the CGST% and
                                    ' SGST% cells use a fixed two.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("ITN_MRP"), decimalCount, , , TriState.False) & "</td>")
                                Case "RateUnit"
                                    ' RateUnit is the Rate figure with a literal "/1" after it,
                                    ' for example "25.00/1" with two decimals.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("ITN_MRP"), decimalCount, , , TriState.False) & "/1" & "</td>")
                                Case "MRP"
                                    ' MRP reads itn_originalmrp while Rate and RateUnit read
                                    ' ITN_MRP, so the two columns can show different figures.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("itn_originalmrp"), decimalCount, , , TriState.False) & "</td>")
                                Case "Discount"
                                    ' Discount, Tax%, TotalTaxAmount and the GST cells use
                                    ' TriState.UseDefault, so they may show grouping that the Rate
                                    ' and Amount cells never show.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("bmn_disamt"), decimalCount, , , TriState.UseDefault) & "</td>")
                                Case "Tax%"
                                    ' A null TXN_SALPER gives empty text, and the cell then prints
                                    ' zero with the same number of decimals.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & IIf(dr("TXN_SALPER").ToString <> "", FormatNumber(dr("TXN_SALPER"), decimalCount, , , TriState.UseDefault), FormatNumber(0, decimalCount, , , TriState.UseDefault)) & "</td>")
                                Case "TotalTaxAmount"
                                    ' The per-row tax adds totalch and totalcr: 10 and 2 print as
                                    ' 12 with decimalCount places.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("totalch") + dr("totalcr"), decimalCount, , , TriState.UseDefault) & "</td>")
                                Case "CGST%"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("BDN_CGSTPER"), 2, , , TriState.UseDefault) & "</td>")
                                Case "CGSTAmt"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("bdn_cgstamt"), decimalCount, , , TriState.UseDefault) & "</td>")
                                Case "SGST%"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("BDN_SGSTPER"), 2, , , TriState.UseDefault) & "</td>")
                                Case "SGSTAmt"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("bdn_sgstamt"), decimalCount, , , TriState.UseDefault) & "</td>")
                                Case "Amount"
                                    ' The Amount cell always shows the row's amount without tax,
                                    ' even when the NetwithTax marker makes the Amount footer
                                    ' include tax.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("amount"), decimalCount, , , TriState.False) & "</td>")
                                Case "AmountwithTax"
                                    ' IGST is not part of this sum. Example: 100 + 6 + 6 = 112.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("amount") + dr("BDN_CGSTAMT") + dr("BDN_SGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                                Case "CGST%/Amt"
                                    ' The percentage is printed as stored and only the amount is
                                    ' formatted, so 6 and 6 give "6/6.00" with two decimals.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & dr("BDN_CGSTPER") & "/" & FormatNumber(dr("BDN_CGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                                Case "SGST%/Amt"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & dr("BDN_SGSTPER") & "/" & FormatNumber(dr("BDN_SGSTAMT"), decimalCount, , , TriState.False) & "</td>")
                                Case "UOM"
                                    ' When an item was prescribed more than once, the first
                                    ' matching prescription row supplies the value.
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        ' The filter puts IT_CODE inside single quotes. The same
                                        ' Select runs twice: once to test for a match and once to
                                        ' read the first matching row.
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("UNC_DESC").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "STRENGTH"
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("VSC_STRENGTH").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "FREQUENCY"
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("DOSAGE").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "PERIOD"
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        ' DAYS and PERIOD_TYPE are joined with a space before
                                        ' encoding, so 5 and "Days" print "5 Days".
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("DAYS").ToString & " " & dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("PERIOD_TYPE").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "ROUTE"
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("MR_DESC").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "REMARKS"
                                    If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("REMARKS").ToString) & "</td>")
                                    Else
                                        sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'></td>")
                                    End If
                                Case "IGST%"
                                    ' The IGST percentage comes from MRN_IGSTPER with a fixed two
                                    ' decimals; the amount uses decimalCount.
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("MRN_IGSTPER"), 2, , , TriState.UseDefault) & "</td>")
                                Case "IGSTAmt"
                                    sb.AppendLine("<td style='" & field.ItemStyle & table.ItemDefaultCellStyle & "'>" & FormatNumber(dr("BDN_IGSTAMT"), decimalCount, , , TriState.False) & "</td>")

                            End Select

                        End If

                    Next

                    sb.AppendLine("</tr>")

                    ' This optional second row per item comes from the ItemSubDetails template and
                    ' is skipped when that template is empty.
                    Dim medRegn As String = table.ItemSubDetails.ToString
                    ' The sub-details text is taken fresh from the layout for each item, so
                    ' placeholders filled for one item are present again for the next.
                    If table.ItemSubDetails.ToString <> "" Then
                        sb.AppendLine("<tr style='" & table.ItemRowStyle & "' >")

                        ' [Generic] is filled in every case, whether or not prescription rows
                        ' exist.
                        medRegn = medRegn.Replace("[Generic]", EncodeText(dr("Genericname").ToString))
                        ' A label is removed only when its value is missing, so labels stay beside
                        ' real values.
                        If dtdPrescriptionDetails.Rows.Count > 0 Then
                            ' This branch runs when the bill has any prescription rows. Each field
                            ' is then filled from the item's first matching row or, if the item
                            ' has none, removed together with its label.
                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[UOM]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("UNC_DESC").ToString))
                            Else
                                medRegn = medRegn.Replace("[UOM]", "")
                                ' ToUpper applies to the whole line, not just the label. Once a
                                ' label is removed, everything already in medRegn, including the
                                ' generic name, is upper case. The labels are matched in upper
                                ' case for this reason.
                                medRegn = medRegn.ToUpper.Replace("UOM :", "")
                            End If
                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[STRENGTH]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("VSC_STRENGTH").ToString)) 'If strength isthere then replace else remove the word strength: 
                            Else
                                medRegn = medRegn.Replace("[STRENGTH]", "")
                                medRegn = medRegn.ToUpper.Replace("STRENGTH :", "")
                            End If
                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                ' Val reads the leading number of VSN_QTY, so "2.5 ml" gives "2.5"
                                ' and non-numeric text gives "0". The next test treats "0" as no
                                ' dose.
                                Dim vsndose As String = Val(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("VSN_QTY").ToString)
                                If Val(vsndose) <> 0 Then
                                    medRegn = medRegn.Replace("[DOSE]", vsndose) 'If dose isthere then replace else remove the word DOSE: 
                                Else
                                    medRegn = medRegn.Replace("[DOSE]", "")
                                    medRegn = medRegn.ToUpper.Replace("DOSE :", "")
                                End If
                            Else
                                medRegn = medRegn.Replace("[DOSE]", "")
                                medRegn = medRegn.ToUpper.Replace("DOSE :", "")
                            End If
                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[FREQUENCY]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("DOSAGE").ToString))
                            Else
                                ' A missing frequency or period blanks only its placeholder;
                                ' unlike the other fields, its label stays in the line.
                                medRegn = medRegn.Replace("[FREQUENCY]", "")
                            End If
                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[PERIOD]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("DAYS").ToString & " " & dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("PERIOD_TYPE").ToString))
                            Else
                                medRegn = medRegn.Replace("[PERIOD]", "")
                            End If

                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[ROUTE]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("MR_DESC").ToString))
                            Else
                                medRegn = medRegn.Replace("[ROUTE]", "")
                                medRegn = medRegn.ToUpper.Replace("ROUTE :", "")
                            End If

                            If dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").Length > 0 Then
                                medRegn = medRegn.Replace("[REMARKS]", EncodeText(dtdPrescriptionDetails.Select("IT_CODE='" & dr("IT_CODE") & "'", "").CopyToDataTable.Rows(0)("REMARKS").ToString))
                            Else
                                medRegn = medRegn.Replace("[REMARKS]", "")
                                medRegn = medRegn.ToUpper.Replace("REMARKS :", "")
                            End If
                            ' When prescription rows exist, the braces are dropped but the text
                            ' between them stays.
                            medRegn = medRegn.Replace("{", "")
                            medRegn = medRegn.Replace("}", "")
                            ' Only template markers still hold "$" or "@@" at this point, because
                            ' every substituted value went through EncodeText. Example: "$b@@"
                            ' becomes "<b>".
                            medRegn = medRegn.Replace("$", "<")
                            medRegn = medRegn.Replace("@@", ">")
                        Else
                            ' With no prescription rows, the first {...} block is cut out with its
                            ' braces, and "$"/"@@" are left unconverted. Example: "A{B}C" gives
                            ' trimStart 1 and trimEnd 3, removes "{B}" and leaves "AC". A "{" at
                            ' index 0 is not removed because the test is > 0.
                            Dim trimStart As Integer = medRegn.IndexOf("{")
                            If trimStart > 0 Then
                                Dim trimEnd As Integer = medRegn.IndexOf("}") 'find index of }
                                Dim trimVal As String = medRegn.Substring(trimStart, trimEnd - trimStart + 1).Trim() 'string between { and } including both
                                ' Replace removes every occurrence of the cut-out block's text,
                                ' not only the one found by IndexOf.
                                medRegn = medRegn.Replace(trimVal, "") 'remove it
                            End If
                            medRegn = medRegn.Replace("[UOM]", "")
                            ' All seven placeholders and labels are stripped here. Each ToUpper
                            ' leaves the line upper case, unless lowercase mode later proper-cases
                            ' it.
                            medRegn = medRegn.ToUpper.Replace("UOM :", "")
                            medRegn = medRegn.Replace("[STRENGTH]", "")
                            medRegn = medRegn.ToUpper.Replace("STRENGTH :", "")
                            medRegn = medRegn.Replace("[FREQUENCY]", "")
                            medRegn = medRegn.ToUpper.Replace("FREQUENCY :", "")
                            medRegn = medRegn.Replace("[PERIOD]", "")
                            medRegn = medRegn.ToUpper.Replace("PERIOD :", "")
                            medRegn = medRegn.Replace("[ROUTE]", "")
                            medRegn = medRegn.ToUpper.Replace("ROUTE :", "")
                            medRegn = medRegn.Replace("[REMARKS]", "")
                            medRegn = medRegn.ToUpper.Replace("REMARKS :", "")
                            medRegn = medRegn.Replace("[DOSE]", "")
                            medRegn = medRegn.ToUpper.Replace("DOSE :", "")
                        End If
                        ' [HSNCODE] is filled after the label cleanup, so the HSN code keeps its
                        ' stored case unless lowercase mode proper-cases the whole line.
                        medRegn = medRegn.Replace("[HSNCODE]", EncodeText(dr("ITC_HSNCODE").ToString))
                        If lowerCaseEnable = "Y" Then 'Only for lowercase
                            ' In lowercase mode the whole sub-details line is proper-cased, tags
                            ' included, which HTML treats case-insensitively.
                            sb.AppendLine("<td colspan='" & index & "' style='" & table.ItemDefaultCellStyle & "'>" & StrConv(medRegn.ToString, VbStrConv.ProperCase) & "</td>")
                        Else
                            ' index, the count of visible columns, makes the sub-details cell span
                            ' the full width of the item row.
                            sb.AppendLine("<td colspan='" & index & "' style='" & table.ItemDefaultCellStyle & "'>" & medRegn.ToString & "</td>")
                        End If
                        sb.AppendLine("</tr>")

                    End If


                    ' BMN_SALETAX feeds the TotalTaxAmount footer. The discount, CGST and SGST
                    ' sums feed both the footer and the [Discount], [CGST] and [SGST]
                    ' placeholders. The cess sum feeds [CESS] and the payable and claim amounts.
                    TotTax = TotTax + (dr("BMN_SALETAX"))
                    totdisamt = totdisamt + dr("bmn_disamt")
                    totbalamt = totbalamt + dr("balamt")
                    totcgstamt = totcgstamt + dr("bdn_cgstamt")
                    totsgstamt = totsgstamt + dr("bdn_sgstamt")
                    totcessamt = totcessamt + dr("totCess")
                    totreimamt = totreimamt + dr("itemmrpwithtax")

                    ' With the NetwithTax marker, the Amount total includes both tax parts.
                    ' Example: amount 100, totalch 12 and totalcr 0 add 112 instead of 100.
                    If strPrint.IndexOf("<!--[NetwithTax=Y]-->") > 0 Then
                        grandtotamt = grandtotamt + (dr("amount") + dr("totalch") + dr("totalcr"))
                    Else
                        grandtotamt = grandtotamt + dr("amount")
                    End If

                    ' The two tax parts are kept apart because the payable amount adds the totalch
                    ' sum only, while the claim adds the totalcr sum only.
                    totTaxamt = totTaxamt + dr("totalch")
                    totextrachrge = totextrachrge + dr("totalcr")
                    ' totalcgst sums the IGST amounts and feeds [IGSTAmt]. The CGST total is
                    ' totcgstamt.
                    totalcgst = totalcgst + dr("BDN_IGSTAMT")
                    ' scode is not reset per row, so a scheme code from an earlier row still
                    ' applies to later rows whose Sc_Code is null.
                    If (Not IsDBNull(dr("Sc_Code"))) Then
                        scode = dr("Sc_Code")
                    End If
                    ' Copayment is added for every row, including the credit rows skipped just
                    ' below.
                    copayment = copayment + dr("copayment")
                    ' The running totals above are updated before this skip, so every row counts
                    ' in them, and copayment is added for every row too. Only the non-insured
                    ' amount leaves out credit rows that have no scheme code yet.
                    If (dr("Bmc_Cacr") = "R" And scode = "") Then
                        Continue For
                    End If
                    ' The non-insured amount covers rows whose scheme flag is "N" and any cash
                    ' bill row. Appending "" turns a null rpc_scheme into empty text, so the
                    ' comparison does not fail.
                    If (dr("rpc_scheme") & "" = "N" Or dr("Bmc_Cacr") = "C") Then
                        ' Example: a cash row with AMOUNT 200 adds 200 whatever its scheme flag,
                        ' while a row of another bill type adds only when rpc_scheme is "N".
                        nonInsuredAmount = nonInsuredAmount + dr("AMOUNT")
                    End If

                Next


                sb.AppendLine("        </tbody>")
                ' The footer puts "Total" under the Rate column and leaves columns without a
                ' running total blank.
                If table.ItemSubTotal Then
                    ' The footer row follows the header's visible-field order, so each total lands
                    ' under its own column.
                    sb.AppendLine("<tr style='" & table.FooterRowStyle & "' >")
                    For Each field In table.Fields
                        If field.Visible Then
                            Select Case field.Id
                                Case "Rate"
                                    ' If Rate is hidden, no "Total" label appears, but the totals
                                    ' still print under their columns.
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>Total</td>")
                                Case "Discount"
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>" & FormatNumber(totdisamt, decimalCount, , , TriState.False) & "</td>")
                                Case "TotalTaxAmount"
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>" & FormatNumber(TotTax, decimalCount, , , TriState.False) & "</td>")
                                Case "Amount"
                                    ' This total follows the NetwithTax marker, so it can differ
                                    ' from the sum of the Amount cells shown above.
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>" & FormatNumber(grandtotamt, decimalCount, , , TriState.False) & "</td>")
                                Case "CGSTAmt"
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>" & FormatNumber(totcgstamt, decimalCount, , , TriState.False) & "</td>")
                                Case "SGSTAmt"
                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'>" & FormatNumber(totsgstamt, decimalCount, , , TriState.False) & "</td>")
                                Case Else

                                    sb.AppendLine("<td style='" & field.FooterStyle & table.FooterDefaultCellStyle & "'></td>")

                            End Select
                        End If
                    Next
                    sb.AppendLine("</tr>")
                End If
                ' The table is closed after the optional footer, so the footer row sits inside the
                ' same table.
                sb.AppendLine("    </table>")
                ' Only [Item List] is replaced, whichever layout was picked above.
                strPrint = strPrint.Replace("[Item List]", sb.ToString)

                ' roundedPayable holds the printed payable figure so that the words below can be
                ' built from it.
                Dim roundedPayable As Decimal = 0.0

                ' A zero or negative amount shows as 0.
                If nonInsuredAmount > 0.00 Then
                    strPrint = strPrint.Replace("[noninsamt]", FormatNumber(nonInsuredAmount, decimalCount, , , TriState.UseDefault))
                Else
                    strPrint = strPrint.Replace("[noninsamt]", FormatNumber(0, decimalCount, , , TriState.UseDefault))
                End If

                phrmcysaletype = ""

                If phrmcysaletype = "M" Then
                    strPrint = strPrint.Replace("[Payable Amount]", FormatNumber(0, decimalCount, , , TriState.UseDefault))
                ElseIf dtMeBa.Rows(0)("Bmc_Cacr").ToString = "R" Then
                    ' The formatted text is converted back to Decimal here, so roundedPayable
                    ' carries the same decimals as the printed figure.
                    roundedPayable = FormatNumber(GetRound(nonInsuredAmount + copayment + totTaxamt), decimalCount, , , TriState.UseDefault)
                    strPrint = strPrint.Replace("[Payable Amount]", FormatNumber(GetRound(nonInsuredAmount + copayment + totTaxamt), decimalCount, , , TriState.UseDefault))


                Else
                    roundedPayable = FormatNumber(GetRound(nonInsuredAmount + copayment + totTaxamt + totcessamt), decimalCount, , , TriState.UseDefault)
                    strPrint = strPrint.Replace("[Payable Amount]", FormatNumber(GetRound(nonInsuredAmount + copayment + totTaxamt + totcessamt), decimalCount, , , TriState.UseDefault))

                End If


                ' The words are built from the same rounded figure printed as [Payable Amount], so
                ' figures and words agree.
                Dim PayRnd As String = _genfun.NumberToWords(roundedPayable, decimalCount, strcurr, strCoinNotation, lowerCaseEnable)

                ' [rupees] receives the payable amount in words; the claim amount in words goes to
                ' [Crupees].
                strPrint = strPrint.Replace("[rupees]", PayRnd)

                Dim tamount As Decimal = 0.00

                tamount = grandtotamt

                ' [Net Amount] is the same grandtotamt as the Amount footer, with or without tax
                ' depending on the NetwithTax marker.
                strPrint = strPrint.Replace("[Net Amount]", FormatNumber(tamount, decimalCount, , , TriState.UseDefault))
                ' Gross = net + discount. Example: net 900 and discount 100 give 1000.
                strPrint = strPrint.Replace("[gross]", FormatNumber(tamount + totdisamt, decimalCount, , , TriState.UseDefault))

                ' TotTax changes meaning here. Until now it summed BMN_SALETAX per row, and that
                ' sum is already in the footer TotalTaxAmount cell. From here it is totalch +
                ' totalcr for [GstAmt]. Building the footer after this line would change the
                ' printed footer.
                TotTax = totTaxamt + totextrachrge
                strPrint = strPrint.Replace("[GstAmt]", FormatNumber(TotTax, decimalCount, , , TriState.UseDefault))
                ' [Discount] prints the same discount sum as the Discount footer cell.
                strPrint = strPrint.Replace("[Discount]", FormatNumber(totdisamt, decimalCount, , , TriState.UseDefault))
                ' With the NetwithTax marker, tamount already contains totalch and totalcr, so both
                ' are subtracted first. Claim = net − (non-insured + copayment) + extra charges, plus
                ' cess for "R". Example without the marker: 1000 − (300 + 50) + 10 = 660.
                If strPrint.IndexOf("<!--[NetwithTax=Y]-->") > 0 Then
                    If dtMeBa.Rows(0)("Bmc_Cacr").ToString = "R" Then
                        ' Example with the marker: a tamount of 1112 that holds totalch 100 and
                        ' totalcr 12 gives 1000 after the subtraction. Removing non-insured 300
                        ' and copayment 50 leaves 650, and adding the totalcr of 12 back gives
                        ' 662. An "R" bill then also adds cess.
                        ClaimAmount = FormatNumber((tamount - totTaxamt - totextrachrge) - (nonInsuredAmount + copayment) + totextrachrge + totcessamt, decimalCount, , , TriState.UseDefault)
                    Else
                        ClaimAmount = FormatNumber((tamount - totTaxamt - totextrachrge) - (nonInsuredAmount + copayment) + totextrachrge, decimalCount, , , TriState.UseDefault)
                    End If

                Else
                    If dtMeBa.Rows(0)("Bmc_Cacr").ToString = "R" Then
                        ClaimAmount = FormatNumber(tamount - (nonInsuredAmount + copayment) + totextrachrge + totcessamt, decimalCount, , , TriState.UseDefault)
                    Else
                        ClaimAmount = FormatNumber(tamount - (nonInsuredAmount + copayment) + totextrachrge, decimalCount, , , TriState.UseDefault)
                    End If

                End If
                ' A zero or negative claim prints as 0.
                If ClaimAmount > 0.0 Then
                    strPrint = strPrint.Replace("[ClaimedAmount]", FormatNumber(ClaimAmount, decimalCount, , , TriState.UseDefault))
                Else
                    strPrint = strPrint.Replace("[ClaimedAmount]", FormatNumber(0, decimalCount, , , TriState.UseDefault))
                End If


                If ClaimAmount > 0.0 Then

                    ' The claim words use the same currency names and case flag as the payable
                    ' words.
                    Dim rupees As String = _genfun.NumberToWords(ClaimAmount, decimalCount, strcurr, strCoinNotation, lowerCaseEnable)
                    strPrint = strPrint.Replace("[Crupees]", rupees)
                Else
                    ' These Replace calls act on the whole template, so every "Rupees :" label
                    ' goes, not only the one beside the claim words.
                    strPrint = strPrint.Replace("Rupees :", "")
                    ' String.Replace is case-sensitive, so the earlier "Rupees :" replacement does
                    ' not touch "Crupees :". Because of its lower-case r, it needs its own call.
                    strPrint = strPrint.Replace("Crupees :", "")
                    strPrint = strPrint.Replace("[Crupees]", "")
                End If

                ' [CGST] and [SGST] use the per-row CGST and SGST sums, the same figures as the
                ' CGSTAmt and SGSTAmt footer cells.
                strPrint = strPrint.Replace("[CGST]", FormatNumber(totcgstamt, decimalCount, , , TriState.UseDefault))
                strPrint = strPrint.Replace("[SGST]", FormatNumber(totsgstamt, decimalCount, , , TriState.UseDefault))
                strPrint = strPrint.Replace("[IGSTAmt]", FormatNumber(totalcgst, decimalCount, , , TriState.UseDefault))

                strPrint = strPrint.Replace("[CESS]", FormatNumber(totcessamt, decimalCount, , , TriState.UseDefault))
                ' The remark is proper-cased before encoding and given a "Remarks:" prefix. A null
                ' remark removes the placeholder with no label.
                If Not IsDBNull(dtMeBa.Rows(0)("REMARKS")) Then
                    strPrint = strPrint.Replace("[Remarks]", "Remarks:" & EncodeText(StrConv(dtMeBa.Rows(0)("REMARKS").ToString, VbStrConv.ProperCase)))
                Else
                    strPrint = strPrint.Replace("[Remarks]", String.Empty)
                End If
                ' Print time uses the invariant culture and a 12-hour clock with AM/PM.
                strPrint = strPrint.Replace("[PrintDate]", System.DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))


                ' [UserName] is the user printing now; [User] is the user stored with the bill.
                strPrint = strPrint.Replace("[UserName]", EncodeText(Session("UserName").ToString))
                ' USERNAME, COUNTER and OUC_DESC come from the first bill row and are encoded like
                ' the other free text.
                strPrint = strPrint.Replace("[User]", EncodeText(dtMeBa.Rows(0)("USERNAME").ToString))
                strPrint = strPrint.Replace("[Counter]", EncodeText(dtMeBa.Rows(0)("COUNTER").ToString))
                strPrint = strPrint.Replace("[Outlet]", EncodeText(dtMeBa.Rows(0)("OUC_DESC").ToString)) 'outlet name

                ' The PDF is built from the finished HTML before the page shows it. A generation
                ' error stops the page from being filled.
                Dim objPdfGen As New PDFGenerator
                ' The PDF file name is fixed, so every balance bill is produced under the same
                ' name.
                Dim fileName As String = "MedicineReturnBalance.pdf"
                objPdfGen.SourceHtmlString = strPrint
                objPdfGen.GenerateAndDownloadPdf(fileName, False, False)
                ' ErrorString is read through Length, so the generator must leave it as an empty
                ' string, not Nothing, after a successful run.
                If objPdfGen.ErrorString.Length > 0 Then
                    ' In debug mode the failing HTML is written to ../Errorlog under a name
                    ' timestamped to the second, before the exception is thrown.
                    If objPdfGen.DebugMode Then
                        'Html Write to Application
                        Dim fs As System.IO.FileStream = Nothing
                        ' The hh format has no AM/PM, so two errors twelve hours apart in the same
                        ' second get the same name. The existence check below then appends to that
                        ' file instead of failing.
                        Dim strFileName As String = Server.MapPath("../Errorlog/") & "PharmMedRet_" & System.DateTime.Now.ToString("dd-MM-yyyy hh-mm-ss") & ".html"


                        If Not System.IO.File.Exists(strFileName) Then
                            ' File.Create makes a new file, while FileMode.Append opens an
                            ' existing one positioned at its end.
                            fs = System.IO.File.Create(strFileName)
                        Else
                            fs = System.IO.File.Open(strFileName, System.IO.FileMode.Append)
                        End If
                        ' Closing the writer flushes the HTML and also closes fs.
                        Dim w As New StreamWriter(fs)
                        w.Write(strPrint)
                        w.Close()
                        fs.Dispose()
                    End If

                    ' The Catch below only logs this, so the user gets neither a print dialog nor
                    ' a message.
                    Throw New Exception(objPdfGen.ErrorString)
                End If

                ' The page shows the same HTML string the PDF was built from, so the screen print
                ' and the PDF match.
                PrintAreaDiv.InnerHtml = strPrint
                ' Printing starts only after the window has loaded, so the inserted bill is
                ' rendered first.
                RunScript(" $(window).load(function () { window.print(); });", True)

            Else
                ' An empty result means no items remain after the return, and no PDF is made.
                RunScript("ShowError('Warning', 'There is no balance item.');", True)
            End If
        Catch ex As Exception
            ' The log entry names this method through reflection and records the request's raw URL
            ' along with the exception.
            _genfun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message &
                                   " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' HTML-encodes a value before it is inserted into the template.
    ''' </summary>
    Private Function EncodeText(ByVal value As String) As String
        ' The replacements run after HtmlEncode, whose entities contain no "$" or "@", so those
        ' entities are not altered. Example: "a&b$c@d" becomes "a&amp;b&#36;c&#64;d".
        If value Is Nothing Then
            Return value
        End If
        ' Besides HTML-encoding, "$" and "@" become numeric entities because the item sub-details
        ' template uses "$" for "<" and "@@" for ">". Without this, a description such as "x$y"
        ' would be turned into markup below. A Nothing value is returned as Nothing.
        Return System.Web.HttpUtility.HtmlEncode(value).Replace("$", "&#36;").Replace("@", "&#64;")
    End Function

End Class
