Namespace Cylaza.Mediware.CAS.Domain

    Public Class MedicineReturnBLL

        ''' <summary>
        ''' The returned lines of return mrcSlno, each with its return's, bill's and item's columns, in
        ''' line order; lowerCase "Y" gives item names in lower case.
        ''' </summary>
        Public Function GetMedicineReturnDetailsForPrint(ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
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
            Dim dt As DataTable = GetTable("SELECT ptc_desc FROM patient WHERE pt_no = @p0", ptNo)
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0) & "")
        End Function

        Public Function GetPrintCount(ByVal mrcSlno As String) As Integer
            Dim dt As DataTable = GetTable("SELECT mrn_printcount FROM ph_medreturn WHERE mrc_slno::text = @p0", mrcSlno)
            Return If(dt.Rows.Count = 0, 0, CInt(dt.Rows(0)(0)))
        End Function

        Public Sub UpdateBillForPrint(ByVal mrcSlno As String, ByVal printCount As Integer)
            Execute("UPDATE ph_medreturn SET mrn_printcount = @p1 WHERE mrc_slno::text = @p0", mrcSlno, printCount)
        End Sub

        Public Function GetMedicineReturnBalanceDetails(ByVal bmcSlno As String, ByVal mrcSlno As String, ByVal lowerCase As String) As DataTable
            Throw New NotImplementedException("issue 8")
        End Function

    End Class

End Namespace
