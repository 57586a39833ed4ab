Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class InsuranceBLL
        Public Function Getcorperate_Customer(ByVal cuCode As String, ByVal hoCode As String, ByVal insCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
        Public Function GetInsurancesByInsSlNo(ByVal insSlno As String) As InsuranceDto
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
