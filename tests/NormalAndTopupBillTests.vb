Imports System.Text.RegularExpressions

''' <summary>
''' Prints bills through PrintPharmacy.aspx, which returns a PDF. Site.PdfText turns the PDF into
''' text with pdftotext -layout, and each test checks that text, along with the bill's stored print
''' count.
''' </summary>
Public Class NormalAndTopupBillTests

    ''' <summary>
    ''' The counter code goes in as PHCode and picks the layout: C1 prints with GST, C3 prints the
    ''' plain template, and C4 is used for the top-up bill.
    ''' </summary>
    Private Shared Function SignedInAt(ByVal counter As String) As Site
        Return New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHOUTLET=Main Outlet&PHCode=" & counter)
    End Function

    ''' <summary>The PDF's text at counter, with each run of spaces made one.</summary>
    Private Shared Function PlainText(ByVal counter As String, ByVal query As String) As String
        ' Joins runs of spaces and tabs into one space, so checks do not depend on layout padding,
        ' while newlines stay in place; a response that is not a PDF makes PdfText return Nothing,
        ' and Replace then throws.
        Return Regex.Replace(Site.PdfText(SignedInAt(counter).Send(query)), "[ \t]+", " ")
    End Function

    <Fact>
    Public Sub NormalBillPrintsAsPdfAndRaisesCount()
        ' Each print adds one to bmn_printcount, so the count is read first and compared after the
        ' print.
        Dim before As Integer = Site.BillPrintCount(9201)
        Dim text As String = Site.PdfText(SignedInAt("C1").Send("ReqType=BLNormal_PrintBill&Bill_SLNO=9201"))
        For Each expected In {"PB-9201", "Mr. John Mathew", "Paracetamol", "Amoxicillin", "70.000", "Rial Seventy Only", "GSTIN: 27AAAPH1234C1Z5"}
            Assert.Contains(expected, text)
        Next
        Assert.Equal(before + 1, Site.BillPrintCount(9201))
    End Sub

    <Fact>
    Public Sub GstTotalsStandUnderTheirHeaders()
        ' The layout text keeps columns aligned, so character offsets on different lines can be
        ' compared as columns.
        Dim lines As String() = Site.PdfText(SignedInAt("C1").Send("ReqType=BLNormal_PrintBill&Bill_SLNO=9201")).Split(ChrW(10))
        Dim header As String = lines.First(Function(l) l.Contains(" Rate ") AndAlso l.Contains("Discount"))
        Dim totals As String = lines.First(Function(l) l.Contains("Total ") AndAlso l.Contains("70.000"))
        ' The totals label must start within two characters of the Rate header: with Rate at index
        ' 40, Total may sit anywhere from 38 to 42.
        Assert.InRange(totals.IndexOf("Total"), header.IndexOf("Rate") - 2, header.IndexOf("Rate") + 2)
    End Sub

    <Fact>
    Public Sub CashBillInThePlainLayoutClaimsNothing()
        Dim plain As String = PlainText("C3", "ReqType=BLNormal_PrintBill&Bill_SLNO=9402")
        Assert.Contains("PB-9402", plain)
        Assert.Contains("Claimed Amount 0.000", plain)
    End Sub

    <Fact>
    Public Sub CounterWithoutGstGetsThePlainTemplate()
        Dim plain As String = Site.PdfText(SignedInAt("C3").Send("ReqType=BLNormal_PrintBill&Bill_SLNO=9201"))
        For Each expected In {"PB-9201", "Paracetamol", "Amoxicillin", "70.000", "Rial Seventy Only", "Tax%"}
            Assert.Contains(expected, plain)
        Next
        ' The same bill 9201 printed at counter C3 must carry no GSTIN line.
        Assert.DoesNotContain("GSTIN", plain)
    End Sub

    <Fact>
    Public Sub TopupBillShowsCreditColumnUnderTcAndCopayUnderOc()
        Dim before As Integer = Site.BillPrintCount(9301)
        ' Type=TC prints the credit party's share and Type=OC the copay share; both prints count
        ' against the same bill.
        Dim credit As String = Site.PdfText(SignedInAt("C4").Send("ReqType=BL_PrintTopBill&Bill_SLNO=9301&Type=TC"))
        For Each expected In {"9301", "CREDIT BILL - Apex Traders", "Paracetamol", "Amoxicillin", "Credit", "16.500", "43.500"}
            Assert.Contains(expected, credit)
        Next
        ' The copay column belongs only to the OC print.
        Assert.DoesNotContain("pay/Deduct", credit)
        Assert.Equal(before + 1, Site.BillPrintCount(9301))
        Dim copay As String = Site.PdfText(SignedInAt("C4").Send("ReqType=BL_PrintTopBill&Bill_SLNO=9301&Type=OC"))
        For Each expected In {"CREDIT BILL - Gulf Assurance", "pay/Deduct", "3.500", "6.500"}
            Assert.Contains(expected, copay)
        Next
        Assert.Equal(before + 2, Site.BillPrintCount(9301))
    End Sub

    <Fact>
    Public Sub TopupBillWithoutTaxLayoutBillsTheCopayToTheOtherInsurer()
        Dim plain As String = PlainText("C3", "ReqType=BL_PrintTopBill&Bill_SLNO=9301&Type=TC")
        ' In the extracted text the label and amount touch with no space between them, and
        ' PlainText never adds one.
        Assert.Contains("Billed to Other Insurance10.000", plain)
        Assert.Contains("Claimed 10.000", plain)
    End Sub
End Class
