Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PortalUserBLL
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Throw New NotImplementedException("issue 3")
        End Function
    End Class

End Namespace
