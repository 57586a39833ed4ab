Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Core.TParse

''' <summary>The rules of the helpers that the print jobs rest on.</summary>
Public Class GenFunctionTests

    <Fact>
    Public Sub NumberToWordsSpellsWholeAndCoins()
        Dim gen As New GenFunction
        ' The arguments are the amount, decimal places, whole unit, coin unit and a case flag;
        ' zero still gets its whole unit.
        Assert.Equal("Rial Zero Only", gen.NumberToWords(0D, 3, "Rial", "Baisa", ""))
        ' With 3 decimal places, 15.005 splits into 15 and a coin part of 5.
        Assert.Equal("Rial Fifteen and Five Baisa Only", gen.NumberToWords(15.005D, 3, "Rial", "Baisa", ""))
        ' A whole amount has no coin clause.
        Assert.Equal("Rial Forty Two Only", gen.NumberToWords(42D, 2, "Rial", "Baisa", ""))
        ' At 2 decimal places, .5 reads as 50 coins, and the whole part uses million and thousand
        ' groups.
        Assert.Equal("Rupees One Million Two Hundred Thousand Seven Hundred Nineteen and Fifty Paise Only",
                     gen.NumberToWords(1200719.5D, 2, "Rupees", "Paise", ""))
        ' At 3 decimal places, 100.0006 rounds to 100.001, which is one baisa; the flag Y gives
        ' lowercase text.
        Assert.Equal("rial one hundred and one baisa only", gen.NumberToWords(100.0006D, 3, "Rial", "Baisa", "Y"))
    End Sub
    <Fact>
    Public Sub GetPrintTableReadsEveryNamedSectionAndSkipsBrokenOnes()
        ' Each section sits inside an HTML comment between PrintTableStart and PrintTableEnd; the
        ' second section is malformed.
        Dim html As String = "<p>bill</p><!--[PrintTableStart]<PrintTable Name=""[Item List]"" TableStyle=""width:100%;"" ItemSubTotal=""True"">" &
            "<Fields id=""Sl#"" Title=""No"" Visible=""True"" HeaderStyle=""h;"" ItemStyle=""i;"" FooterStyle=""f;"" />" &
            "<Fields id=""Generic"" Title=""Generic"" Visible=""true"" HeaderStyle="""" ItemStyle="""" /></PrintTable>[PrintTableEnd]-->" &
            "<!--[PrintTableStart]<PrintTable Name=""[Broken]""><Fields>[PrintTableEnd]-->" &
            "<!--[PrintTableStart] <PrintTable Name=""[Item Tax]"" ItemSubDetails=""HSN [HSNCODE]""/> [PrintTableEnd]-->"
        Dim tables As PrintTableList = New GenFunction().GetPrintTable(html)
        ' The malformed section is dropped, which leaves two tables.
        Assert.Equal(2, tables.Count)
        Dim items As PrintTable = tables.GetPrintTable("[Item List]")
        Assert.Equal("width:100%;", items.TableStyle)
        Assert.True(items.ItemSubTotal)
        Assert.Equal({"Sl#", "Generic"}, items.Fields.Select(Function(f) f.Id))
        Assert.Equal({"No", "h;", "i;", "f;"}, {items.Fields(0).Title, items.Fields(0).HeaderStyle, items.Fields(0).ItemStyle, items.Fields(0).FooterStyle})
        Assert.True(items.Fields(0).Visible)
        ' Visible is true only for the exact text True, so lowercase true reads as false.
        Assert.False(items.Fields(1).Visible)
        ' A missing ItemSubTotal attribute reads as false.
        Assert.False(tables.GetPrintTable("[Item Tax]").ItemSubTotal)
        Assert.Equal("HSN [HSNCODE]", tables.GetPrintTable("[Item Tax]").ItemSubDetails)
        Assert.Null(tables.GetPrintTable("[Broken]"))
        ' HTML with no markers gives an empty list rather than Nothing.
        Assert.Empty(New GenFunction().GetPrintTable("<p>no tables</p>"))
    End Sub
End Class
