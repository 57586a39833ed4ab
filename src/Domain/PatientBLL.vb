Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL

        ''' <summary>Patient ptNo, with the details that a print shows of a patient.</summary>
        Public Function GetPatientById(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String) As DataTable
            Return GetTable("SELECT *, hoc_ptname AS ptc_ptname, date_part('year', age(ptd_dob))::int AS ptage FROM patient WHERE pt_no = @p0", ptNo)
        End Function

    End Class

End Namespace
