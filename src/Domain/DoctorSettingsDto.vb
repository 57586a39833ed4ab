Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Two doctor setting strings, each empty until set.
    ''' </summary>
    Public Class DoctorSettingsDto
        Public Property DrConsultType As String = ""
        Public Property DirectOPDNumber As String = ""
    End Class

End Namespace
