Imports Cylaza.Mediware.CAS.Core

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

    <Fact>
    Public Sub NumberToWordsSpellsWholeAndCoins()
        Dim gen As New GenFunction
        Assert.Equal("Rial Zero Only", gen.NumberToWords(0D, 3, "Rial", "Baisa", ""))
        Assert.Equal("Rial Fifteen and Five Baisa Only", gen.NumberToWords(15.005D, 3, "Rial", "Baisa", ""))
        Assert.Equal("Rial Forty Two Only", gen.NumberToWords(42D, 2, "Rial", "Baisa", ""))
        Assert.Equal("Rupees One Million Two Hundred Thousand Seven Hundred Nineteen and Fifty Paise Only",
                     gen.NumberToWords(1200719.5D, 2, "Rupees", "Paise", ""))
        Assert.Equal("rial one hundred and one baisa only", gen.NumberToWords(100.0006D, 3, "Rial", "Baisa", "Y"))
    End Sub
End Class
