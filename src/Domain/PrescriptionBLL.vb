Namespace Cylaza.Mediware.CAS.Domain

    Public Class PrescriptionBLL

        ''' <summary>The token of patient ptNo's appointment with doctor doCode on reviewDate, or "" when there is none.</summary>
        Public Function GetToken(ByVal doCode As String, ByVal ptNo As String, ByVal reviewDate As Date) As String
            Dim dt As DataTable = GetTable("SELECT token FROM appointment WHERE do_code = @p0 AND pt_no = @p1 AND app_date = @p2",
                                           doCode, ptNo, reviewDate.Date)
            Return If(dt.Rows.Count = 0, "", dt.Rows(0)(0).ToString())
        End Function

    End Class

End Namespace
