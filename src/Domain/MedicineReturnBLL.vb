Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Queries behind the medicine-return print: the return's lines, the bill's remaining balance,
    ''' the patient type and the return's print counter.
    ''' </summary>
    Public Class MedicineReturnBLL

        ''' <summary>
        ''' The returned lines of return mrcSlno, each with its return's, bill's and item's columns, in
        ''' line order; lowerCase "Y" gives item names in lower case.
        ''' </summary>
        Public Function GetMedicineReturnDetailsForPrint(ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
            ' One row per returned line, joined to its return header (r), its bill (b) and the
            ' bill line (i) matched on bdn_lineno. Patient, doctor, customer, counter and user are
            ' left joins, so a missing one gives NULL columns instead of dropping the line. Dates
            ' come back as preformatted text. @p1 is lowerCase, compared with 'Y' in SQL. mrc_slno
            ' is cast to text so that the string key compares directly.
            Return GetTable("SELECT r.mrc_slno, r.mr_no, to_char(r.mrd_date, 'DD/MM/YYYY') AS mrd_date," &
                            " to_char(r.mrd_date, 'DD/MM/YYYY HH24:MI') AS retndate, r.mrc_cacr, r.mrc_igstbill, r.mrc_cancel," &
                            " r.mrc_remarks, r.mrn_gramt, r.mrn_disamt, r.bmn_rtcredit, r.rpn_finalrtptpayable, r.nonisured," &
                            " b.bmc_slno, b.bm_no, to_char(b.bmd_date, 'DD/MM/YYYY') AS bmd_date, b.bmc_ipop, b.pt_no, b.cu_code," &
                            " b.bmc_loadd1, b.bmc_loadd2, b.bdc_no, b.nsc_desc, b.sc_code, b.bmn_yearage || ' Y' AS age," &
                            " p.sac_alias, p.hoc_ptname, d.doc_name, d.dpc_desc, cu.cuc_name, cu.cuc_gstin, c.phc_tinnumber," &
                            " c.pcc_desc, c.ouc_desc, u.usc_name, i.it_code, i.mcc_alias, i.mfc_alias, i.genericname, i.itc_hsncode," &
                            " CASE WHEN @p1 = 'Y' THEN lower(i.itc_desc) ELSE i.itc_desc END AS itc_desc, i.itc_batchno," &
                            " to_char(i.itd_expdate, 'DD/MM/YYYY') AS itd_expdate, i.itn_mrp, i.itn_originalmrp, i.txn_salper, l.*" &
                            " FROM ph_medreturn r JOIN ph_bill b ON b.bmc_slno = r.bmc_slno" &
                            " JOIN ph_medreturndetail l ON l.mrc_slno = r.mrc_slno" &
                            " JOIN ph_billdetail i ON i.bmc_slno = r.bmc_slno AND i.bdn_lineno = l.bdn_lineno" &
                            " LEFT JOIN patient p ON p.pt_no = b.pt_no LEFT JOIN doctor d ON d.doc_code = b.doc_code" &
                            " LEFT JOIN customer cu ON cu.cu_code = b.cu_code LEFT JOIN ph_counter c ON c.phc_code = r.phc_code" &
                            " LEFT JOIN app_user u ON u.usc_code = r.usc_code" &
                            " WHERE r.mrc_slno::text = @p0 ORDER BY l.bdn_lineno", mrcSlno, lowerCase)
        End Function

        ''' <summary>The type of patient ptNo, or "" for an unknown patient.</summary>
        Public Function GetPatientType(ByVal ptNo As String, ByVal hoCode As String) As String
            ' hoCode is not used; the lookup goes by patient number alone.
            Dim dt As DataTable = GetTable("SELECT ptc_desc FROM patient WHERE pt_no = @p0", ptNo)
            ' Takes the first column of the first row; a NULL type also gives "".
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0) & "")
        End Function

        ''' <summary>
        ''' The number of times return mrcSlno has been printed, or 0 when the return is not found.
        ''' </summary>
        Public Function GetPrintCount(ByVal mrcSlno As String) As Integer
            ' mrc_slno is compared as text, so the string key needs no conversion.
            Dim dt As DataTable = GetTable("SELECT mrn_printcount FROM ph_medreturn WHERE mrc_slno::text = @p0", mrcSlno)
            Return If(dt.Rows.Count = 0, 0, CInt(dt.Rows(0)(0)))
        End Function

        ''' <summary>
        ''' Overwrites mrn_printcount with printCount instead of adding to it, so a caller that
        ''' counts prints must pass the new total, for example GetPrintCount + 1.
        ''' </summary>
        Public Sub UpdateBillForPrint(ByVal mrcSlno As String, ByVal printCount As Integer)
            ' @p0 is the return key and @p1 the count, in the order they are passed.
            Execute("UPDATE ph_medreturn SET mrn_printcount = @p1 WHERE mrc_slno::text = @p0", mrcSlno, printCount)
        End Sub

        ''' <summary>
        ''' The lines of bill bmcSlno that still hold a quantity after its returns up to mrcSlno (all of them when
        ''' blank), cancelled returns left out, with the bill's columns; amounts are for what remains.
        ''' </summary>
        Public Function GetMedicineReturnBalanceDetails(ByVal bmcSlno As String, ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
            ' returned sums the returned and loose quantities per bill line over this bill's
            ' uncancelled returns up to mrcSlno. A blank mrcSlno becomes NULL through NULLIF, so
            ' COALESCE compares each return with itself and every return counts. balance gives qty
            ' left and f, the share of the billed qty left, which scales each tax, discount and
            ' co-pay amount, rounded to 3 places. amount prices a unit by itc_mrptype ('N' MRP,
            ' 'B' MRP/pack/strip, else MRP/strip). Example: 10 billed and 4 returned give qty 6
            ' and f 0.6; MRP 100, strip 10 and discount 5 give 10×6−3 = 57. Fully returned lines
            ' drop out.
            Return GetTable("WITH returned AS (SELECT l.bdn_lineno, sum(l.retqty) AS retqty, sum(l.retloose) AS retloose" &
                            " FROM ph_medreturn r JOIN ph_medreturndetail l ON l.mrc_slno = r.mrc_slno WHERE r.bmc_slno::text = @p0" &
                            " AND r.mrc_cancel <> 'Y' AND r.mrc_slno <= COALESCE(NULLIF(@p1, '')::int, r.mrc_slno) GROUP BY l.bdn_lineno)," &
                            " balance AS (SELECT i.*, i.bdn_qty - COALESCE(x.retqty, 0) AS qty, i.bdn_loose - COALESCE(x.retloose, 0) AS looseqty," &
                            " (i.bdn_qty - COALESCE(x.retqty, 0))::numeric / i.bdn_qty AS f" &
                            " FROM ph_billdetail i LEFT JOIN returned x ON x.bdn_lineno = i.bdn_lineno WHERE i.bmc_slno::text = @p0)" &
                            " SELECT b.bmc_slno, b.bmc_igstbill, b.bmc_ipop, b.bmc_cacr, b.bmc_cancel, b.pt_no, b.bm_no, b.sc_code," &
                            " to_char(b.bmd_date, 'DD/MM/YYYY') AS bmd_date, to_char(b.bmd_date, 'DD/MM/YYYY HH24:MI') AS bildatetime," &
                            " b.bmn_yearage, b.bmn_monthage, b.bmn_dayage, b.bdc_no, b.nsc_desc, b.bmc_remark AS remarks," &
                            " concat_ws(' ', p.sac_alias, p.hoc_ptname) AS ptc_ptname, p.ptc_sex, p.ptc_desc AS pattype," &
                            " NULLIF(concat_ws(', ', NULLIF(b.bmc_loadd1, ''), NULLIF(b.bmc_loadd2, '')), '') AS fulladdress," &
                            " d.doc_name, d.dpc_desc, d.doc_regno, cu.cuc_name, u.usc_name AS username, c.pcc_desc AS counter, c.ouc_desc," &
                            " i.it_code, i.mcc_alias, i.mfc_alias, i.genericname, i.itc_hsncode, i.itc_batchno," &
                            " CASE WHEN @p2 = 'Y' THEN lower(i.itc_desc) ELSE i.itc_desc END AS itc_desc," &
                            " to_char(i.itd_expdate, 'DD/MM/YYYY') AS itd_expdate, i.qty, i.looseqty, i.itn_mrp, i.itn_originalmrp," &
                            " i.txn_salper, i.bdn_cgstper, i.bdn_sgstper, i.bdn_igstper AS mrn_igstper, i.rpc_scheme," &
                            " round(i.detdisamt * i.f, 3) AS bmn_disamt, round(i.bmn_saletax * i.f, 3) AS totalch, 0 AS totalcr," &
                            " round(i.bmn_saletax * i.f, 3) AS bmn_saletax, round(i.bmn_cess * i.f, 3) AS totcess," &
                            " round(i.bdn_cgstamt * i.f, 3) AS bdn_cgstamt, round(i.bdn_sgstamt * i.f, 3) AS bdn_sgstamt," &
                            " round(i.bdn_igstamt * i.f, 3) AS bdn_igstamt, round(i.detcoamt * i.f, 3) AS copayment," &
                            " round(CASE i.itc_mrptype WHEN 'N' THEN i.itn_mrp WHEN 'B' THEN i.itn_mrp / i.itn_pack / i.itn_strip" &
                            " ELSE i.itn_mrp / i.itn_strip END * i.qty - i.detdisamt * i.f, 3) AS amount, 0 AS balamt, 0 AS itemmrpwithtax" &
                            " FROM balance i JOIN ph_bill b ON b.bmc_slno = i.bmc_slno" &
                            " LEFT JOIN patient p ON p.pt_no = b.pt_no LEFT JOIN doctor d ON d.doc_code = b.doc_code" &
                            " LEFT JOIN customer cu ON cu.cu_code = b.cu_code LEFT JOIN ph_counter c ON c.phc_code = b.phc_code" &
                            " LEFT JOIN app_user u ON u.usc_code = b.usc_code" &
                            " WHERE i.qty > 0 ORDER BY i.bdn_lineno", bmcSlno, mrcSlno, lowerCase)
        End Function

    End Class

End Namespace
