Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Insurance member id and policy number; both empty when no insurance is found.
    ''' </summary>
    Public Class InsuranceDto
        Public Property InsuranceMemberID As String = ""
        Public Property PolicyNumber As String = ""
    End Class

End Namespace
