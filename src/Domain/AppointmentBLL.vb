Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>Appointments; PatientDetails makes one and calls nothing on it.</summary>
    Public Class AppointmentBLL
    End Class

End Namespace
