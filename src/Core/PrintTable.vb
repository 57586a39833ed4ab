Imports System.Collections.Generic

Namespace Cylaza.Mediware.CAS.Core.TParse

    ''' <summary>One column of a print table, read from a Fields element of the template.</summary>
    Public Class PrintField
        Public Property Id As String = ""
        Public Property Title As String = ""
        Public Property Visible As Boolean
        Public Property HeaderStyle As String = ""
        Public Property ItemStyle As String = ""
        Public Property FooterStyle As String = ""
    End Class

    ''' <summary>
    ''' The layout of one item table of a template, read from a
    ''' &lt;!--[PrintTableStart] &lt;PrintTable Name="[Item List]" .../&gt; [PrintTableEnd]--&gt; section.
    ''' </summary>
    Public Class PrintTable
        Public Property Name As String = ""
        Public Property TableStyle As String = ""
        Public Property HeaderRowStyle As String = ""
        Public Property HeaderDefaultCellStyle As String = ""
        Public Property ItemRowStyle As String = ""
        Public Property ItemDefaultCellStyle As String = ""
        Public Property FooterRowStyle As String = ""
        Public Property FooterDefaultCellStyle As String = ""
        Public Property ItemSubDetails As String = ""
        Public Property ItemSubTotal As Boolean
        Public Property Fields As New List(Of PrintField)
    End Class

    ''' <summary>The print tables of a template, found by their names.</summary>
    Public Class PrintTableList
        Inherits List(Of PrintTable)

        ''' <summary>The table named tableName, or Nothing when the template has none.</summary>
        Public Function GetPrintTable(ByVal tableName As String) As PrintTable
            Return Find(Function(t) t.Name = tableName)
        End Function
    End Class

End Namespace
