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

    Private ReadOnly _op As New xlOperator
    Private ReadOnly _sheet As Excel.Worksheet

    Public Sub New()
        ExcelHost.ExcelApplication = New Excel.Application
        _sheet = ExcelHost.ExcelApplication.Workbooks.Add().Worksheets(1)
    End Sub

    <Fact>
    Public Sub ValuesWrittenToCellsAndRangesReadBack()
        _op.setValue2(1, 2, 2, "Pen")
        _sheet.Range("B3:C3").Merge()
        _op.SetRangeValue("12", 1, 3, 3, 0)
        Assert.Equal("Pen", _op.getValue2(1, 2, 2))
        ' Text fields keep a number as text; the merged block reads its value in every cell.
        Assert.Equal("12", _sheet.Range("B3").Value2)
        Dim v As Object(,) = _op.GetRngVal_(1, 2, 2, 3, 3)
        Assert.Equal("Pen", v(1, 1))
        Assert.Equal("12", v(2, 1))
        Assert.Equal("12", v(2, 2))
        ' B5 lies in the merged A5:B5, so the read widens to A5:C5; its formula's 0 is blanked.
        _sheet.Range("A5").Formula = "=1-1"
        _sheet.Range("A5:B5").Merge()
        v = _op.GetRngVal_(1, 5, 2, 5, 3, True)
        Assert.Equal("", v(1, 1))
    End Sub

    <Fact>
    Public Sub DeletingSelectedRowsTakesOnlyTheSelectedRowsOfTheTable()
        ' Rows 5-20 are the table; the area B2:B3 lies above it.
        _sheet.Range("B2:B3,B8").Select()
        Dim pieces As New Microsoft.VisualBasic.Collection
        Assert.True(_op.DeleteRCSelection(CESEnum_TabStyle.byRow, 5, 20, 1, 5, pieces))
        Assert.Equal({"8:1"}, pieces.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub ProtectedBookRefusesUnprotectedBookAccepts()
        _op.SetRngLocked(1, 2, 2, 2, 2, False, True)
        Assert.True(_op.ProtectBook("*", "pw", True, False))
        Assert.False(CBool(_sheet.Range("A1").AllowEdit))
        Assert.True(CBool(_sheet.Range("B2").AllowEdit))
        Assert.ThrowsAny(Of Exception)(Sub() ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Add())

        Assert.True(_op.UnProtectBook("*", "pw"))
        Assert.True(CBool(_sheet.Range("A1").AllowEdit))
        Assert.False(ExcelHost.ExcelApplication.ActiveWorkbook.ProtectStructure)
    End Sub

    <Fact>
    Public Sub EqualValuesMergeOnlyWhereTheirDependingColumnAgrees()
        For Each cell In {("A1", "a"), ("A2", "a"), ("A3", "b"), ("A4", "b"), ("A5", "b"), ("B4", "x"), ("B5", "y")}
            _sheet.Range(cell.Item1).Value2 = cell.Item2
        Next
        _op.setMerge(2, 1, 1, 1, 5, 1, False, 4, 2, 5, 2)
        Assert.Equal("$A$1:$A$2", _sheet.Range("A1").MergeArea.Address)
        Assert.Equal("$A$3", _sheet.Range("A3").MergeArea.Address)
        Assert.Equal("$A$5", _sheet.Range("A5").MergeArea.Address)
    End Sub

    <Fact>
    Public Sub FillPromptsShowInEmptyCellsAndLeaveBeforeSaving()
        _op.CacheStyleOfFillPromptCellOnFld("name please", 1, 2, 2)
        _op.CacheStyleOfFillPromptCellOnFld("date please", 1, 3, 2)
        _sheet.Range("B3").Value2 = "Ann"
        _op.SetStyleOfFillPromptCell_All()
        Assert.Equal("name please", _sheet.Range("B2").Value2)
        Assert.Equal("Ann", _sheet.Range("B3").Value2)
        _op.ClearStyleOfFillPromptCell_All()
        Assert.Null(_sheet.Range("B2").Value2)
        Assert.Equal("Ann", _sheet.Range("B3").Value2)
    End Sub

    <Fact>
    Public Sub CommandBarMenusOfOldExcelShowTheLoginStateAndReportClicks()
        ExcelHost.Excel2007OrLater = False : ExcelHost.Excel2010OrLater = False
        CustomUIState.getUIState()
        Dim clicked As String = ""
        AddHandler _op.ButtonClick, Sub(id) clicked = id
        _op.initMenu()
        _op.SetLoginState(True, False, True, True, "7,9|Orders,Stock", "|", "|")
        _op.RefreshMenuState()
        Dim bars As Microsoft.Office.Core.CommandBars = ExcelHost.ExcelApplication.CommandBars
        Assert.False(bars.FindControl(Tag:="1").Visible)
        Assert.Equal("Stock", bars.FindControl(Tag:="Tmp_9").Caption)
        CType(bars.FindControl(Tag:="Tmp_7"), Microsoft.Office.Core.CommandBarButton).Execute()
        Assert.Equal("Tmp_7", clicked)
    End Sub

    <Fact>
    Public Sub WebContentKeepsSheetSettingsAndNumberFormats()
        _sheet.Name = "Bob's"
        _sheet.Range("A1").Value2 = 5
        _sheet.Range("A1").NumberFormat = "0.00;[Red]-0.00"
        Dim cs As String = ""
        Assert.True(_op.tmp_createWebContent(cs, "<ops><sh n=""Bob's""/></ops>", "<cls><cl sh=""1"" s=""1""><c r1=""1"" c1=""1"" i=""3""/></cl></cls>"))
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml(cs)
        ' A quote in the sheet name still finds its settings; a colour tag is no era year.
        Assert.NotNull(doc.SelectSingleNode("WebContent/ops/sh/att"))
        Assert.Equal("0.00;[Red]-0.00", doc.SelectSingleNode("WebContent/sts/st/@nf").Value)
    End Sub

End Class
