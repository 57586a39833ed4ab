Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Doctor fields that DoctorBLL.Retrieve fills from the doctor table; each starts empty, not
    ''' Nothing.
    ''' </summary>
    Public Class DoctorDto
        Public Property DocName As String = ""
        Public Property DocQualification As String = ""
        Public Property Speciality As String = ""
        Public Property DepartmentName As String = ""
        Public Property DocRegNo As String = ""
    End Class

End Namespace
