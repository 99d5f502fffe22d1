' Builds Excel form controls (check boxes, option buttons and other form-control types) over a
' cell rectangle from a comma-separated caption list, and keeps them in step with the cell they
' sit on. MakeFormControl deletes earlier "ESControl_" shapes in the rectangle, lays out new ones
' in a grid and then calls SetFormControlValue, which ticks each control whose caption appears in
' the anchor cell's comma-separated value. FormControlValue2Excel goes the other way: it gathers
' the captions of the ticked controls sharing one anchor cell and writes them back as a comma
' list. Controls are matched to their cell only through the first cell of the merge area under
' their top-left corner, so creation, reading and writing must all agree on that anchor. The
' remaining members load prompt-cell style XML into _cellStyles, clear a sheet filter and select a
' range by address.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Office
Imports ESFpCore
Imports CDBCommon
Imports ESNFS

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator



    ''' <summary>
    ''' Places one grid of controls over the whole rectangle (simple), one grid per sheet row
    ''' (byRow) or one per sheet column (byCol). Every grid holds every item of data. maxOfRow is
    ''' the number of controls per grid row.
    ''' </summary>
    Public Sub MakeFormControl(sheetId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, controlType As CESEnum_StdFormControlType, tabStyle As CESEnum_TabStyle, _
        data As String, _
        maxOfRow As Integer, _
        enable As Boolean) Implements IOperator.MakeFormControl

        ' Holds the event state EnableEvent reported before events were switched off, so the
        ' Finally block turns events back on only if they were on before.
        Dim autoeventTemp As Boolean
        Try
            ' Events stay off while shapes are deleted and added and cells are read, so workbook
            ' handlers do not fire part way through the rebuild.
            autoeventTemp = EnableEvent(False)

            ' An empty list becomes a single space, so Split yields one item and one control with
            ' a non-blank caption.
            If (String.IsNullOrEmpty(data)) Then
                data = " "
            End If

            ' A value of zero would divide by zero in the rowCount formula below.
            If maxOfRow = 0 Then
                maxOfRow = 1
            End If

            Dim xlControlType = ToXlFormControl(controlType)

            Dim sh As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            If (sh.Shapes.Count > 0) Then
                ' Walks backwards because deleting a shape renumbers the shapes after it, and a
                ' forward loop would skip some.
                For iShape As Integer = sh.Shapes.Count To 1 Step -1
                    Dim oShp = sh.Shapes.Item(iShape)
                    If oShp.Type = MsoShapeType.msoFormControl Then
                        If oShp.Name.StartsWith("ESControl_") Then
                            ' A control belongs to the rectangle when its anchor, the first cell
                            ' of the merge area under its top-left corner, lies inside it. Only
                            ' prefixed form controls are removed, so calling this again replaces
                            ' the controls it made before.
                            Dim oRng As Excel.Range = oShp.TopLeftCell.MergeArea.Cells(1, 1)
                            If (oRng.Row >= r1 AndAlso oRng.Row <= r2 AndAlso oRng.Column >= c1 AndAlso oRng.Column <= c2) Then
                                oShp.Delete()
                            End If
                        End If
                    End If
                Next iShape
            End If

            ' Captions cannot contain commas, because the same comma delimiter is used when
            ' matching and writing cell values.
            Dim aryData = data.Split(",")
            Dim xcount = aryData.Length

            For Each itm In aryData
                ' The length limit is 255 when either host flag is set and 32 otherwise. An
                ' over-long caption only raises a message, and the control is still created.
                If ExcelHost.AppPlatform OrElse ExcelHost.FullCalcOnStart Then
                    If itm.Length > 255 Then
                        ExcelHost.ShowError( _
                            LocalizedText.FormatText(ResourceExternal.LoadResString("40721", "选择框名称限定长度是 @， 赋值内容 @ 超长。"), 255, itm), _
                            "MakeFormControl")
                    End If
                Else
                    If itm.Length > 32 Then
                        ExcelHost.ShowError( _
                            LocalizedText.FormatText(ResourceExternal.LoadResString("40721", "选择框名称限定长度是 @， 赋值内容 @ 超长。"), 32, itm), _
                            "MakeFormControl")
                    End If
                End If
            Next itm

            Dim rowCount As Integer
            Dim maxOfColumn As Integer
            ' For example, 5 items with maxOfRow 2 give rowCount (5-1)\2+1 = 3 and 2 columns. 2
            ' items with maxOfRow 3 give one row of 2 columns.
            If xcount <= maxOfRow Then
                rowCount = 1
                maxOfColumn = xcount
            Else
                rowCount = (xcount - 1) \ maxOfRow + 1

                maxOfColumn = maxOfRow
            End If

            ' Rows grow to at least 21 points per grid row, so every control row has room.
            SetRowHeights(sh, r1, c1, r2, c2, rowCount)

            If tabStyle = CESEnum_TabStyle.simple Then
                Dim rng As Excel.Range = sh.Range(sh.Cells(r1, c1), sh.Cells(r2, c2))
                ' Positions are rounded up to whole points, and x1 moves 5 points right when
                ' FullCalcOnStart is set.
                Dim x1 As Integer = Math.Ceiling(rng.Left)

                If ExcelHost.FullCalcOnStart Then
                    x1 += 5
                End If

                Dim y1 As Integer = Math.Ceiling(rng.Top)
                ' One point less than the range, so the controls stay inside it.
                Dim d_width = CType(rng.Width, Integer) - 1
                Dim d_height = CType(rng.Height, Integer) - 1

                ' A single item fills the whole rectangle, and the unsplit data string becomes its
                ' caption.
                If xcount = 1 Then
                    Dim oShp = sh.Shapes.AddFormControl(xlControlType, x1, y1, d_width, d_height)
                    oShp.Name = "ESControl_" & oShp.Name
                    oShp.TextFrame.Characters().Text = data '控件内容为传入的叶签名称
                    ' Builds a macro call quoted in single quotes that passes the sheet index and
                    ' the new shape name. For a shape named ESControl_X on sheet 3 it yields
                    ' 'FormControlEvent.FormControlEvent 3,"ESControl_X"'. These are the same two
                    ' values FormControlValue2Excel takes.
                    oShp.OnAction = "'FormControlEvent.FormControlEvent " & CStr(sheetId) & ",""" & oShp.Name & """'"
                    If enable = False Then
                        oShp.ControlFormat.Enabled = enable    'True为控件可用，false为不可用
                    End If
                Else
                    Dim intIdx = 0
                    ' Option buttons inside one group box form one exclusive set in Excel, so a
                    ' hidden group box over the area keeps these buttons apart from other sets.
                    ' Its prefix and anchor let the deletion loop remove it on the next rebuild.
                    If xlControlType = XlFormControl.xlOptionButton Then
                        Dim oDummyShp = sh.Shapes.AddFormControl(XlFormControl.xlGroupBox, x1, y1, CType(rng.Width, Integer), CType(rng.Height, Integer))
                        oDummyShp.Name = "ESControl_" & oDummyShp.Name
                        oDummyShp.Visible = MsoTriState.msoFalse
                    End If

                    ' For example, d_width 199 over 2 columns gives 99, and d_height 62 over 3
                    ' rows gives 20. The *1 does not change the result.
                    Dim itemWidth As Integer = CInt(Math.Floor(d_width / maxOfColumn * 1))
                    Dim itemHeight As Integer = CInt(Math.Floor(d_height / rowCount * 1))
                    For row = 0 To rowCount - 1
                        For col = 0 To maxOfColumn - 1
                            ' Leaves only the column loop. Later rows start and exit at once, so
                            ' with 5 items in a 3×2 grid the last row holds one control.
                            If intIdx >= xcount Then
                                Exit For
                            End If
                            Dim oShp = sh.Shapes.AddFormControl(xlControlType, x1 + itemWidth * col, y1 + itemHeight * row, itemWidth, itemHeight)
                            oShp.Name = "ESControl_" & oShp.Name
                            ' An empty item between two commas gets a space as its caption.
                            oShp.TextFrame.Characters().Text = IIf(aryData(intIdx) = "", " ", aryData(intIdx)) '控件内容为传入的叶签名称
                            oShp.OnAction = "'FormControlEvent.FormControlEvent " & CStr(sheetId) & ",""" & oShp.Name & """'"
                            If enable = False Then
                                oShp.ControlFormat.Enabled = enable    'True为控件可用，false为不可用
                            End If
                            intIdx += 1
                        Next col
                    Next row

                End If

                ' Sets the new controls' initial ticks from the value of the rectangle's top-left
                ' cell, which is their anchor.
                SetFormControlValue(sheetId, r1, c1)
            ElseIf tabStyle = CESEnum_TabStyle.byRow Then
                ' Each sheet row is its own rectangle, with its own position and size, but
                ' rowCount and maxOfColumn are the same for every row.
                For row = r1 To r2
                    Dim intIdx = 0
                    Dim rng As Excel.Range = sh.Range(sh.Cells(row, c1), sh.Cells(row, c2))
                    Dim x1 As Integer = Math.Ceiling(rng.Left)  '在Excel中的绝对x位置
                    If ExcelHost.FullCalcOnStart Then
                        x1 += 5
                    End If
                    Dim y1 As Integer = Math.Ceiling(rng.Top)
                    Dim d_width = CType(rng.Width, Integer) - 1
                    Dim d_height = CType(rng.Height, Integer) - 1
                    ' A separate hidden group box per row keeps each row's option buttons
                    ' exclusive only among themselves.
                    If xlControlType = XlFormControl.xlOptionButton Then
                        Dim oDummyShp = sh.Shapes.AddFormControl(XlFormControl.xlGroupBox, x1, y1, CType(rng.Width, Integer), CType(rng.Height, Integer))
                        oDummyShp.Name = "ESControl_" & oDummyShp.Name
                        oDummyShp.Visible = MsoTriState.msoFalse
                    End If
                    Dim itemWidth As Integer = CInt(Math.Floor(d_width / maxOfColumn * 1))
                    Dim itemHeight As Integer = CInt(Math.Floor(d_height / rowCount * 1))
                    For row2 = 0 To rowCount - 1
                        For col = 0 To maxOfColumn - 1
                            If intIdx >= xcount Then
                                Exit For
                            End If
                            Dim oShp = sh.Shapes.AddFormControl(xlControlType, x1 + itemWidth * col, y1 + itemHeight * row2, itemWidth, itemHeight)
                            oShp.Name = "ESControl_" & oShp.Name
                            oShp.TextFrame.Characters().Text = IIf(aryData(intIdx) = "", " ", aryData(intIdx)) '控件内容为传入的叶签名称
                            oShp.OnAction = "'FormControlEvent.FormControlEvent " & CStr(sheetId) & ",""" & oShp.Name & """'"
                            If enable = False Then
                                oShp.ControlFormat.Enabled = enable    'True为控件可用，false为不可用
                            End If
                            intIdx += 1
                        Next col
                    Next row2

                    ' Each row's controls are anchored at (row, c1) and take their ticks from that
                    ' cell.
                    SetFormControlValue(sheetId, row, c1)
                Next row
            ElseIf tabStyle = CESEnum_TabStyle.byCol Then
                ' Mirrors the byRow branch, with one rectangle per sheet column from r1 to r2.
                For col = c1 To c2
                    Dim intIdx = 0
                    Dim rng As Excel.Range = sh.Range(sh.Cells(r1, col), sh.Cells(r2, col))
                    Dim x1 As Integer = Math.Ceiling(rng.Left)  '在Excel中的绝对x位置
                    If ExcelHost.FullCalcOnStart Then
                        x1 += 5
                    End If
                    Dim y1 As Integer = Math.Ceiling(rng.Top)
                    Dim d_width = CType(rng.Width, Integer) - 1
                    Dim d_height = CType(rng.Height, Integer) - 1
                    If xlControlType = XlFormControl.xlOptionButton Then
                        Dim oDummyShp = sh.Shapes.AddFormControl(XlFormControl.xlGroupBox, x1, y1, CType(rng.Width, Integer), CType(rng.Height, Integer))
                        oDummyShp.Name = "ESControl_" & oDummyShp.Name
                        oDummyShp.Visible = MsoTriState.msoFalse
                    End If
                    Dim itemWidth As Integer = CInt(Math.Floor(d_width / maxOfColumn * 1))
                    Dim itemHeight As Integer = CInt(Math.Floor(d_height / rowCount * 1))
                    For row = 0 To rowCount - 1
                        For col2 = 0 To maxOfColumn - 1
                            If intIdx >= xcount Then
                                Exit For
                            End If
                            Dim oShp = sh.Shapes.AddFormControl(xlControlType, x1 + itemWidth * col2, y1 + itemHeight * row, itemWidth, itemHeight)
                            oShp.Name = "ESControl_" & oShp.Name
                            oShp.TextFrame.Characters().Text = IIf(aryData(intIdx) = "", " ", aryData(intIdx)) '控件内容为传入的叶签名称
                            oShp.OnAction = "'FormControlEvent.FormControlEvent " & CStr(sheetId) & ",""" & oShp.Name & """'"
                            If enable = False Then
                                oShp.ControlFormat.Enabled = enable    'True为控件可用，false为不可用
                            End If
                            intIdx += 1
                        Next col2
                    Next row

                    ' Each column's controls are anchored at (r1, col) and take their ticks from
                    ' that cell.
                    SetFormControlValue(sheetId, r1, col)
                Next col
            End If
            SetRngHidden(sheetId, r1, r2, c1, c2, tabStyle = CESEnum_TabStyle.simple, True)

        Catch ex As Exception
            ' Errors are reported and not rethrown. Shapes already created stay, and the Finally
            ' block still restores events.
            ExcelHost.ShowError(ex, "MakeFormControl")
        Finally
            If (autoeventTemp) Then
                EnableEvent(True)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' 设置范围内的控件（不是在控件内输入文字）的行高
    ''' </summary>
    Private Sub SetRowHeights(ByVal sh As Excel.Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer, ByVal y As Integer)
        ' Applies the same rule to the whole range at once when that is possible, and falls back
        ' to row by row otherwise.
        Dim t As Excel.Range
        t = sh.Range(sh.Cells(top, left), sh.Cells(bottom, right))
        ' Excel returns a null RowHeight when the rows in a range differ in height, so each row is
        ' then checked separately. Heights only ever grow: with y = 3 each row is raised to at
        ' least 63 points.
        If Not IsDBNull(t.RowHeight) Then
            If t.RowHeight < y * 21 Then
                t.RowHeight = y * 21
            End If
        Else
            For row = top To bottom
                t = sh.Rows(row)
                If t.RowHeight < y * 21 Then
                    t.RowHeight = y * 21
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ticks every check box and option button anchored at (r1, c1) whose caption is an item of the
    ''' cell's comma-separated value, and clears the rest. This matches any such control on the
    ''' sheet, not only prefixed ones.
    ''' </summary>
    Public Sub SetFormControlValue(sheetId As Integer, r1 As Integer, c1 As Integer)
        Try
            Dim shapeId As Integer
            Dim oFormControlShape As Excel.Shape
            Dim shps As Excel.Shapes
            Dim ws As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)

            Dim rnvid As String = ""
            Dim v As Object = GetCellVal(sheetId, r1, c1, rnvid)
            ' A null cell value becomes an empty string, so ToString works and no control matches.
            If v = Nothing Then
                v = ""
            End If
            shps = ws.Shapes
            If shps.Count > 0 Then
                For shapeId = 1 To shps.Count
                    oFormControlShape = shps.Item(shapeId)

                    If oFormControlShape.Type = MsoShapeType.msoFormControl Then
                        If oFormControlShape.FormControlType = XlFormControl.xlCheckBox OrElse oFormControlShape.FormControlType = XlFormControl.xlOptionButton Then
                            If oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Row = r1 And oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Column = c1 Then
                                If PubFunc.ItemExists(oFormControlShape.TextFrame.Characters().Text, v.ToString(), ",") Then
                                    ' Writes only when the state differs, which avoids setting a
                                    ' value the control already has. The code uses 1 for ticked
                                    ' and 0 for cleared.
                                    If oFormControlShape.ControlFormat.Value <> 1 Then
                                        oFormControlShape.ControlFormat.Value = 1
                                    End If
                                Else
                                    If oFormControlShape.ControlFormat.Value <> 0 Then
                                        oFormControlShape.ControlFormat.Value = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ExcelHost.ShowError(ex, "SetFormControlValue")
        End Try
    End Sub

    ''' <summary>
    ''' Runs for one clicked control, named by shapeName. It finds that control's anchor cell and
    ''' writes the captions of all ticked controls sharing that anchor into the cell.
    ''' </summary>
    Public Sub FormControlValue2Excel(sheetId As Integer, shapeName As String)
        Dim shapeId As Integer
        Dim oFormControlShape As Excel.Shape
        Dim shps As Excel.Shapes
        Dim ws As Excel.Worksheet
        Dim r As Integer
        Dim c As Integer
        Dim v As String
        Try
            v = ""
            ws = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            shps = ws.Shapes
            If shps.Count > 0 Then

                For shapeId = 1 To shps.Count
                    oFormControlShape = shps.Item(shapeId)
                    If oFormControlShape.Name = shapeName Then
                        ' A disabled control leaves the cell unchanged.
                        If oFormControlShape.ControlFormat.Enabled = False Then '2012-11-05 added , 控件被禁用时则不重新计算其值
                            Exit Sub
                        End If
                        r = oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Row
                        c = oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Column
                        ' If no shape has this name, r and c stay 0 and the Cells lookup below
                        ' raises an error that the Catch reports.
                        Exit For
                    End If
                Next shapeId

                Dim rng As Excel.Range = ws.Cells(r, c)
                ' On a locked anchor cell the click is undone by flipping the clicked control
                ' back, and no value is written.
                If rng.MergeArea.Cells(1, 1).Locked Then '如果单元格锁定
                    If oFormControlShape.ControlFormat.Value = 1 Then
                        oFormControlShape.ControlFormat.Value = 0
                    Else
                        oFormControlShape.ControlFormat.Value = 1
                    End If
                    Exit Sub
                End If

                ' Scans every shape again, because all controls sharing the anchor contribute to
                ' the value, not just the clicked one.
                For shapeId = 1 To shps.Count
                    oFormControlShape = shps.Item(shapeId)

                    If oFormControlShape.Type = MsoShapeType.msoFormControl Then
                        If oFormControlShape.FormControlType = XlFormControl.xlCheckBox OrElse oFormControlShape.FormControlType = XlFormControl.xlOptionButton Then
                            If oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Row = r And oFormControlShape.TopLeftCell.MergeArea.Cells(1, 1).Column = c Then
                                If oFormControlShape.ControlFormat.Value = 1 Then
                                    ' Builds v from the captions of the ticked controls, in shape
                                    ' order, using the comma delimiter.
                                    PubFunc.AppItemToList(oFormControlShape.TextFrame.Characters().Text, v, ",", False)
                                End If
                            End If
                        End If
                    End If
                Next

                setValue2(sheetId, r, c, v)
            End If
        Catch ex As Exception
            ExcelHost.ShowError(ex, "FormControlValue2Excel")
        End Try
    End Sub

    ''' <summary>
    ''' 自定义工作表提示单元格样式
    ''' </summary>
    Friend Sub LoadCellStyles()
        ' Turns the WorkSectionPromptStyle setting into two XML fragments: the enabledit cellstyle
        ' goes to _cellStyles.Key and the unabledit cellstyle goes to _cellStyles.Text. An empty
        ' setting leaves _cellStyles untouched.
        If String.IsNullOrEmpty(SharedState.Home.WorkSectionPromptStyle) Then Exit Sub

        Dim tmpControlType() As String
        Dim tmpXmlElement As System.Xml.XmlElement
        Dim tmpXmlElement1 As System.Xml.XmlElement
        Dim tmpXmlElement2 As System.Xml.XmlElement
        Dim oXmlDoc As System.Xml.XmlDocument
        Dim backColor As String
        Dim boardColor As String
        Dim value As String

        value = SharedState.Home.WorkSectionPromptStyle

        oXmlDoc = New System.Xml.XmlDocument()
        ' With no resolver, LoadXml does not fetch DTDs or entities from outside the string.
        oXmlDoc.XmlResolver = Nothing

        tmpXmlElement = Nothing
        tmpXmlElement1 = Nothing
        tmpXmlElement2 = Nothing
        backColor = ""
        boardColor = ""

        tmpControlType = value.Split(",")

        ' Three numbers are read as line style, border color and fill color; three zeros are no
        ' style at all. Any other text is parsed as cellstyles XML.
        If tmpControlType.Length = 3 AndAlso IsNumeric(tmpControlType(0)) AndAlso IsNumeric(tmpControlType(1)) AndAlso IsNumeric(tmpControlType(2)) Then
            ' These comparisons are on text, so "00" passes IsNumeric but is not treated as zero
            ' here.
            If tmpControlType(0) = "0" AndAlso tmpControlType(1) = "0" AndAlso tmpControlType(2) = "0" Then
                value = "<cellstyles/>"
                GoTo onlyXml
            End If

            tmpXmlElement = oXmlDoc.CreateElement("cellstyles")

            Dim childelement = oXmlDoc.CreateElement("cellstyle")
            childelement.SetAttribute("target", "enabledit")
            tmpXmlElement.AppendChild(childelement)

            ' A line style of 0 adds no positioned borders.
            If tmpControlType(0) = "0" Then
            Else
                tmpXmlElement1 = oXmlDoc.CreateElement("borders")
                childelement.AppendChild(tmpXmlElement1)

                ' Positions 0 to 3 become Top, Right, Bottom and Left, in that order. The colour
                ' step below depends on this order. Only the listed line styles get a weight
                ' attribute.
                For position As Integer = 0 To 3
                    tmpXmlElement2 = oXmlDoc.CreateElement("border")
                    tmpXmlElement2.SetAttribute("position", IIf(position = 0, "Top", IIf(position = 1, "Right", IIf(position = 2, "Bottom", "Left"))))
                    tmpXmlElement2.SetAttribute("linestyle", tmpControlType(0))
                    If tmpControlType(0) = "1" OrElse tmpControlType(0) = "-4118" OrElse tmpControlType(0) = "-4115" Then
                        tmpXmlElement2.SetAttribute("weight", 2)
                    Else
                        If tmpControlType(0) = "-4119" Then
                            tmpXmlElement2.SetAttribute("weight", 4)
                        End If
                    End If
                    tmpXmlElement2.SetAttribute("color", tmpControlType(1))
                    tmpXmlElement1.AppendChild(tmpXmlElement2)
                Next
            End If

            ' With borders already built, this only sets the same colour again. With line style 0,
            ' it adds four border elements that carry a colour but no position or line style.
            If tmpControlType(1) = "0" Then
            Else
                If (tmpXmlElement1 Is Nothing) Then
                    tmpXmlElement1 = oXmlDoc.CreateElement("borders")
                    childelement.AppendChild(tmpXmlElement1)

                    For position As Integer = 0 To 3
                        tmpXmlElement2 = oXmlDoc.CreateElement("border")
                        tmpXmlElement2.SetAttribute("color", tmpControlType(1))
                        tmpXmlElement1.AppendChild(tmpXmlElement2)
                        tmpXmlElement2 = Nothing
                    Next
                Else
                    For position As Integer = 0 To 3
                        tmpXmlElement2 = tmpXmlElement1.ChildNodes.Item(position)
                        tmpXmlElement2.SetAttribute("color", tmpControlType(1))
                    Next
                End If
            End If

            ' For example, "1,255,9" yields one enabledit cellstyle with four positioned borders
            ' (line style 1, weight 2, colour 255) and a fill element with colour 9.
            If tmpControlType(2) = "0" Then
            Else
                Dim fillElt = oXmlDoc.CreateElement("fill")
                fillElt.SetAttribute("color", tmpControlType(2))
                childelement.AppendChild(fillElt)
            End If
        Else
' Reached both for free-form text and for "0,0,0", which becomes an empty cellstyles element.
' Malformed XML throws to the caller, because this method has no Try.
onlyXml:
            oXmlDoc.LoadXml(value)
            tmpXmlElement = oXmlDoc.DocumentElement
        End If

        ' The numeric form creates only an enabledit entry, so in that case Text is always set to
        ' an empty string.
        If tmpXmlElement.SelectSingleNode("cellstyle[@target='enabledit']") Is Nothing Then
            backColor = ""
        Else
            backColor = tmpXmlElement.SelectSingleNode("cellstyle[@target='enabledit']").OuterXml
        End If

        If tmpXmlElement.SelectSingleNode("cellstyle[@target='unabledit']") Is Nothing Then
            boardColor = ""
        Else
            boardColor = tmpXmlElement.SelectSingleNode("cellstyle[@target='unabledit']").OuterXml
        End If

        _cellStyles.Key = backColor
        _cellStyles.Text = boardColor
    End Sub

    ''' <summary>
    ''' Shows every row hidden by an active filter on the sheet. Any error is ignored.
    ''' </summary>
    Friend Sub ShowAllFilterData(ByVal sheetId As Integer)
        Try
            Dim ws As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            If ws.FilterMode Then
                ws.ShowAllData()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 设置工作表的鼠标焦点
    ''' </summary>
    Public Sub SetRangeFocus(addr As String)
        ' The address is resolved through the application, so an address without a sheet name
        ' refers to the active sheet. A bad address is ignored silently.
        Try
            Dim rng As Excel.Range
            rng = ExcelHost.ExcelApplication.Range(addr)

            If Not rng Is Nothing Then
                SelectRange(rng)
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
