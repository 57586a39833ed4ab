''' <summary>
''' Drives the medicine return print end to end through the site. Each test sends a ReqType and a
''' return serial, searches the PDF text for fixture values, and reads mrn_printcount back through
''' PrintCount to see whether the print was counted. Returns 9501 to 9505 cover the plain, B2B,
''' inpatient, IGST and complimentary cases, and 9999 is a return that does not exist. Counts are
''' compared with a value read just before the print, unless a test sets the count itself first.
''' </summary>
Public Class MedicineReturnTests

    Private Shared Function PrintCount(ByVal medReturn As Integer) As Integer
        Return CInt(Site.Query("SELECT mrn_printcount FROM ph_medreturn WHERE mrc_slno = " & medReturn))
    End Function

    <Fact>
    Public Sub ReturnReachesUserAsPdfAndRaisesCount()
        Dim before As Integer = PrintCount(9501)
        Dim response = New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9501")
        ' The response names the file MedicineReturn.pdf in its Content-Disposition header.
        Assert.Contains("MedicineReturn.pdf", response.Content.Headers.ContentDisposition.ToString())
        Dim text As String = Site.PdfText(response)
        ' Each item line carries its batch and expiry. The total of 28.000 is the items' 8.000
        ' plus 20.000 and is also spelled in words.
        For Each expected In {"MEDICINE RETURN", "Mr. John Mathew", "MR-9501", "12/12/2026", "PB-9101", "Paracetamol", "B-771",
                              "31/08/2027", "8.000", "Amoxicillin", "B-905", "20.000", "28.000", "Rial Twenty Eight Only"}
            Assert.Contains(expected, text)
        Next
        Assert.Equal(before + 1, PrintCount(9501))
        ' The printed text must not contain the raw Address1 field name.
        Assert.DoesNotContain("Address1", text)
    End Sub

    <Fact>
    Public Sub ComplimentaryReturnPaysZeroInFiguresAndWords()
        Dim text As String = Site.PdfText(New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9505"))
        ' A complimentary return spells zero in words, not the item value of eight.
        Assert.Contains("COMPLIMENTARY BILL", text)
        Assert.Contains("Rial Zero Only", text)
        Assert.DoesNotContain("Rial Eight Only", text)
    End Sub

    <Fact>
    Public Sub CustomerWithGstinUnderB2BCounterGetsB2BTemplate()
        ' As with bills, only counter C2 applies the B2B template to a customer with a GSTIN.
        Dim b2bCounter As New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C2")
        Dim text As String = Site.PdfText(b2bCounter.Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9502"))
        Assert.Contains("Apex Traders", text)
        Assert.Contains("29ABCDE1234F1Z5", text)
        Assert.DoesNotContain("29ABCDE1234F1Z5", Site.PdfText(New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9502")))
    End Sub

    <Fact>
    Public Sub IgstAndInpatientReturnsUseTheirOwnItemTables()
        Dim igst As String = Site.PdfText(New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9504"))
        ' Return 9504 prints the IGST column with its tax amount of 0.960.
        Assert.Contains("IGST%", igst)
        Assert.Contains("0.960", igst)
        Dim inpatient As String = Site.PdfText(New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9503"))
        ' Inpatient return 9503 uses the IP table, with the generic name and the bed, and has no
        ' IGST column.
        Assert.Contains("IP CREDIT BILL", inpatient)
        Assert.Contains("GENERIC : ACETAMINOPHEN", inpatient)
        Assert.Contains("BED-7", inpatient)
        Assert.DoesNotContain("IGST%", inpatient)
    End Sub

    <Fact>
    Public Sub UnknownReturnGivesNoPdfAndCountsNothing()
        Dim before As Integer = PrintCount(9501)
        Assert.Null(Site.PdfText(New Site().Send("ReqType=BL_PrintMedicineReturn&MRCSLNO=9999")))
        Assert.Equal(before, PrintCount(9501))
    End Sub

    <Fact>
    Public Sub ApiGivesReturnOnlyForTheRightSession()
        ' The return API hashes the serial alone, so the session value is made from 9501.
        Dim session As String = Site.ApiSession("9501")
        Dim caller As New Site("")
        Assert.Contains("MR-9501", Site.PdfText(caller.Send("ReqType=BL_PrintMedicineReturnAPI&MRCSLNO=9501&HoCode=H1&Session=" & session)))
        ' Dropping the first character of the hash is enough for the request to be refused.
        Dim refused = caller.Send("ReqType=BL_PrintMedicineReturnAPI&MRCSLNO=9501&HoCode=H1&Session=" & session.Substring(1))
        Assert.StartsWith("Authentication failed", refused.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub PrintButtonPostbackRaisesReturnCountByOne()
        ' Starting from a count of 1, one postback makes the count 2.
        Site.Query("UPDATE ph_medreturn SET mrn_printcount = 1 WHERE mrc_slno = 9502")
        Call New Site().ClickPrintButton("BL_PrintMedicineReturn", "9502")
        Assert.Equal(2, PrintCount(9502))
    End Sub
End Class
