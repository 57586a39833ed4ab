Namespace Cylaza.Mediware.CAS.Domain

    Public Class InsuranceBLL
        ''' <summary>The corporate customer cuCode, with its address, phone and e-mail.</summary>
        Public Function Getcorperate_Customer(ByVal cuCode As String, ByVal hoCode As String, ByVal insCode As String) As DataTable
            Return GetTable("SELECT * FROM customer WHERE cu_code = @p0", cuCode)
        End Function

        ''' <summary>The member id and policy number of insurance insSlno; empty ones when it is unknown.</summary>
        Public Function GetInsurancesByInsSlNo(ByVal insSlno As String) As InsuranceDto
            Dim dt As DataTable = GetTable("SELECT insurancememberid, policynumber FROM insurance WHERE ins_slno = @p0", insSlno)
            If dt.Rows.Count = 0 Then Return New InsuranceDto
            Return New InsuranceDto With {.InsuranceMemberID = dt.Rows(0)("insurancememberid") & "", .PolicyNumber = dt.Rows(0)("policynumber") & ""}
        End Function
    End Class

End Namespace
