Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Domain

    Public Class DoctorBLL

        ''' <summary>The doctors that crit selects (by "DoCode").</summary>
        Public Function Retrieve(ByVal crit As Criteria) As List(Of DoctorDto)
            ' "DoCode" is the only field crit may name; ToWhere throws for any other field or
            ' operator, and this map gives its column.
            Dim columns As New Dictionary(Of String, String) From {{"DoCode", "doc_code"}}
            Dim doctors As New List(Of DoctorDto)
            ' An empty crit adds no WHERE, so every doctor comes back ordered by code; crit.Values
            ' fill @p0, @p1, ... in Add order.
            For Each row As DataRow In GetTable("SELECT * FROM doctor" & crit.ToWhere(columns) & " ORDER BY doc_code", crit.Values.ToArray()).Rows
                ' Appending "" turns a NULL column into an empty string.
                doctors.Add(New DoctorDto With {.DocName = row("doc_name") & "", .DocQualification = row("doc_qual") & "",
                    .Speciality = row("speciality") & "", .DepartmentName = row("dpc_desc") & "", .DocRegNo = row("doc_regno") & ""})
            Next
            Return doctors
        End Function

        ''' <summary>The stored signature image (SIG) of doctor doCode.</summary>
        Public Function GetDoctorSignature(ByVal doCode As String) As DataTable
            Return GetTable("SELECT sig FROM doctor WHERE doc_code = @p0", doCode)
        End Function

    End Class

End Namespace
