Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MultiHospitalBLL

        ''' <summary>The hospitals that crit selects (by "MH_Code"), with their tax registration (Mhc_Gst, Mhc_Gstin).</summary>
        Public Function RetrieveAsDt(ByVal crit As Criteria) As DataTable
            Dim columns As New Dictionary(Of String, String) From {{"MH_Code", "hoc_code"}}
            Return GetTable("SELECT hoc_code AS mh_code, hoc_name, mhc_gst, mhc_gstin FROM hospital" & crit.ToWhere(columns) &
                            " ORDER BY hoc_code", crit.Values.ToArray())
        End Function

    End Class

End Namespace
