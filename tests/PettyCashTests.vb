''' <summary>
''' Checks the petty cash voucher print by requesting PrintPharmacy.aspx with a voucher number and
''' inspecting only what the page put inside PrintAreaDiv. The tests cover a full voucher, a
''' cancelled voucher, an unknown voucher and a request with no session. The last test reads the
''' whole page instead, to check how session names are written into its script. Each test builds its
''' own Site, so no sign-in state carries from one test to another.
''' </summary>
Public Class PettyCashTests

    <Fact>
    Public Sub PrintsVoucherWithLinesTotalAndWords()
        Dim area As String = Site.PrintArea(New Site().Page("ReqType=PH_PettyCash&pccSlno=9001"))
        ' The expected description is HTML-encoded, and the total 12.500 + 7.250 = 19.750 must
        ' also appear in words.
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
    Public Sub PageRendersAfterTheSessionExpired()
        ' An empty sign-in string skips SignIn.axd, so there is no session; Page still requires
        ' status 200, but the print area must come back empty.
        Assert.Equal("", Site.PrintArea(New Site("").Page("ReqType=PH_PettyCash&pccSlno=9001")))
    End Sub

    <Fact>
    Public Sub PageScriptCarriesSessionNamesAsStrings()
        Dim html As String = New Site("HoCode=H1&UserName=O'Brien&UserCode=U1&PHCode=C1&PHOUTLET=Joe's Outlet").Page("ReqType=PH_PettyCash&pccSlno=9001")
        Assert.Contains("UserName = 'O\u0027Brien';", html)
        Assert.Contains("CounterName = 'Joe\u0027s Outlet';", html)
        Assert.DoesNotContain("O'Brien';", html)
    End Sub
End Class
