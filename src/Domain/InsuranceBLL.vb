Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class InsuranceBLL
        ''' <summary>The corporate customer cuCode, with its address, phone and e-mail.</summary>
        Public Function Getcorperate_Customer(ByVal cuCode As String, ByVal hoCode As String, ByVal insCode As String) As DataTable
            Return GetTable("SELECT * FROM customer WHERE cu_code = @p0", cuCode)
        End Function
        Public Function GetInsurancesByInsSlNo(ByVal insSlno As String) As InsuranceDto
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
