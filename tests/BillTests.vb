Imports System.Net.Http

Public Class BillTests

    ''' <summary>
    ''' Writes the print count straight into ph_bill so that each test starts from a known count.
    ''' </summary>
    Private Shared Sub SetPrintCount(ByVal bill As Integer, ByVal count As Integer)
        Site.Query("UPDATE ph_bill SET bmn_printcount = " & count & " WHERE bmc_slno = " & bill)
    End Sub

    <Fact>
    Public Sub PrintsBillAsPdfAndRaisesCount()
        ' With a count of 0 the print is the original: it has no Duplicate Bill mark, and the
        ' count becomes 1.
        SetPrintCount(9101, 0)
        Dim text As String = Site.PdfText(New Site().Send("ReqType=BL_PrintBill&Bill_SLNO=9101"))
        Assert.NotNull(text)
        For Each expected In {"City Care Hospital", "Mr. John Mathew", "PB-9101", "CASH BILL", "Paracetamol", "20.000",
                              "Amoxicillin", "50.000", "70.000", "Rial Seventy Only"}
            Assert.Contains(expected, text)
        Next
        Assert.DoesNotContain("Duplicate Bill", text)
        Assert.DoesNotContain("CANCELLED", text)
        Assert.Equal(1, Site.BillPrintCount(9101))
    End Sub

    <Fact>
    Public Sub ReprintIsDuplicateUnlessUserMayPrintOriginal()
        ' A count of 2 marks the reprint as a duplicate and raises the count to 3. User U2 at the
        ' same counter still gets the print without the mark.
        SetPrintCount(9101, 2)
        Assert.Contains("Duplicate Bill", Site.PdfText(New Site().Send("ReqType=BL_PrintBill&Bill_SLNO=9101")))
        Assert.Equal(3, Site.BillPrintCount(9101))
        Dim allowed As New Site("HoCode=H1&UserName=Ravi&UserCode=U2&PHCode=C1")
        Assert.DoesNotContain("Duplicate Bill", Site.PdfText(allowed.Send("ReqType=BL_PrintBill&Bill_SLNO=9101")))
    End Sub

    <Fact>
    Public Sub CancelledBillIsMarked()
        ' The parameter name cancelStaus is spelled as the page reads it; it adds CANCELLED to the
        ' bill title.
        Assert.Contains("CASH BILL CANCELLED", Site.PdfText(New Site().Send("ReqType=BL_PrintBill&Bill_SLNO=9101&cancelStaus=Y")))
    End Sub

    <Fact>
    Public Sub CustomerWithGstinUnderB2BCounterGetsB2BTemplate()
        ' The customer on bill 9102 has a GSTIN. Only counter C2 turns that into the B2B invoice;
        ' the default site's counter prints the normal template.
        Dim b2bCounter As New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C2")
        Dim text As String = Site.PdfText(b2bCounter.Send("ReqType=BL_PrintBill&Bill_SLNO=9102"))
        Assert.Contains("TAX INVOICE (B2B)", text)
        Assert.Contains("Apex Traders", text)
        Assert.Contains("29ABCDE1234F1Z5", text)
        Assert.DoesNotContain("TAX INVOICE (B2B)", Site.PdfText(New Site().Send("ReqType=BL_PrintBill&Bill_SLNO=9102")))
    End Sub

    <Fact>
    Public Sub UnknownBillSendsNoPdfAndCountsNothing()
        ' An unknown serial sends no PDF, and the count of a real bill is read to show that
        ' nothing else was counted.
        Dim before As Integer = Site.BillPrintCount(9101)
        Dim response As HttpResponseMessage = New Site().Send("ReqType=BL_PrintBill&Bill_SLNO=9999")
        Assert.Null(Site.PdfText(response))
        Assert.Equal(before, Site.BillPrintCount(9101))
    End Sub

    <Fact>
    Public Sub ApiPrintsBillOnlyForTheRightSession()
        ' An empty session string means there is no signed-in user, so the user must come from the
        ' portal settings of HoCode H1. The hash covers the serial and outlet code joined as
        ' 9101O1.
        Dim caller As New Site("")
        Dim query As String = "ReqType=BL_PrintBillAPI&Bill_SLNO=9101&oucode=O1&HoCode=H1&Session="
        Dim text As String = Site.PdfText(caller.Send(query & Site.ApiSession("9101O1")))
        Assert.Contains("PB-9101", text)
        Assert.Contains("Billed By: asha", text)
        Dim refused As String = caller.Send(query & Site.ApiSession("9102O1")).Content.ReadAsStringAsync().Result
        Assert.StartsWith("Authentication failed", refused)
        ' HoCode H9 passes the hash check but has no portal user, so no PDF comes back.
        Assert.Null(Site.PdfText(caller.Send("ReqType=BL_PrintBillAPI&Bill_SLNO=9101&oucode=O1&HoCode=H9&Session=" & Site.ApiSession("9101O1"))))
    End Sub

    <Fact>
    Public Sub PrintButtonPostbackRaisesCountByOne()
        Dim browser As New Site()
        SetPrintCount(9102, 4)
        ' A print-button postback with serial 9102 raises the count from 4 to 5; a postback with
        ' no serial leaves it at 5.
        browser.ClickPrintButton("BL_PrintBill", "9102")
        Assert.Equal(5, Site.BillPrintCount(9102))
        browser.ClickPrintButton("BL_PrintBill", "")
        Assert.Equal(5, Site.BillPrintCount(9102))
    End Sub
End Class
