Public Class PettyCashTests

    <Fact>
    Public Sub PrintsVoucherWithLinesTotalAndWords()
        Dim area As String = Site.PrintArea(New Site().Page("ReqType=PH_PettyCash&pccSlno=9001"))
        For Each expected In {"City Care Hospital", "12 Main Road", "555-0100", "PC-9001", "01/12/2026", "Expense",
                              "Tea supplies", "12.500", "Courier &lt;fast&gt;", "7.250", "Main Counter", "Asha",
                              "Total: 19.750", "Rial Nineteen and Seven Hundred Fifty Baisa Only"}
            Assert.Contains(expected, area)
        Next
        Assert.DoesNotContain("(Cancelled)", area)
    End Sub

    <Fact>
    Public Sub CancelledVoucherIsMarked()
        Assert.Contains("(Cancelled)", Site.PrintArea(New Site().Page("ReqType=PH_PettyCash&pccSlno=9002")))
    End Sub

    <Fact>
    Public Sub UnknownVoucherLeavesPrintAreaEmpty()
        Assert.Equal("", Site.PrintArea(New Site().Page("ReqType=PH_PettyCash&pccSlno=9999")))
    End Sub
End Class
