Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultBLL
        Public Function GetOpConsultation(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String, ByVal flag As String) As OpConsultDto
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
