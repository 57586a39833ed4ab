Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class NSProcedureBLL
        Public Function GetUsers(ByVal nsCode As String, ByVal userCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
    End Class

End Namespace
