Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class PrescriptionBLL
        Public Function GetToken(ByVal doCode As String, ByVal ptNo As String, ByVal reviewDate As Object) As String
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
