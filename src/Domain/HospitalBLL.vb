Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class HospitalBLL

        ''' <summary>The hospitals that crit selects (by "HoCode"), in code order.</summary>
        Public Function Retrieve(ByVal crit As Criteria) As List(Of HospitalDto)
            ' "HoCode" is the only field crit may name; it maps to column hoc_code.
            Dim columns As New Dictionary(Of String, String) From {{"HoCode", "hoc_code"}}
            Dim hospitals As New List(Of HospitalDto)
            ' An empty crit selects every hospital; ordering by hoc_code fixes which row comes
            ' first, the one HospitalInformation takes when no code is given.
            For Each row As DataRow In GetTable("SELECT * FROM hospital" & crit.ToWhere(columns) & " ORDER BY hoc_code", crit.Values.ToArray()).Rows
                ' Text columns get & "" so that a NULL reads as empty.
                hospitals.Add(New HospitalDto With {
                    .HospitalName = row("hoc_name") & "",
                    .HospitalAddress = row("hoc_address") & "",
                    .HospitalPhone = row("hoc_phone") & "",
                    .HospitalDecimal = row("hon_decimal"),
                    .Hon_Inventorydecimal = row("hon_inventorydecimal")})
            Next
            Return hospitals
        End Function

    End Class

End Namespace
