' Pulls the XML placed between the PrintTableStart and PrintTableEnd markers of an HTML comment
' and turns each Fields element into a PrintField on a PrintTable. Any error ends parsing and
' returns the tables finished so far.
Imports System.Collections.Generic
Imports System.Web.HttpContext
Imports System.Math
Imports Cylaza.Mediware.CAS.Core.TParse
Imports System.Xml

Partial Class Pharmacy_PrintPharmacy
    Inherits System.Web.UI.Page

    Public Function GetPrintTable(ByVal sHtml As String) As Generic.List(Of PrintTable)
        Dim lstTables As New Generic.List(Of PrintTable)
        Dim intS As Integer
        Dim intE As Integer
        Dim sXml As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        sXml = ""
        Try
            intS = sHtml.IndexOf("<!--[PrintTableStart]")
            If intS >= 0 Then
                ' The end marker is searched from the string's start, not after the start marker,
                ' and a result of 0 also counts as missing.
                intE = sHtml.IndexOf("[PrintTableEnd]-->")
                If intE <= 0 Then
                    Throw New Exception("PrintTable End not found")
                Else
                    ' 21 is the length of "<!--[PrintTableStart]", so a marker at index 0 puts the
                    ' XML body at index 21.
                    sXml = sHtml.Substring(intS + 21, intE - (intS + 21)).Trim
                    Try
                        xmlDoc.LoadXml(sXml)
                    Catch ex As Exception
                        Throw New Exception("Xml parse error")
                    End Try
                    ' The path matches only a root element named PrintTable, so at most one table
                    ' is built.
                    For Each xntable As XmlNode In xmlDoc.SelectNodes("/PrintTable")
                        Dim iTable As New PrintTable
                        For Each xnfields As XmlNode In xntable.SelectNodes("Fields")
                            Dim fld As New PrintField
                            ' A missing attribute throws, and that table is dropped because it has
                            ' not yet been added to the list.
                            fld.Id = xnfields.Attributes("id").InnerText
                            fld.Title = xnfields.Attributes("Title").InnerText
                            ' Only the exact, case-sensitive text "True" makes the field visible.
                            fld.Visible = IIf(xnfields.Attributes("Visible").InnerText = "True", True, False)
                            fld.HeaderStyle = xnfields.Attributes("HeaderStyle").InnerText
                            fld.ItemStyle = xnfields.Attributes("ItemStyle").InnerText
                            iTable.Fields.Add(fld)
                        Next
                        lstTables.Add(iTable)
                    Next
                End If
            Else
                Throw New Exception("PrintTable Start not found")
            End If
            Return lstTables
        Catch ex As Exception
            Return lstTables
        Finally
        End Try
    End Function

End Class
