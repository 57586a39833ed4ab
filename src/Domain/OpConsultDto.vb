Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class OpConsultDto
        Public Property ReviewDate As Object
        Public Property SignAuthorized As String
    End Class

End Namespace
