Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultBLL

        ''' <summary>The review date and signing of the consultation of visit vscSlno whose cancel flag is cancelled.</summary>
        Public Function GetOpConsultation(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String, ByVal cancelled As String) As OpConsultDto
            ' All four keys must match, cancel flag included, so cancelled decides whether
            ' cancelled or live consultations are read.
            Dim dt As DataTable = GetTable("SELECT reviewdate, signauthorized FROM op_consult WHERE vsc_slno = @p0 AND pt_no = @p1" &
                                           " AND do_code = @p2 AND opc_cancel = @p3", vscSlno, ptNo, doCode, cancelled)
            ' No match gives an empty DTO: ReviewDate keeps Date's default and SignAuthorized
            ' stays empty.
            If dt.Rows.Count = 0 Then Return New OpConsultDto
            ' A NULL review date becomes Nothing, which for a Date is its default, the same as
            ' when no row matches.
            Return New OpConsultDto With {.ReviewDate = If(dt.Rows(0)("reviewdate") Is DBNull.Value, Nothing, CDate(dt.Rows(0)("reviewdate"))),
                                          .SignAuthorized = dt.Rows(0)("signauthorized") & ""}
        End Function

    End Class

End Namespace
