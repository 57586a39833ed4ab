Namespace Cylaza.Mediware.CAS.Domain

    Public Class PhPettyCashBLL

        ''' <summary>The lines of petty-cash record pccSlno, each with its record's number, date, type, status and counter.</summary>
        Public Function PettyCashPrintPharmacy(ByVal pccSlno As String) As DataTable
            Return GetTable("SELECT p.pc_no, to_char(p.pcd_date, 'DD/MM/YYYY') AS pcd_date, p.cashtype, p.pcc_cancel," &
                            " l.pcc_desc, l.totamt, c.phc_name" &
                            " FROM ph_pettycash p JOIN ph_pettycash_line l ON l.pcc_slno = p.pcc_slno" &
                            " LEFT JOIN ph_counter c ON c.phc_code = p.phc_code" &
                            " WHERE p.pcc_slno = @p0::int ORDER BY l.pcl_lineno", pccSlno)
        End Function

    End Class

End Namespace
