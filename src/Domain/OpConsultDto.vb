Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Review date and signing of one consultation, as OpConsultBLL returns it.
    ''' </summary>
    Public Class OpConsultDto
        Public Property ReviewDate As Date
        Public Property SignAuthorized As String = ""
    End Class

End Namespace
