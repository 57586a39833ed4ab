Imports System.Text.RegularExpressions

Public Class InsuredAndSettledBillTests

    ''' <summary>The PDF's text with each run of spaces made one, so a label and its value read as one line.</summary>
    Private Shared Function Print(ByVal query As String) As String
        Dim text As String = Site.PdfText(New Site().Send(query))
        Assert.NotNull(text)
        Return Regex.Replace(text, "[ \t]+", " ")
    End Function

    <Fact>
    Public Sub InsuredBillPrintsPatientInsurerItemsAndAmounts()
        Dim before As Integer = Site.BillPrintCount(9401)
        Dim text As String = Print("ReqType=BLIns_PrintBill&Bill_SLNO=9401")
        ' Insured bill 9401 names the insurer, the plan and the corporate. Both the co-payment of
        ' 35 and the claim of 239 are spelled in words, and the print count rises by one.
        For Each expected In {"INSURANCE OP CREDIT BILL", "PB-9401", "Mr. John Mathew", "Star Health", "Gold Plan", "Corporate",
                              "Paracetamol", "Amoxicillin", "195.000", "78.000", "Rial Thirty Five Only", "Rial Two Hundred Thirty Nine Only"}
            Assert.Contains(expected, text)
        Next
        Assert.Equal(before + 1, Site.BillPrintCount(9401))
        Assert.Null(Site.PdfText(New Site().Send("ReqType=BLIns_PrintBill&Bill_SLNO=9999")))
    End Sub

    <Fact>
    Public Sub InsuredBillComputesClaimCopayAndNet()
        Dim text As String = Print("ReqType=BLIns_PrintBill&Bill_SLNO=9401")
        ' The payable and the cash line both equal the co-payment of 35, and the claimed amount of
        ' 239 is printed separately from them.
        For Each expected In {"Gross: 275.000", "Discount: 10.000", "Sale Tax: 8.000", "Cess: 1.000", "Net Amount: 273.000",
                              "Co-payment: 35.000", "Claimed Amount: 239.000", "Payable: 35.000", "Cash: 35.000", "1.500"}
            Assert.Contains(expected, text)
        Next
        ' A print of a bill that is not settled has no settled amount line.
        Assert.DoesNotContain("Settled Amount", text)
    End Sub

    <Fact>
    Public Sub SettledBillsPrintSettledAndPendingAmounts()
        Dim before As Integer = Site.BillPrintCount(9402)
        ' Cash bill 9402 is settled in full, so the settled amount equals the payable of 273, the
        ' pending amount is 0, and the words spell 273.
        Dim cash As String = Print("ReqType=BL_PrintSettledBill&Bill_SLNO=9402")
        For Each expected In {"SETTLED CASH BILL", "PB-9402", "Paracetamol", "Amoxicillin", "Payable: 273.000", "Settled Amount 273.000",
                              "Pending Amount 0.000", "Cash: 273.000", "Rial Two Hundred Seventy Three Only"}
            Assert.Contains(expected, cash)
        Next
        ' A cash bill prints no insurer.
        Assert.DoesNotContain("Star Health", cash)
        Assert.Equal(before + 1, Site.BillPrintCount(9402))
        ' Insured bill 9401 has 20 of its payable 35 settled, which leaves 15 pending; the words
        ' spell the settled 20.
        Dim insured As String = Print("ReqType=BLIns_PrintSettledBill&Bill_SLNO=9401")
        For Each expected In {"SETTLED OP CREDIT BILL", "Star Health", "Paracetamol", "Amoxicillin", "Payable: 35.000",
                              "Settled Amount 20.000", "Pending Amount 15.000", "Claimed Amount: 239.000", "Rial Twenty Only"}
            Assert.Contains(expected, insured)
        Next
        Assert.Null(Site.PdfText(New Site().Send("ReqType=BL_PrintSettledBill&Bill_SLNO=9999")))
    End Sub

    <Fact>
    Public Sub SettledBillTypeDecidesPayableAndCash()
        ' Printing insured bill 9401 through the cash settled request still shows the settled 20
        ' as cash, with 15 pending.
        Dim opCredit As String = Print("ReqType=BL_PrintSettledBill&Bill_SLNO=9401")
        Assert.Contains("Cash: 20.000", opCredit)
        Assert.Contains("Pending Amount 15.000", opCredit)
        ' Credit bill 9403 prints the same under either request type: the payable is 0, and there
        ' are no settled or pending lines.
        For Each query In {"ReqType=BL_PrintSettledBill&Bill_SLNO=9403", "ReqType=BLIns_PrintSettledBill&Bill_SLNO=9403"}
            Dim credit As String = Print(query)
            Assert.Contains("SETTLED CREDIT BILL", credit)
            Assert.Contains("Payable: 0.000", credit)
            Assert.DoesNotContain("Settled Amount", credit)
            Assert.DoesNotContain("Pending Amount", credit)
        Next
    End Sub
End Class
