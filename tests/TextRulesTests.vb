Imports Xunit
Imports ESClient10

''' <summary>
''' Connect's worksheet functions, as a worksheet calls them, and the add-in's list and address helpers.
''' </summary>
Public Class TextRulesTests

    <Fact>
    Public Sub AmountsInChineseCapitalsAndEnglishWords()
        Dim es As New Connect
        ' The zero hundreds and tens of 1005 collapse into a single 零, and 整 closes the amount
        ' after the jiao.
        Assert.Equal("壹仟零伍元叁角整", es.ESF_mnyToCap(1005.3D))
        ' The sign becomes a leading 负, and -0.05 has no yuan or jiao, so only the fen part shows.
        Assert.Equal("负伍分", es.ESF_mnyToCap(-0.05D))
        ' The dollars are read in words with AND inside the hundreds, and the cents follow after
        ' AND CENTS.
        Assert.Equal("ONE THOUSAND TWO HUNDRED AND THIRTY FOUR AND CENTS FIFTY SIX ONLY", es.ESF_mnyToUSCap(1234.56D))
    End Sub

    <Fact>
    Public Sub EnglishWordsOfAnAmountDoNotDependOnTheDecimalSeparatorOfTheCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Dim words As String = Nothing
        ' de-DE writes 1234.56 as 1234,56, so the words must not depend on how the culture formats
        ' the number.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' The second delegate hides any form it is handed, so the test does not stop on it.
            DialogAnswer.Run(Sub() words = New Connect().ESF_mnyToUSCap(1234.56D), Sub(f) f.Hide())
        Finally
            ' Restoring the culture in Finally keeps a failure from leaving de-DE on this thread
            ' for later tests.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("ONE THOUSAND TWO HUNDRED AND THIRTY FOUR AND CENTS FIFTY SIX ONLY", words)
    End Sub

    <Fact>
    Public Sub RegExpMatchAnswersForEachCellAnEmptyOneAsEmptyText()
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = New Microsoft.Office.Interop.Excel.Application().Workbooks.Add().Worksheets(1)
        sheet.Range("A1:C2").Value2 = New Object(,) {{"abc", "x", Nothing}, {"a", "ba", "A"}}
        Dim res(,) As Object = New Connect().RegExpMatch(sheet.Range("A1:C2"), "a")
        ' The result keeps the range's 2x3 shape; A gives False, so the match is case-sensitive,
        ' and the empty C1 answers False like a non-match.
        Assert.Equal({True, False, False, True, True, False}, {res(1, 1), res(1, 2), res(1, 3), res(2, 1), res(2, 2), res(2, 3)})
    End Sub

    <Fact>
    Public Sub PinyinInitialsKeepOtherCharacters()
        ' Each Chinese character becomes its capital initial (中 Z, 国 G, 绿 L), while the Latin a
        ' passes through.
        Assert.Equal("ZGLa", New Connect().ESF_pinyin("中国绿a"))
    End Sub

    <Fact>
    Public Sub CombineJoinsTheCellsValuesTakingAMergedAreaOnceAndSkippingEmptyCells()
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet = New Microsoft.Office.Interop.Excel.Application().Workbooks.Add().Worksheets(1)
        sheet.Range("A1:D2").Value2 = New Object(,) {{"a", Nothing, "b", Nothing}, {"a", "c", Nothing, Nothing}}
        sheet.Range("C1:D2").Merge()
        ' Cells are taken row by row: A1 a, then C1 b once for the merged C1:D2, then A2 a and B2
        ' c, with the empty cells skipped.
        Assert.Equal("a;b;a;c", New Connect().ESF_combine(sheet.Range("A1:D2"), ";"))
    End Sub

    <Fact>
    Public Sub ExcelSerialsStepOverTheMissingLeapDay()
        ' 45000.75 is day 45000 plus 0.75 of a day, which is 18:00; minutes and seconds print
        ' without padding.
        Assert.Equal("2023-03-15 18:0:0", ExcelFileUtils.FormatExcelTime(45000.75))
        Assert.Equal(45000.75, ExcelFileUtils.ToExcelSerial("2023-03-15 18:00:00"))
        ' Serial 59 is 1900-02-28 and 61 is 1900-03-01, because serial 60 is Excel's 29 February
        ' 1900, a day that never existed.
        Assert.Equal(59.0, ExcelFileUtils.ToExcelSerial("1900-02-28"))
        Assert.Equal(61.0, ExcelFileUtils.ToExcelSerial("1900-03-01"))
    End Sub

    <Fact>
    Public Sub ListHelpersWorkOnWholeItems()
        ' Matching ignores case, so MENU_22 finds Menu_22.
        Assert.True(PubFunc.ItemExists("MENU_22", "Menu_22,Menu_23"))
        ' Items compare whole, so ab is not found inside xab.
        Assert.False(PubFunc.ItemExists("ab", "xab,c"))
        Dim list As String = "a,b"
        ' Appending b, which is already present, leaves the list as it was; c is added at the end.
        PubFunc.AppItemToList("b", list)
        PubFunc.AppItemToList("c", list)
        Assert.Equal("a,b,c", list)
        Assert.Equal("a,c", PubFunc.SetMinus("a,b,c", "b"))
        ' list is a,b,c; removing ,b leaves a,c, and removing c then leaves a.
        Assert.Equal("a", PubFunc.RemoveItemFromList("c", list.Replace(",b", "")))
    End Sub

    <Fact>
    Public Sub CellAddressesParseToRowAndColumn()
        Dim r, c As Integer
        Assert.True(CellAddress.TryParseCell("$AB$12", r, c))
        Assert.Equal(12, r)
        ' AB is 1*26+2, which is 28.
        Assert.Equal(28, c)
        ' Letters are read without regard to case, and XFD is the last column, 16384.
        Assert.Equal(16384, CellAddress.ColumnLettersToNumber("xfd"))
    End Sub

    <Fact>
    Public Sub BadCellAddressesSayWhy()
        Dim r, c As Integer, msg As String = ""
        ' Row 0 falls outside 1 to 1048576, and the message quotes that range.
        Assert.False(CellAddress.TryParseCell("A0", r, c, msg))
        Assert.Contains("[1~1048576]", msg)
        msg = ""
        ' A fractional row is refused with the row-number error message alone.
        Assert.False(CellAddress.TryParseCell("A1.5", r, c, msg))
        Assert.Equal("行号错误", msg)
    End Sub

End Class
