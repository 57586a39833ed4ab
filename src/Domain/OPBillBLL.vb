Namespace Cylaza.Mediware.CAS.Domain

    Public Class OPBillBLL

        ''' <summary>The currency's name (CURRANCY) and the name of its coin (COINNOTATION).</summary>
        Public Function GetCurrencyAsDt() As DataTable
            Return GetTable("SELECT currancy, coinnotation FROM currency ORDER BY cur_code LIMIT 1")
        End Function

    End Class

End Namespace
