Imports Xunit
Imports ESClient10
Imports Excel = Microsoft.Office.Interop.Excel

' The add-in's host (ExcelHost) and menu model (CustomUIState) are shared by the whole process: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xlOperator, the add-in's hands on Excel, against the Excel stand-in: the sheet work it does for the
''' engine and the case books.
''' </summary>
Public Class OperatorTests

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test gets its own operator and a fresh
    ''' workbook from the constructor.
    ''' </summary>
    Private ReadOnly _op As New xlOperator
    Private ReadOnly _sheet As Excel.Worksheet

    Public Sub New()
        ' The operator works on whatever ExcelHost.ExcelApplication holds, so each test sets it
        ' before the first operator call.
        ExcelHost.ExcelApplication = New Excel.Application
        ' The operator calls below pass 1 as the sheet argument for this first worksheet.
        _sheet = ExcelHost.ExcelApplication.Workbooks.Add().Worksheets(1)
    End Sub

    <Fact>
    Public Sub ValuesWrittenToCellsAndRangesReadBack()
        ' The arguments are sheet, row and column, so row 2, column 2 is B2.
        _op.setValue2(1, 2, 2, "Pen")
        _sheet.Range("B3:C3").Merge()
        ' Row 3, column 3 is C3, which lies inside the merged B3:C3; the check below finds the
        ' value in B3, the block's top-left cell.
        _op.SetRangeValue("12", 1, 3, 3, 0)
        Assert.Equal("Pen", _op.getValue2(1, 2, 2))
        ' Text fields keep a number as text; the merged block reads its value in every cell.
        Assert.Equal("12", _sheet.Range("B3").Value2)
        ' Rows 2 to 3 and columns 2 to 3 (B2:C3) come back as a 1-based 2x2 array: v(1,1) is B2,
        ' v(2,1) is B3 and v(2,2) is C3.
        Dim v As Object(,) = _op.GetRngVal_(1, 2, 2, 3, 3)
        Assert.Equal("Pen", v(1, 1))
        Assert.Equal("12", v(2, 1))
        Assert.Equal("12", v(2, 2))
        ' B5 lies in the merged A5:B5, so the read widens to A5:C5; its formula's 0 is blanked.
        _sheet.Range("A5").Formula = "=1-1"
        _sheet.Range("A5:B5").Merge()
        ' The read is widened to A5:C5, so v(1,1) is A5 and not B5.
        v = _op.GetRngVal_(1, 5, 2, 5, 3, True)
        Assert.Equal("", v(1, 1))
    End Sub

    <Fact>
    Public Sub DeletingSelectedRowsTakesOnlyTheSelectedRowsOfTheTable()
        ' Rows 5-20 are the table; the area B2:B3 lies above it.
        _sheet.Range("B2:B3,B8").Select()
        ' DeleteRCSelection fills this collection; B2:B3 lies outside rows 5-20 and adds nothing,
        ' so only B8's row appears.
        Dim pieces As New Microsoft.VisualBasic.Collection
        Assert.True(_op.DeleteRCSelection(CESEnum_TabStyle.byRow, 5, 20, 1, 5, pieces))
        Assert.Equal({"8:1"}, pieces.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub DeletingTheFirstColumnOfATableMovesThePictureOfTheNextOneColumnLeft()
        ' A 4x4 bitmap saved to a temp file gives AddPicture an image to load.
        Dim file = IO.Path.GetTempFileName()
        Using bmp As New Drawing.Bitmap(4, 4)
            bmp.Save(file)
        End Using
        Dim g = _sheet.Range("G2")
        ' The picture is placed at G2's top-left corner, in the table's second column.
        Dim pic = _sheet.Shapes.AddPicture(file, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, g.Left, g.Top, 4, 4)
        pic.Name = "P1"
        ' G2 holds the shape's name, P1; the check below expects the shape to end up at F2's left
        ' edge.
        g.Value2 = "P1"
        ' The table's columns are F to H; F is deleted by taking G's contents into it.
        Assert.True(_op.DeleteRC(CESEnum_TabStyle.byCol, 1, 6, 1, 6, 8, 2))
        ' Shape.Left is a Single and Range.Left is a Double, hence the CSng before comparing.
        Assert.Equal(CSng(_sheet.Range("F2").Left), pic.Left)
    End Sub

    <Fact>
    Public Sub ProtectedBookRefusesUnprotectedBookAccepts()
        ' Only B2 is unlocked, so it stays editable under protection, while A1 keeps Excel's
        ' default lock.
        _op.SetRngLocked(1, 2, 2, 2, 2, False, True)
        ' With "*" and a password, both the cells and the book's structure end up protected, so
        ' adding a sheet has to throw.
        Assert.True(_op.ProtectBook("*", "pw", True, False))
        Assert.False(CBool(_sheet.Range("A1").AllowEdit))
        Assert.True(CBool(_sheet.Range("B2").AllowEdit))
        Assert.ThrowsAny(Of Exception)(Sub() ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Add())

        ' Unprotecting with the same "*" and password lifts both: A1 is editable again and
        ' ProtectStructure is off.
        Assert.True(_op.UnProtectBook("*", "pw"))
        Assert.True(CBool(_sheet.Range("A1").AllowEdit))
        Assert.False(ExcelHost.ExcelApplication.ActiveWorkbook.ProtectStructure)
    End Sub

    <Fact>
    Public Sub EqualValuesMergeOnlyWhereTheirDependingColumnAgrees()
        ' Column A holds the run a,a and the run b,b,b; column B is empty beside rows 1-3 and
        ' differs at rows 4 and 5 (x, y).
        For Each cell In {("A1", "a"), ("A2", "a"), ("A3", "b"), ("A4", "b"), ("A5", "b"), ("B4", "x"), ("B5", "y")}
            _sheet.Range(cell.Item1).Value2 = cell.Item2
        Next
        ' A1:A2 merges because both values are a and B1 and B2 are both empty; A3 stays alone
        ' because B3 is empty and B4 is x, and A5 stays alone because B5 is y and B4 is x.
        _op.setMerge(2, 1, 1, 1, 5, 1, False, 4, 2, 5, 2)
        Assert.Equal("$A$1:$A$2", _sheet.Range("A1").MergeArea.Address)
        Assert.Equal("$A$3", _sheet.Range("A3").MergeArea.Address)
        Assert.Equal("$A$5", _sheet.Range("A5").MergeArea.Address)
    End Sub

    <Fact>
    Public Sub FillPromptsShowInEmptyCellsAndLeaveBeforeSaving()
        ' Each prompt is cached against a field cell on sheet 1, B2 and then B3.
        _op.CacheStyleOfFillPromptCellOnFld("name please", 1, 2, 2)
        _op.CacheStyleOfFillPromptCellOnFld("date please", 1, 3, 2)
        _sheet.Range("B3").Value2 = "Ann"
        ' Only the empty B2 receives its prompt, so Ann in B3 stays as typed.
        _op.SetStyleOfFillPromptCell_All()
        Assert.Equal("name please", _sheet.Range("B2").Value2)
        Assert.Equal("Ann", _sheet.Range("B3").Value2)
        ' The prompt text leaves B2, whose Value2 becomes Nothing again, while real entries stay.
        _op.ClearStyleOfFillPromptCell_All()
        Assert.Null(_sheet.Range("B2").Value2)
        Assert.Equal("Ann", _sheet.Range("B3").Value2)
    End Sub

    <Fact>
    Public Sub CommandBarMenusOfOldExcelShowTheLoginStateAndReportClicks()
        ' With both version flags off, the menus are built and checked through CommandBars.
        ExcelHost.Excel2007OrLater = False : ExcelHost.Excel2010OrLater = False
        ' Loads the shared menu model that the command-bar menus are built from.
        CustomUIState.getUIState()
        Dim clicked As String = ""
        ' The handler receives the clicked control's tag, as the Tmp_7 check shows.
        AddHandler _op.ButtonClick, Sub(id) clicked = id
        _op.initMenu()
        ' In "7,9|Orders,Stock" the ids and captions pair by position, so 7 goes with Orders and 9
        ' with Stock, which becomes the caption of the control tagged Tmp_9.
        _op.SetLoginState(True, False, True, True, "7,9|Orders,Stock", "|", "|")
        _op.RefreshMenuState()
        Dim bars As Microsoft.Office.Core.CommandBars = ExcelHost.ExcelApplication.CommandBars
        Assert.False(bars.FindControl(Tag:="1").Visible)
        Assert.Equal("Stock", bars.FindControl(Tag:="Tmp_9").Caption)
        ' Execute fires the button as a click would, and the click reaches the ButtonClick
        ' handler.
        CType(bars.FindControl(Tag:="Tmp_7"), Microsoft.Office.Core.CommandBarButton).Execute()
        Assert.Equal("Tmp_7", clicked)
    End Sub

    <Fact>
    Public Sub WebContentKeepsSheetSettingsAndNumberFormats()
        ' The apostrophe in the name checks that the sheet's settings in the ops XML are still
        ' found despite the quote.
        _sheet.Name = "Bob's"
        _sheet.Range("A1").Value2 = 5
        _sheet.Range("A1").NumberFormat = "0.00;[Red]-0.00"
        Dim cs As String = ""
        ' cs is filled ByRef with the whole WebContent XML; the ops fragment carries the earlier
        ' save's hidden-sheet setting.
        Assert.True(_op.tmp_createWebContent(cs, "<ops><sh n=""Bob's"" hide=""1""/></ops>", "<cls><cl sh=""1"" s=""1""><c r1=""1"" c1=""1"" i=""3""/></cl></cls>"))
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml(cs)
        ' A quote in the sheet name still finds its settings; a colour tag is no era year.
        Assert.NotNull(doc.SelectSingleNode("WebContent/ops/sh/att"))
        ' The sheet was hidden at an earlier save and is shown now.
        Assert.Null(doc.SelectSingleNode("WebContent/ops/sh/@hide"))
        ' The number format reaches the sts/st entry unchanged.
        Assert.Equal("0.00;[Red]-0.00", doc.SelectSingleNode("WebContent/sts/st/@nf").Value)
    End Sub

    <Fact>
    Public Sub ABookOpensPastAFormulaItCannotRewriteAndAFailedNewBookTurnsAlertsBackOn()
        ExcelHost.Excel2007OrLater = True
        ' A random folder keeps the saved book from clashing with files from earlier runs.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        Dim book = ExcelHost.ExcelApplication.Workbooks.Add()
        ' Both formulas call ESF_ names through a sheet prefix, and the A2 check expects its
        ' formula to come through unchanged.
        book.Worksheets(1).Range("A1").Formula = "=Sheet1!ESF_X+1"
        book.Worksheets(1).Range("A2").Formula = "=Sheet1!ESF_Y+1"
        Dim file = IO.Path.Combine(dir, "f.xlsx")
        book.SaveAs(file)
        book.Close()
        ' Running on a worker with a 10-second limit makes a hanging openBook fail the test
        ' instead of blocking it.
        Assert.True(Threading.Tasks.Task.Run(Sub() _op.openBook(dir, file, CESEnum_BookType.BkCase)).Wait(10000))
        Assert.Equal("=Sheet1!ESF_Y+1", ExcelHost.ExcelApplication.ActiveSheet.Range("A2").Formula)

        ' A missing folder makes the book fail to open, and the second delegate does nothing with
        ' the form it is handed.
        DialogAnswer.Run(Sub() _op.openBook(IO.Path.Combine(dir, "missing"), "", CESEnum_BookType.BkCase), Sub(f) Return)
        Assert.True(ExcelHost.ExcelApplication.DisplayAlerts)
    End Sub

    <Fact>
    Public Sub APromptStyleOfThreeZerosTakesTheStyleAway()
        ' The prompt style is three comma-separated numbers, and the fill loaded from this first
        ' value is the colour B2 must not end up with.
        SharedState.Home = New ESIntefaces.ESHome With {.WorkSectionPromptStyle = "1,255,65535"}
        _op.LoadCellStyles()
        ' Loading a second time checks that 0,0,0 replaces the style loaded before instead of
        ' keeping it.
        SharedState.Home.WorkSectionPromptStyle = "0,0,0"
        _op.LoadCellStyles()
        _op.SetWorkSectionPromptStyle(_sheet.Range("B2"), True)
        Assert.NotEqual(65535.0, CDbl(_sheet.Range("B2").Interior.Color))
    End Sub

    <Fact>
    Public Sub HeadingsAndGridlinesOfACaseComeBackWhenAskedFor()
        ' Marks the active book as a case, the kind of book whose headings and gridlines are
        ' expected back.
        CustomUIState.SetBookProp(CESEnum_BookType.BkCase, True, False, False)
        ExcelHost.ExcelApplication.ActiveWindow.DisplayHeadings = False
        ExcelHost.ExcelApplication.ActiveWindow.DisplayGridlines = False
        _op.AdjustUi_(False, False)
        Assert.True(ExcelHost.ExcelApplication.ActiveWindow.DisplayHeadings)
        Assert.True(ExcelHost.ExcelApplication.ActiveWindow.DisplayGridlines)
    End Sub

End Class
