Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class DoctorBLL
        Public Function Retrieve(ByVal crit As Criteria) As List(Of DoctorDto)
            Throw New NotImplementedException("issue 9")
        End Function
        Public Function GetDoctorSignature(ByVal doCode As String) As DataTable
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
