Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Pharmacy queries for bill prints: bill lines, prescriptions, payments, counter settings and
    ''' the print counter.
    ''' </summary>
    Public Class PharmacyBLL

        ''' <summary>The settings of counter phCode of hospital hoCode, with the currency's name.</summary>
        Public Function GetParamDetails(ByVal hoCode As String, ByVal phCode As String) As DataTable
            ' The currency with the lowest cur_code is attached as currancy to the counter's row;
            ' no matching counter gives an empty table.
            Return GetTable("SELECT c.*, (SELECT currancy FROM currency ORDER BY cur_code LIMIT 1) AS currancy" &
                            " FROM ph_counter c WHERE c.hoc_code = @p0 AND c.phc_code = @p1", hoCode, phCode)
        End Function

        ''' <summary>
        ''' The item lines of bill billSlno, each with its bill's columns, in line order or by item name
        ''' when printInAsc; returnItemInfo leaves returned items out, lowerCase "Y" gives item names in lower case.
        ''' </summary>
        Public Function PB_BilledDetails(ByVal billSlno As String, Optional ByVal printInAsc As Boolean = False, Optional ByVal returnItemInfo As Boolean = False, Optional ByVal lowerCase As String = "") As DataTable
            ' Each row is one bill line with the bill header repeated. @p1 is returnItemInfo as a
            ' boolean: when it is false, NOT @p1 is true and every line stays; when it is true,
            ' lines flagged bdn_returned 'Y' are left out. @p2 lowercases item names when it is
            ' 'Y'. Only ORDER BY is built by concatenation, from two fixed choices. When sorting
            ' by name, bdn_lineno still breaks ties, so two lines of one item print in line order.
            ' bmd_date is 12-hour text with AM/PM, and billdate is 24-hour text.
            Return GetTable("SELECT b.bmc_slno, bm_no, bmc_billnoprefix, bmc_finyear, bmc_cacr, bmc_ipop, b.pt_no, b.cu_code, b2bcuc_name," &
                            " bmc_mobileno, bmn_billtocken, bmn_yearage, bmn_monthage, bmn_dayage, bmc_loadd1, bmc_loadd2, bmc_ponumber," &
                            " bmc_ewaybillno, bmc_carriername, bmc_checkeduscode, bmc_dispenseduscode, bdc_no, nsc_desc, bmc_empcode, empname," &
                            " bmc_igstbill, bmc_remark, sc_code, inc_desc, po_name, scc_desc, bmn_gramt, bmn_cash, bmn_card, bmn_cheque," &
                            " bmn_credit, bmn_saletaxcr1, bmn_cesscr1, bmn_advamount, bmn_copayded_credit, rpn_totcopayment, noninsured," &
                            " rpn_ptpayable, rpn_finalptpayable, crrecvd, arnamount," &
                            " to_char(bmd_date, 'DD/MM/YYYY HH12:MI:SS AM') AS bmd_date, to_char(bmd_date, 'DD/MM/YYYY HH24:MI') AS billdate," &
                            " p.sac_alias, p.hoc_ptname, p.ptc_sex, p.ptc_desc, d.doc_name, d.doc_qual, d.doc_regno, d.dpc_desc," &
                            " cu.cuc_name, cu.cuc_gstin, c.phc_tinnumber, c.ouc_desc, c.pcc_desc, u.usc_name," &
                            " CASE WHEN @p2 = 'Y' THEN lower(itc_desc) ELSE itc_desc END AS itc_desc," &
                            " to_char(itd_expdate, 'DD/MM/YYYY') AS itd_expdate, itd_expdate AS expirydate, it_code, genericname," &
                            " mcc_alias, mfc_alias, medtype, itc_hsncode, itc_batchno, rkc_desc, rkc_alias, ins_phdtlapprovalcode, bdn_qty," &
                            " bdn_loose, itc_mrptype, itn_mrp, itn_originalmrp, itn_pack, itn_strip, pbc_itc_breakable, pbn_itn_breakqty," &
                            " detdisamt, detcoamt, cramt, taxableamt, txn_salper, bmn_saletax, cessperc, bmn_cess, bdn_cgstper, bdn_cgstamt," &
                            " bdn_sgstper, bdn_sgstamt, bdn_igstper, bdn_igstamt, rpc_scheme" &
                            " FROM ph_bill b JOIN ph_billdetail i ON i.bmc_slno = b.bmc_slno" &
                            " LEFT JOIN patient p ON p.pt_no = b.pt_no LEFT JOIN doctor d ON d.doc_code = b.doc_code" &
                            " LEFT JOIN customer cu ON cu.cu_code = b.cu_code LEFT JOIN ph_counter c ON c.phc_code = b.phc_code" &
                            " LEFT JOIN app_user u ON u.usc_code = b.usc_code" &
                            " WHERE b.bmc_slno::text = @p0 AND (NOT @p1 OR bdn_returned <> 'Y')" &
                            " ORDER BY " & If(printInAsc, "itc_desc, ", "") & "bdn_lineno", billSlno, returnItemInfo, lowerCase)
        End Function
        Public Function GetBilledPrescDetails(ByVal billSlno As String, ByVal itemCode As String) As DataTable
            ' A blank itemCode returns every prescription row of the bill; otherwise only the rows
            ' of that item come back.
            Return GetTable("SELECT * FROM ph_billpresc WHERE bmc_slno::text = @p0 AND (@p1 = '' OR it_code = @p1)", billSlno, itemCode)
        End Function
        Public Function GetDrugLICNo(ByVal phCode As String) As DataTable
            ' Returns only column phd_dldate of counter phCode.
            Return GetTable("SELECT phd_dldate FROM ph_counter WHERE phc_code = @p0", phCode)
        End Function
        Public Function GetMedRequestDetails(ByVal billSlno As String, ByVal ptNo As String) As DataTable
            ' Requests of this bill for patient ptNo, with the requesting user's name; the left
            ' join keeps a request whose user is missing.
            Return GetTable("SELECT r.dr_slno, to_char(r.drd_date, 'DD/MM/YYYY') AS drd_date, u.usc_name FROM ph_medrequest r" &
                            " LEFT JOIN app_user u ON u.usc_code = r.usc_code WHERE r.bmc_slno::text = @p0 AND r.pt_no = @p1", billSlno, ptNo)
        End Function
        Public Function GetPaymentModewiseAmount(ByVal billSlno As String) As DataTable
            ' Every payment row of the bill, with all its columns.
            Return GetTable("SELECT * FROM ph_billpayment WHERE bmc_slno::text = @p0", billSlno)
        End Function
        Public Function GetPrintCount(ByVal billSlno As String) As Integer
            ' Print count of the bill, or 0 when the bill is not found.
            Dim dt As DataTable = GetTable("SELECT bmn_printcount FROM ph_bill WHERE bmc_slno::text = @p0", billSlno)
            Return If(dt.Rows.Count = 0, 0, CInt(dt.Rows(0)(0)))
        End Function
        Public Sub UpdateBillForPrint(ByVal billSlno As String, ByVal printCount As Integer)
            ' Overwrites bmn_printcount with printCount; the caller passes the new total, not an
            ' increment.
            Execute("UPDATE ph_bill SET bmn_printcount = @p1 WHERE bmc_slno::text = @p0", billSlno, printCount)
        End Sub
        ''' <summary>The customer (CUC_NAME) of top-up bill billSlno: its credit customer under mode "TC", else the one billed its co-pay.</summary>
        Public Function GetTopupDetailPrint(ByVal billSlno As String, ByVal mode As String) As DataTable
            ' The CASE picks the join key: mode 'TC' joins on the bill's cu_code and any other
            ' mode on bmc_othercucode. Because this is an inner join, a bill whose chosen customer
            ' is missing gives no row.
            Return GetTable("SELECT c.cuc_name FROM ph_bill b JOIN customer c" &
                            " ON c.cu_code = CASE WHEN @p1 = 'TC' THEN b.cu_code ELSE b.bmc_othercucode END WHERE b.bmc_slno::text = @p0", billSlno, mode)
        End Function
        ''' <summary>The payable rounding (PHC_RNDTYPE, PHN_ROUND) of counter phCounter, or of phCode when no counter is given.</summary>
        Public Function GetPharmacyRoudingDetails(ByVal phCounter As String, ByVal hoCode As String, ByVal phCode As String) As DataTable
            ' NULLIF turns a blank phCounter into NULL, so COALESCE falls back to phCode. The
            ' parameters are phCounter, hoCode and phCode as @p0, @p1 and @p2. Example: ("", "H1",
            ' "C2") reads counter C2 of hospital H1.
            Return GetTable("SELECT phc_rndtype, phn_round FROM ph_counter WHERE hoc_code = @p1" &
                            " AND phc_code = COALESCE(NULLIF(@p0, ''), @p2)", phCounter, hoCode, phCode)
        End Function
        ''' <summary>The medicines of prescription quotedDrSlno, given as a quoted SQL literal ('12'), with the prescription's doctor, date and insurance.</summary>
        Public Function GetMedicinePrescriptionDetails(ByVal quotedDrSlno As String) As DataTable
            ' A Nothing argument becomes empty so that the checks below can run.
            Dim slno As String = If(quotedDrSlno, "")
            ' Strips one pair of surrounding quotes and turns doubled quotes back into single
            ' ones, then binds the result as a parameter: '12' becomes 12. A value that is not
            ' wrapped in quotes is used as it is.
            If slno.Length >= 2 AndAlso slno.StartsWith("'") AndAlso slno.EndsWith("'") Then slno = slno.Substring(1, slno.Length - 2).Replace("''", "'")
            ' Prescription header columns come first, then every detail column, in detail line
            ' order.
            Return GetTable("SELECT p.do_code, p.drd_date, p.ins_slno, l.* FROM ph_prescription p" &
                            " JOIN ph_prescriptiondetail l ON l.dr_slno = p.dr_slno WHERE p.dr_slno = @p0 ORDER BY l.lineno", slno)
        End Function
        ''' <summary>The allergies of patient ptNo: a medicine (Meddesc), a generic (Gen_Desc) or another (Otherallergy).</summary>
        Public Function GetAllergeticMedicineDetails(ByVal ptNo As String) As DataTable
            ' All allergy rows of the patient, in lineno order.
            Return GetTable("SELECT * FROM pt_allergy WHERE pt_no = @p0 ORDER BY lineno", ptNo)
        End Function
        ''' <summary>The other advice (Ptc_Otheradv) of the consultation of visit vscSlno.</summary>
        Public Function GetOtherAdvices(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
            ' Only consultations with a non-empty advice come back; a NULL ptc_otheradv also fails
            ' <> '' and is left out.
            Return GetTable("SELECT ptc_otheradv FROM op_consult WHERE vsc_slno = @p0 AND pt_no = @p1 AND do_code = @p2" &
                            " AND ptc_otheradv <> ''", vscSlno, ptNo, doCode)
        End Function
    End Class

End Namespace
