Imports System.IO
Imports Cylaza.Mediware.CAS.Core
Imports Xunit

Public Class RuleTests
    ''' <summary>
    ''' Worked example: 12,345,678.05 groups as 1 crore, 23 lakh, 45 thousand, 678 rupees and 5
    ''' paise; with two decimals, .5 reads as fifty paise; a zero amount has no paise part.
    ''' </summary>
    <Theory>
    <InlineData(12345678.05, "RUPEES ONE CRORE TWENTY THREE LAKH FORTY FIVE THOUSAND SIX HUNDRED SEVENTY EIGHT AND FIVE PAISE ONLY")>
    <InlineData(1300.5, "RUPEES ONE THOUSAND THREE HUNDRED AND FIFTY PAISE ONLY")>
    <InlineData(0, "RUPEES ZERO ONLY")>
    Public Sub AmountsInWordsUseIndianGroupingAndLeaveOutAZeroCoinPart(ByVal amount As Double, ByVal words As String)
        Assert.Equal(words, New GenFunction().NumberToWords(amount, 2, "Rupees", "Paise"))
    End Sub

    <Fact>
    Public Sub TemplateTablesKeepHiddenFieldsApartAndAMissingTableIsNothing()
        ' Parses the repository's own template, not the site copy that tests change; [Item Tax] is
        ' absent there, so the lookup returns Nothing.
        Dim tables = New GenFunction().GetPrintTable(File.ReadAllText(Path.Combine(HostFixture.RepoRoot, "src", "Html", "PrintDisbillhtml.htm")))
        Dim items = tables.GetPrintTable("[Item List]")
        Assert.Equal("Sl#", items.Fields(0).Id)
        Assert.False(items.Fields.Find(Function(f) f.Id = "Cpt Code").Visible)
        Assert.True(items.Fields.Find(Function(f) f.Id = "Net Amount").Visible)
        Assert.Equal(4, tables.GetPrintTable("[Item Split]").Fields.Count)
        Assert.Null(tables.GetPrintTable("[Item Tax]"))
    End Sub
End Class
