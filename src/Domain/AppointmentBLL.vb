Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class AppointmentBLL

    End Class

End Namespace
