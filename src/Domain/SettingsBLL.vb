Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL
        Public Function GetDoctorSettings(ByVal doCode As String) As DoctorSettingsDto
            Throw New NotImplementedException("issue 9")
        End Function
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Throw New NotImplementedException("issue 9")
        End Function
    End Class

End Namespace
