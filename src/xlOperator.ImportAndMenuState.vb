' Drives a running Excel instance through interop for the IOperator caller: it opens workbooks to
' print them, to strip rows by key and return sheet data, or to read the first sheet page by page,
' and it reports the selection and sheet layout as XML. Menu and paste/print state is kept in
' CustomUIState and then applied in one of two ways: with xlCustomAfterOLE set the ribbon parts
' are invalidated, otherwise the command-bar menus are rebuilt. readXlsData needs its first call
' with cursor 1 to open the book, which then stays active, with events off, until a call reaches
' the end.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Xml
Imports ESCore3
Imports WebSocket4Net
Imports Newtonsoft.Json

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' Opens the file, borders its active sheet's used range, prints either directly or through the
    ''' workbook macro "printBook", and closes without saving; the print call works on the active
    ''' workbook, which is expected to be the one just opened.
    ''' </summary>
    Public Sub PrintBook2(fileName As String) Implements IOperator.PrintBook2
        Dim bk1 As Excel.Workbook
        bk1 = ExcelApplication.Workbooks.Open(fileName)
        ' The values 1 and 2 are Excel's xlContinuous line style and xlThin weight.
        bk1.ActiveSheet.UsedRange.Borders.LineStyle = 1
        bk1.ActiveSheet.UsedRange.Borders.Weight = 2
        If xlReportSpeed Then
            ExcelApplication.ActiveWorkbook.PrintOut()
        Else
            ExcelApplication.Run("printBook", "")
        End If

        If Not bk1 Is Nothing Then
            ' Closing with False discards the added borders, so the file on disk is unchanged.
            bk1.Close(False)
        End If
        bk1 = Nothing
    End Sub

    ''' <summary>
    ''' Returns, in data, one 2-D array per visible sheet that has more than one used row, after
    ''' removing rows whose key is listed in rcIds, plus a final "ES" array of the distinct keys;
    ''' shNames holds the matching sheet names in the same order.
    ''' </summary>
    Public Sub ImportData(ByVal fileName As String, rcIds As String,
                          ByRef shNames As List(Of String),
                          ByRef data As Object) Implements IOperator.ImportData

        Dim fltsData As Object() = Nothing
        Dim values As Object(,) = Nothing

        Dim delList As ArrayList
        Dim notNullFlts As Boolean

        Dim FirstRow As Integer, FirstCol As Integer

        Dim fltsRange As Excel.Range = Nothing
        Dim dataRange As Excel.Range = Nothing

        Dim bk As Excel.Workbook = Nothing
        Dim sh0 As Excel.Worksheet
        Dim shCount As Integer
        Dim irc As Integer
        Dim i As Integer

        delList = New ArrayList
        values = Nothing
        fltsData = Nothing
        shNames = New List(Of String)
        ExcelApplication.EnableEvents = False
        Try
        bk = ExcelApplication.Workbooks.Open(fileName)
        shCount = bk.Worksheets.Count
        ' The scratch sheet goes after the last original sheet, so the loop over 1..shCount never
        ' visits it; it is added even when rcIds is empty.
        sh0 = bk.Worksheets.Add(After:=bk.Worksheets.Item(shCount))

        If Not String.IsNullOrEmpty(rcIds) Then
            Dim rcIdStr() As String
            ' The first item lands in row 1 and acts as the AdvancedFilter criteria header, so it
            ' must match a column heading; for example "Code,A1,B2" fills A1:A3 with Code, A1 and
            ' B2.
            rcIdStr = rcIds.Split(",")
            values = ArrayInstance.CreateWithBounds(1, UBound(rcIdStr) + 1, 1, 1)
            For i = 0 To UBound(rcIdStr)
                values(i + 1, 1) = rcIdStr(i)
            Next
            FirstRow = UBound(values, 1) : FirstCol = UBound(values, 2)
            dataRange = sh0.Range(sh0.Cells(1, 1), sh0.Cells(FirstRow, FirstCol))
            ' The column is set to text before writing, so keys like "007" are not turned into
            ' numbers.
            CType(sh0.Columns(FirstCol), Excel.Range).NumberFormatLocal = "@"
            dataRange.Value2 = values
            notNullFlts = True
        End If

        irc = -1
        With bk
            For i = 1 To shCount
                sh0 = .Worksheets.Item(i)
                If sh0.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    If notNullFlts Then
                        fltsRange = sh0.UsedRange()
                        FirstRow = fltsRange.Rows.Count
                        ' Sheets with a single used row (header only or empty) are skipped.
                        If FirstRow = 1 Then Continue For
                        FirstCol = fltsRange.Columns.Count

                        fltsRange = sh0.Range(sh0.Cells(1, 1), sh0.Cells(FirstRow + 1, FirstCol))
                        ' The in-place filter leaves visible only the rows whose key column
                        ' matches one of the listed ids.
                        fltsRange.AdvancedFilter(Excel.XlFilterAction.xlFilterInPlace, dataRange, , False)
                        fltsRange = sh0.Range(sh0.Cells(2, 1), sh0.Cells(FirstRow + 1, FirstCol))
                        ' Deleting the visible cells below the header removes the matched rows and
                        ' shifts the remaining rows up.
                        GetSpecialCells(fltsRange, Excel.XlCellType.xlCellTypeVisible).Delete(Excel.XlDirection.xlUp)

                    End If
                    ' The used range is read again after the deletion, so a sheet left with only
                    ' its header is skipped here.
                    fltsRange = sh0.UsedRange()
                    FirstRow = fltsRange.Rows.Count
                    If FirstRow = 1 Then Continue For
                    FirstCol = fltsRange.Columns.Count
                    values = fltsRange.Value()
                    shNames.Add(sh0.Name)
                    delList.Add(values)

                    irc = irc + 1
                    ReDim Preserve fltsData(irc)
                    ' This builds an R1C1 reference to the two columns before the last one; for
                    ' example, FirstCol 5 and FirstRow 10 give "Sheet1!r1c3:r10c4".
                    fltsData(irc) = sh0.Name & "!" & "r1c" & FirstCol - 2 & ":r" & FirstRow & "c" & FirstCol - 1
                End If
            Next i
        End With


        If delList.Count > 0 Then
            Dim dit As New HashSet(Of String)
            Dim pk As String
            For irc = 0 To delList.Count - 1
                values = delList(irc)
                ' The key column is the third from the last in each sheet's array, which assumes
                ' every collected sheet has the same trailing layout.
                FirstCol = UBound(values, 2) - 2
                For FirstRow = 2 To UBound(values, 1)
                    pk = values(FirstRow, FirstCol).ToString
                    If Not dit.Contains(pk) Then
                        dit.Add(pk)
                    End If
                Next
            Next
            ' One extra row holds the header, which is copied from row 1 of the first collected
            ' sheet in the same column.
            values = ArrayInstance.CreateWithBounds(1, dit.Count + 1, 1, 1)
            values(1, 1) = delList(0)(1, UBound(delList(0), 2) - 2)
            irc = 1
            For Each pk In dit
                irc = irc + 1
                values(irc, 1) = pk
            Next

            ' "ES" is added last to both lists, so names and arrays keep the same indices.
            shNames.Add("ES")
            delList.Add(values)
            data = delList.ToArray
        Else
            ' When no sheet had data rows, data is Nothing and shNames stays empty.
            data = Nothing
        End If

        Finally
            ' There is no Catch, so errors propagate; the book is still closed unsaved, and the
            ' deletions and scratch sheet never reach disk. Events are re-enabled in every case.
            If Not bk Is Nothing Then
                bk.Close(False)
            End If
            ExcelApplication.EnableEvents = True
        End Try

        fltsRange = Nothing
        dataRange = Nothing
        delList = Nothing
        bk = Nothing
        sh0 = Nothing

        If IsArray(values) Then values = Nothing
    End Sub

    ''' <summary>
    ''' Pages through the used rows of the first sheet. For example, with 10 used rows and fetchSize
    ''' 4, cursor 1 returns rows 1-4, cursor 5 returns rows 5-8, and cursor 9 returns rows 9-10 with
    ''' toTheEnd set. cursor counts sheet rows from row 1, and cursor 0 only closes the book.
    ''' </summary>
    Public Function readXlsData(fileName As String,
                                Optional cursor As Integer = 1,
                                Optional fetchSize As Integer = 0,
                                Optional ByRef toTheEnd As Boolean = False) As Object Implements IOperator.readXlsData
        ' fetchSize=0表示取剩余行数
        Dim bk As Excel.Workbook
        Dim sh As Excel.Worksheet
        Dim rgUse As Excel.Range
        Dim irc As Integer, iCol As Integer
        Dim iclt As Integer
        Dim Values As Object(,)
        bk = Nothing : Values = Nothing
        Try
            If cursor = 1 Then
                ExcelApplication.EnableEvents = False
                ' UpdateLinks 0 opens the file without refreshing external links.
                bk = ExcelApplication.Workbooks.Open(fileName, 0)
            Else
                bk = ExcelApplication.ActiveWorkbook
                ' If another workbook has become active, paging stops and that workbook is left
                ' open, because bk is cleared before the Finally block runs.
                If Not bk Is Nothing AndAlso bk.FullName <> fileName Then
                    toTheEnd = True
                    bk = Nothing
                End If
                If cursor = 0 Then
                    toTheEnd = True
                End If
            End If
            If Not bk Is Nothing AndAlso Not toTheEnd Then
                sh = bk.Worksheets.Item(1)
                rgUse = sh.UsedRange
                irc = rgUse.Rows.Count
                ' An empty or header-only sheet ends paging at once and returns Nothing.
                If irc <= 1 Then
                    toTheEnd = True
                Else
                    iCol = rgUse.Columns.Count
                    If cursor > irc Then  ' end of item
                        iclt = -1
                        toTheEnd = True
                    ElseIf fetchSize = 0 Then
                        iclt = irc - cursor + 1  ' all left rows
                        toTheEnd = True
                    ElseIf cursor + fetchSize - 1 >= irc Then
                        iclt = irc - cursor + 1
                        toTheEnd = True
                    Else
                        iclt = fetchSize
                        toTheEnd = False
                    End If
                    If iclt > 0 Then
                        ' The Value of a single cell is a scalar, so it is wrapped in a 1x1 array
                        ' to give callers the same shape as a multi-cell read.
                        If iclt = 1 AndAlso iCol = 1 Then
                            Values = ArrayInstance.CreateWithBounds(1, 1, 1, 1)
                            Values(1, 1) = CType(sh.Cells(cursor, 1), Excel.Range).Value
                        Else
                            Values = rgUse.Range(sh.Cells(cursor, 1), sh.Cells(cursor + iclt - 1, iCol)).Value()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ReportError(ex, "readXlsData")
        Finally
            ' The book stays open, with events off, between pages; it is closed and events are
            ' restored only once paging ends or is abandoned.
            If toTheEnd Then
                If Not bk Is Nothing Then
                    bk.Close(False)
                End If
                ExcelApplication.EnableEvents = True
            End If
            bk = Nothing
        End Try
        Return Values
    End Function


    Public Sub bookProp(bk As CESEnum_BookType, Paste As Boolean, PasteVOnly As Boolean, tmpPropLockFormula As Boolean, bPasteKeepFormula As Boolean) Implements IOperator.bookProp
        CustomUIState.SetBookProp(bk, Paste, PasteVOnly, tmpPropLockFormula, bPasteKeepFormula)
    End Sub

    ''' <summary>
    ''' Returns the sheet index and the bounds of the merge area of the selection's top-left cell,
    ''' not of the whole selection. For example, a selection starting in merged B2:D3 gives 2,2,3,4.
    ''' Errors are swallowed, so outputs may be only partly set.
    ''' </summary>
    Public Sub activeSelection(ByRef sheetId As Integer, ByRef r1 As Integer, ByRef c1 As Integer, ByRef r2 As Integer, ByRef c2 As Integer) Implements IOperator.activeSelection

        Dim sh As Excel.Worksheet
        Dim r0 As Excel.Range
        Try
            sh = ExcelApplication.ActiveSheet
            sheetId = sh.Index

            r0 = TryCast(TryCast(ExcelApplication.Selection, Excel.Range).Cells(1, 1), Excel.Range).MergeArea
            With r0
                r1 = .Row : c1 = .Column
                r2 = r1 + .Rows.Count - 1 : c2 = c1 + .Columns.Count - 1
            End With
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Each create* method below follows the same pattern: it stores the list in CustomUIState and
    ''' then either invalidates the matching ribbon part or rebuilds the legacy command-bar menu.
    ''' </summary>
    Public Sub createCaseRecent(caseLists As String) Implements IOperator.createCaseRecent
        CustomUIState.createCaseRecent(caseLists)
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateTopMenu3()
        Else
            reCreateCaseMenu()
        End If
    End Sub
    Public Sub createShortCut(shortCutLists As String) Implements IOperator.createShortCut
        CustomUIState.createShortCut(shortCutLists)
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateBar2()
        Else
            CreateShortCutMenu()
        End If
    End Sub
    Public Sub createRuleCut(ruleCutLists As String) Implements IOperator.createRuleCut
        CustomUIState.createRuleCut(ruleCutLists)
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateBar3()
        Else
            CreateSubMenuBar("Bar_3")
        End If
    End Sub
    Public Sub createGrpCut(grpCutLists As String) Implements IOperator.createGrpCut
        CustomUIState.createGrpCut(grpCutLists)
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateBar4()
        Else
            CreateSubMenuBar("Bar_4")
        End If
    End Sub
    Public Sub createTmpRecent(tmpLists As String) Implements IOperator.createTmpRecent
        CustomUIState.createTmpRecent(tmpLists)
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateTopMenu2()
        Else
            reCreateTmpMenu()
        End If
    End Sub

    Public Sub CustomUIMenuState(Id As CESEnum_MenuPara, visible As Boolean) Implements IOperator.CustomUIMenuState
        ' Only the stored state changes here; nothing is redrawn until a later refresh.
        CustomUIState.Visible(Id) = visible
    End Sub
    Public Sub CustomUIMenuStateWithLable(Id As CESEnum_MenuPara, visible As Boolean, Label As String) Implements IOperator.CustomUIMenuStateWithLable
        CustomUIState.Visible(Id) = visible
        CustomUIState.Label(Id) = Label
    End Sub

    Friend Sub RefreshMenuState()
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateTopMenu()
        Else
            CreateGrpAddMenu()
        End If
        ' The submenu is rebuilt in both modes, after the top menu has been handled.
        CreateSubMenu("Menu_" & CESEnum_MenuPara.BkGrpAdd_t)
    End Sub

    ''' <summary>
    ''' Describes every worksheet of the active workbook as an "sh" element: its index, code name,
    ''' name, and used-range origin and size. For example, a used range of B3:E10 gives r1=3, c1=2,
    ''' rn=8, cn=4. Any failure returns "".
    ''' </summary>
    Public Function GetShXml() As String Implements IOperator.GetShXml
        Dim bkeNode As XmlElement
        Dim shele As XmlElement
        Dim sh As Excel.Worksheet
        Dim rg As Excel.Range
        Try
            bkeNode = _xmlDocument.CreateElement("bk")
            shele = Nothing
            For Each sh In ExcelApplication.ActiveWorkbook.Worksheets
                rg = sh.UsedRange
                shele = _xmlDocument.CreateElement("sh")
                bkeNode.AppendChild(shele)
                With shele
                    .SetAttribute("i", sh.Index)
                    .SetAttribute("no", sh.CodeName)
                    .SetAttribute("n", sh.Name)
                    .SetAttribute("r1", rg.Row)
                    .SetAttribute("c1", rg.Column)
                    .SetAttribute("rn", rg.Rows.Count)
                    .SetAttribute("cn", rg.Columns.Count)
                    .SetAttribute("p", "1")
                    .SetAttribute("tabs", "")
                    .SetAttribute("flds", "")
                End With
            Next
            GetShXml = bkeNode.OuterXml
        Catch ex As Exception
            GetShXml = ""
        End Try
    End Function

    Public Function SelectCellSpec(simple As Boolean) As String Implements IOperator.SelectCellSpec
        SelectCellSpec = ""
        Dim ex1 As Exception
        Try
            Dim bkeNode As XmlElement
            Dim sh As Excel.Worksheet
            Dim rg As Excel.Range
            If ExcelApplication.Selection Is Nothing Then Exit Function
            sh = ExcelApplication.ActiveSheet()
            ' Assigning a selection that is not a cell range, such as a shape, throws, and the
            ' function then returns "".
            rg = ExcelApplication.Selection()
            bkeNode = _xmlDocument.CreateElement("flds")
            With bkeNode
                .SetAttribute("sheetId", sh.Index)
                .SetAttribute("cells", rg.Address)

                ' The simple path writes one summary of the cells; the full path adds template,
                ' property and formula details to the same element.
                If simple Then
                    GetSimpleCellSpec(sh, rg, bkeNode)
                Else
                    '获取该区域的业务模板属性
                    GetTemplateCellSpec(sh, rg, bkeNode)
                    '获取该区域的属性设置
                    GetPropCellSpec(sh, rg, bkeNode)
                    '获取该区域的公式
                    GetFormulaCellSpec(sh, rg, bkeNode)
                End If

            End With

            SelectCellSpec = bkeNode.OuterXml

        Catch ex As Exception
            ex1 = ex
        End Try
    End Function

    ' 启用业务
    Public Sub activeBook(bk As CESEnum_BookType) Implements IOperator.activeBook
        ' Bar_0 and its items are shown only for template books, but items tipped "prtProp" stay
        ' hidden when the login feature is 0 or less. Bar_1 is shown only for case books. The XML
        ' state is set before the refresh steps so that they read the new values.
        Dim reEnableEvents As Boolean = False
        Try
            Dim strC As String
            strC = "0"
            If bk = CESEnum_BookType.BkTmp Then
                strC = "1"
            End If

            Dim guideCut As XmlElement
            guideCut = CustomUIState.getNode("Bar_0")
            guideCut.SetAttribute("Visible", strC)

            For Each u0 As XmlElement In guideCut.ChildNodes
                If SharedState.ConnectionState.loginInfo.feature <= 0 AndAlso u0.GetAttribute("tip") = "prtProp" Then
                    u0.SetAttribute("Visible", "0")
                Else
                    u0.SetAttribute("Visible", strC)
                End If
            Next
            guideCut = CustomUIState.getNode("Bar_1")
            If bk = CESEnum_BookType.BkCase Then
                strC = "1"
            Else
                strC = "0"
            End If
            guideCut.SetAttribute("Visible", strC)

            ' EndMenuDoOnce runs in Finally only when BeginMenuDoOnce reported that it needs
            ' undoing, even if a later step fails; other errors are swallowed.
            reEnableEvents = BeginMenuDoOnce()

            invalidateToolBar()
            UpdateSeparators(bk)
            '激活状态下处理粘帖
            UpdatePasteMenuState()
            RefreshToolBarState()
        Catch ex As Exception
        Finally
            If reEnableEvents Then
                EndMenuDoOnce()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Paste and PasteSpecial follow PasteVisible. Formula, no-borders, transpose and link paste
    ''' also need the mode not to be values-only. PasteValues follows PasteVisible alone.
    ''' </summary>
    Private Sub UpdatePasteMenuState()
        Dim Paste As Boolean = CustomUIState.PasteVisible
        If xlCustomAfterOLE AndAlso Not _isDisposed Then
            RibbonInvalidator.InvalidatePasteControls()
        End If
        Dim PasteVOnly As Boolean = CustomUIState.PasteVOnly
        Dim b0 As Boolean
        b0 = Paste
        ' Paste,PasteSpecial
        ExlMenuTip(b0, CESEnum_ExlMenu.Paste, CESEnum_ExlMenu.PasteSpecial, CESEnum_ExlMenu.Paste_t)
        Dim b2 As Boolean
        If Not Paste OrElse PasteVOnly Then
            b2 = False
        Else
            b2 = True
        End If

        ExlMenuTip(b2, CESEnum_ExlMenu.PasteFormulas, CESEnum_ExlMenu.PasteNoBorders, CESEnum_ExlMenu.PasteTranspose, CESEnum_ExlMenu.PasteLink)

        ExlMenuTip(Paste, CESEnum_ExlMenu.PasteValues)


        Dim Paste_Keep As Boolean
        If Not Paste OrElse PasteVOnly Then
            Paste_Keep = False
        Else
            Paste_Keep = True
        End If
        OfficeAddInHelper.SetPasteHotkey(Paste_Keep, CustomUIState.PasteKeepFormula)

        ' Comparing the Boolean with 0 is true when PasteVOnly is True, so the controls are kept
        ' only in values-only paste mode and cleared otherwise.
        If Paste AndAlso PasteVOnly <> 0 Then
            m_mnuPaste = ExcelApplication.CommandBars.FindControl(, CESEnum_ExlMenu.Paste, , )
            m_mnuPasteSpecial = ExcelApplication.CommandBars.FindControl(, CESEnum_ExlMenu.PasteSpecial, , )
        Else
            m_mnuPaste = Nothing
            m_mnuPasteSpecial = Nothing

        End If
    End Sub

    Private Sub UpdatePrintMenuState() Implements IOperator.dealMenuPrint
        ' Print, print title and print preview are all enabled or disabled together from
        ' PrintEnabled.
        Dim Printed As Boolean = CustomUIState.PrintEnabled
        ExlMenuTip(Printed, CESEnum_ExlMenu.bPrint, CESEnum_ExlMenu.bPrintT, CESEnum_ExlMenu.PrintPreview)
    End Sub

    Private Sub RefreshToolBarState()
        ' Ribbon invalidation is skipped once the object is disposed; the Alt+F11 hotkey is set in
        ' both modes.
        If xlCustomAfterOLE Then
            If Not _isDisposed Then
                RibbonInvalidator.InvalidateCutSheetControls()
            End If
        Else
            OfficeAddInHelper.ConfigureMenuRestrictions()
        End If
        OfficeAddInHelper.SetAltF11Hotkey()
    End Sub

    ''' <summary>
    ''' Drops the last extension and appends suffix; for example, ("C:\out", "rep.v1.xls", ".xml")
    ''' reverses the name, finds "." at 4, keeps 6 characters, and returns "C:\out\rep.v1.xml". A
    ''' name without a dot keeps its full text.
    ''' </summary>
    Private Function BuildFilePath(ByVal dirPath As String, ByVal fileName As String, ByVal suffix As String) As String
        Dim p As Integer
        Dim flnm As String = suffix
        p = InStr(StrReverse(fileName), ".")
        If p > 0 Then
            fileName = Left(fileName, Len(fileName) - p)
        End If
        BuildFilePath = dirPath & "\" & fileName & flnm
    End Function

    Public Function activeNotWorkSheet() As Boolean Implements IOperator.activeNotWorkSheet
        Return OfficeAddInHelper.IsChartSheetActive()
    End Function

    ''' <summary>
    ''' Returns True if the workbook's structure or windows are protected, or if any worksheet's
    ''' contents are protected. sheetNames lists only the content-protected worksheets,
    ''' comma-separated, for example "Sheet1,Sheet3"; chart sheets are not checked.
    ''' </summary>
    Public Function checkProtectBook(ByRef sheetNames As String, ByRef protectWorkbook As Boolean) As Boolean Implements IOperator.checkProtectBook
        Dim xlWb As Excel.Workbook
        Dim sts As String = ""
        Dim r As Boolean = False


        xlWb = ExcelApplication.ActiveWorkbook
        protectWorkbook = xlWb.ProtectStructure Or xlWb.ProtectWindows
        r = protectWorkbook
        For Each wks As Excel.Worksheet In xlWb.Worksheets
            If wks.ProtectContents Then
                r = True

                If sts.Length > 0 Then
                    sts = sts & ","
                End If
                sts = sts & wks.Name
            End If
        Next
        sheetNames = sts
        Return r

    End Function

End Class
