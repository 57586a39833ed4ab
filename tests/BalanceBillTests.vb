Imports System.Text.RegularExpressions

Public Class BalanceBillTests

    ''' <summary>
    ''' Signs in as one user at the given pharmacy counter and sends the query. It then squeezes
    ''' each run of spaces and tabs to one space, so a label and its value can be matched as one
    ''' string.
    ''' </summary>
    Private Shared Function Print(ByVal counter As String, ByVal query As String) As String
        Dim text As String = Site.PdfText(New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C1&PHCounter=" & counter).Send(query))
        Assert.NotNull(text)
        Return Regex.Replace(text, "[ \t]+", " ")
    End Function

    <Fact>
    Public Sub BalanceBillHoldsTheRemainingItemsOnly()
        ' The bill serial is sent in quotes, and the expectations show that bill 9601 is still
        ' found.
        Dim text As String = Print("C5", "ReqType=BL_PrintMedicineReturnBalance&bmcSlno='9601'&mrcslno=9601")
        ' Cetirizine at 61.740 plus Insulin at 101.000 make the net 162.740. Counter C5 rounds
        ' that down to a payable of 162.500, which the words spell as 162 rial and 500 baisa.
        For Each expected In {"BALANCE BILL AFTER RETURN", "PB-9601", "john mathew", "Cetirizine", "61.740", "Insulin", "101.000",
                              "Net Amount 162.740", "Payable 162.500", "Rial One Hundred Sixty Two and Five Hundred Baisa Only"}
            Assert.Contains(expected, text)
        Next
        ' Paracetamol was returned, so it must not appear on the balance.
        Assert.DoesNotContain("Paracetamol", text)
    End Sub

    <Fact>
    Public Sub PayableFollowsTheCountersRounding()
        Dim payable = Function(counter As String) Regex.Match(Print(counter, "ReqType=BL_PrintMedicineReturnBalance&bmcSlno=9601&mrcslno=9601"),
                                                              "Payable ([0-9.,]+)").Groups(1).Value
        ' Counters C5 and C7 round 162.740 to 162.500, while C6 and C8 round it to 163.000. With
        ' no PHCounter in the session, the payable stays at the net 162.740.
        Assert.Equal("162.500", payable("C5"))
        Assert.Equal("163.000", payable("C6"))
        Assert.Equal("162.500", payable("C7"))
        Assert.Equal("163.000", payable("C8"))
        Dim noCounter As String = Site.PdfText(New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C1").Send("ReqType=BL_PrintMedicineReturnBalance&bmcSlno=9601&mrcslno=9601"))
        Assert.Equal("162.740", Regex.Match(Regex.Replace(noCounter, "[ \t]+", " "), "Payable ([0-9.,]+)").Groups(1).Value)
    End Sub

    <Fact>
    Public Sub InpatientBalanceUsesTheIpItemTable()
        Dim text As String = Print("C5", "ReqType=BL_PrintMedicineReturnBalance&bmcSlno=9103&mrcslno=9503")
        Assert.Contains("IP CREDIT BILL", text)
        Assert.Contains("BED-7", text)
        Assert.Contains("GENERIC : ACETAMINOPHEN", text)
        Assert.Contains("16.000", text)
        ' The generic-name line comes only from the inpatient item table, so outpatient bill 9601
        ' has none.
        Assert.DoesNotContain("GENERIC :", Print("C5", "ReqType=BL_PrintMedicineReturnBalance&bmcSlno=9601&mrcslno=9601"))
    End Sub

    <Fact>
    Public Sub NothingLeftGivesOnlyTheWarning()
        ' Bill 9602 has nothing left after its return. The page therefore sends no PDF, shows the
        ' warning script and leaves the print area empty.
        Dim response = New Site("HoCode=H1&UserName=Asha&UserCode=U1&PHCode=C1&PHCounter=C5").Send("ReqType=BL_PrintMedicineReturnBalance&bmcSlno=9602&mrcslno=9602")
        Dim html As String = response.Content.ReadAsStringAsync().Result
        Assert.Null(Site.PdfText(response))
        Assert.Contains("ShowError('Warning', 'There is no balance item.');", html)
        Assert.Equal("", Site.PrintArea(html))
    End Sub
End Class
