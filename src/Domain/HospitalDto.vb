Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalDto
        Public Property HospitalName As String
        Public Property HospitalAddress As String
        Public Property HospitalPhone As String
        ''' <summary>Decimal places of amounts; 0 means the default.</summary>
        Public Property HospitalDecimal As Integer
        ''' <summary>Decimal places of inventory quantities; 0 means the default.</summary>
        Public Property Hon_Inventorydecimal As Integer
    End Class

End Namespace
