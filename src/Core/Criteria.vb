Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' The filter of a Retrieve call: each Add is one condition on a field, joined to the one
    ''' before it by its joiner ("AND" when blank). Values always travel as parameters.
    ''' </summary>
    Public Class Criteria
        Friend ReadOnly Items As New List(Of String())
        Friend ReadOnly Values As New List(Of Object)

        Public Sub Add(ByVal fieldName As String, ByVal op As String, ByVal value As Object, ByVal joiner As String)
            Items.Add(New String() {fieldName, op, joiner})
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Items.Clear()
            Values.Clear()
        End Sub

        ''' <summary>
        ''' The WHERE clause for these conditions. columns maps each field name that the caller
        ''' allows to its column; any other field or operator throws. Value i is parameter @p(i).
        ''' </summary>
        Friend Function ToWhere(ByVal columns As Dictionary(Of String, String)) As String
            Dim ops As String() = {"=", "<>", "<", ">", "<=", ">=", "LIKE"}
            Dim sql As String = ""
            For i As Integer = 0 To Items.Count - 1
                Dim item As String() = Items(i)
                If Not columns.ContainsKey(item(0)) OrElse Array.IndexOf(ops, item(1).ToUpper()) < 0 Then
                    Throw New ArgumentException("Criteria not allowed: " & item(0) & " " & item(1))
                End If
                If i > 0 Then sql &= If(item(2).ToUpper() = "OR", " OR ", " AND ")
                sql &= columns(item(0)) & " " & item(1) & " @p" & i
            Next
            Return If(sql = "", "", " WHERE " & sql)
        End Function
    End Class

End Namespace
