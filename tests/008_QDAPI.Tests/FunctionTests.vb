''' <summary>
''' Checks the worksheet functions added to a SpreadsheetGear workbook set and several text helpers.
''' These cover unit conversion through the estimate's table, numbers written as words, and text
''' chosen by language. They also cover amounts worded in German and Italian, and a formula moved to
''' other separators.
''' </summary>
<Collection("api")>
Public Class FunctionTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub ConvertUnits_InAFormula_UsesTheConversionTable()
        Dim est = F.NewEstimate("Units")
        Try
            ' The invariant culture keeps the comma as the argument separator and the dot as the
            ' decimal mark in the formulas below.
            Dim wb = SpreadsheetGear.Factory.GetWorkbook(Globalization.CultureInfo.InvariantCulture)
            wb.WorkbookSet.Add(New ConvertUnits(est))
            wb.Worksheets(0).Cells("A1").Formula = "=ConvertUnits(2,""cm"",""m"")"
            wb.WorkbookSet.Calculate()
            ' 2 cm in metres is 0.02, compared to 6 decimal places.
            Assert.Equal(0.02, CDbl(wb.Worksheets(0).Cells("A1").Value), 6)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub Num2WordsAndMultiLang_WriteTheTextOfFormulas()
        Dim wb = SpreadsheetGear.Factory.GetWorkbook(Globalization.CultureInfo.InvariantCulture)
        wb.WorkbookSet.Add(New Num2Words(F.Api))
        wb.WorkbookSet.Add(New MultiLang(F.Api))
        Dim cells = wb.Worksheets(0).Cells
        cells("A1").Formula = "=NUM2WORDS(21,""EN"")"
        cells("A2").Formula = "=MULTILANG(""FR"",""{EN}Wall"",""{FR}Mur"")"
        ' German is absent, so the English text is chosen even though the French one is listed
        ' first.
        cells("A3").Formula = "=MULTILANG(""DE"",""{FR}Mur"",""{EN}Wall"")"
        cells("A4").Formula = "=MULTILANG(""DE"",""{FR}Mur"",""{ES}Muro"")"
        wb.WorkbookSet.Calculate()
        Assert.Contains("twenty", cells("A1").Text.ToLower)
        Assert.Equal("Mur", cells("A2").Text)
        Assert.Equal("Wall", cells("A3").Text)
        ' Neither the language nor English: the first text.
        Assert.Equal("Mur", cells("A4").Text)
    End Sub

    <Fact>
    Public Sub NumToText_WritesTheAmountAndItsCents_InGermanAndItalian()
        Dim conv As New ConvertNumToWords()
        Dim m = ConvertNumToWords.Gender.Masculine
        Assert.Equal("Zweimilliarden Euro.", conv.NumToText(2000000000, "DE", "Euro", "Euro", m, "Cent", "Cent", m))
        ' 1.26 splits into 1 euro and 26 cents, each written in words with its own currency name
        ' and joined by und.
        Assert.Equal("Eins Euro und sechsundzwanzig Cent.", conv.NumToText(1.26, "DE", "Euro", "Euro", m, "Cent", "Cent", m))
        Assert.Equal("Unmilione Euro.", conv.NumToText(1000000, "IT", "Euro", "Euro", m, "Cent", "Cent", m))
    End Sub

    <Fact>
    Public Sub AFormulaTakenToOtherSeparators_KeepsItsQuotedText()
        ' The decimal comma becomes a dot and the ; separators become commas, while the ; inside
        ' the quoted text is kept.
        Assert.Equal("=IF(A1>1.5,""a;b"",2)", CommonFunctions.AdaptComaAndSeparatorInFormula("=IF(A1>1,5;""a;b"";2)", ",", ";", ".", ","))
    End Sub
End Class
