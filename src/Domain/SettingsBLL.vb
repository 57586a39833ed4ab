Namespace Cylaza.Mediware.CAS.Domain

    Public Class SettingsBLL

        ''' <summary>The consultation settings of doctor doCode; empty ones for an unknown doctor.</summary>
        Public Function GetDoctorSettings(ByVal doCode As String) As DoctorSettingsDto
            ' An unknown doctor code gives no rows, and if several rows share the code only the
            ' first is read below.
            Dim dt As DataTable = GetTable("SELECT drconsulttype, directopdnumber FROM doctor WHERE doc_code = @p0", doCode)
            If dt.Rows.Count = 0 Then Return New DoctorSettingsDto
            ' Appending "" turns a DBNull column into an empty string instead of throwing.
            Return New DoctorSettingsDto With {.DrConsultType = dt.Rows(0)("drconsulttype") & "", .DirectOPDNumber = dt.Rows(0)("directopdnumber") & ""}
        End Function

        ''' <summary>The prescription settings of the hospital, the first one as in HospitalBLL.Retrieve.</summary>
        Public Function GetHospitalSettings() As HospitalSettingsDto
            ' Ordering by hoc_code with LIMIT 1 picks the hospital with the lowest code.
            Dim dt As DataTable = GetTable("SELECT hsc_emergencyphone, hsc_checkmedgen, hsc_genericnameonly FROM hospital ORDER BY hoc_code LIMIT 1")
            If dt.Rows.Count = 0 Then Return New HospitalSettingsDto
            ' A DBNull flag reads as False, because AndAlso keeps CBool from ever receiving
            ' DBNull.
            Return New HospitalSettingsDto With {.EmergencyPhoneNumber = dt.Rows(0)("hsc_emergencyphone") & "",
                .CheckMedGen = dt.Rows(0)("hsc_checkmedgen") IsNot DBNull.Value AndAlso CBool(dt.Rows(0)("hsc_checkmedgen")),
                .chkGenericnameonly = dt.Rows(0)("hsc_genericnameonly") IsNot DBNull.Value AndAlso CBool(dt.Rows(0)("hsc_genericnameonly"))}
        End Function

    End Class

End Namespace
