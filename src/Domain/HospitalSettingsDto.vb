Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalSettingsDto
        Public Property EmergencyPhoneNumber As String
        Public Property CheckMedGen As String
        Public Property chkGenericnameonly As String
    End Class

End Namespace
