Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MultiHospitalBLL
        Public Function RetrieveAsDt(ByVal crit As Criteria) As DataTable
            Throw New NotImplementedException("issue 7")
        End Function
    End Class

End Namespace
