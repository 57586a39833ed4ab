Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MenuBLL
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleCode As String, ByVal menuType As String, ByVal menuCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
    End Class

End Namespace
