Namespace Cylaza.Mediware.CAS.Domain

    Public Class NSProcedureBLL
        ''' <summary>User userCode, with the name it prints under (Realname).</summary>
        Public Function GetUsers(ByVal nsCode As String, ByVal userCode As String) As DataTable
            Return GetTable("SELECT usc_code, usc_name, realname FROM app_user WHERE usc_code = @p0", userCode)
        End Function
    End Class

End Namespace
