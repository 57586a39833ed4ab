Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PatientBLL
        Public Function GetPatientById(ByVal ptNo As String, ByVal a As String, ByVal b As String, ByVal c As String, ByVal d As String) As DataTable
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
