Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Hospital-level print settings: an emergency phone number and two flags, false by default.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property EmergencyPhoneNumber As String = ""
        Public Property CheckMedGen As Boolean
        Public Property chkGenericnameonly As Boolean
    End Class

End Namespace
