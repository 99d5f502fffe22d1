' Copies layout and object data from the active Excel workbook into XML, using the shared
' module-level _xmlDocument to create every node except the column-width nodes. Column widths are
' grouped into runs of adjacent columns that share a width. Pictures and chart objects are walked
' sheet by sheet, with one element appended per object. A chart series is turned into a series
' element by taking its SERIES formula apart into caption, category and value references. Most
' problems are added as text to the caller's sRet string instead of being thrown, so a partial
' element can stay in the tree.
Imports System.IO
Imports System.Xml
Imports MetroFramework
Imports System.Xml.XPath

Partial Module ChartXmlExporter

    ''' <summary>
    ''' Replaces the cols child of XmlEP_Column with one colwidth element per distinct width that is
    ''' not the default colwidth. Each colwidth holds col runs c1..c2. For example, columns 3 and 4
    ''' at width 20, with a default of 8.43, give colwidth width=20 holding col c1=3 c2=4. Hidden
    ''' columns are recorded as width 0 even if 0 equals the default.
    ''' </summary>
    Public Sub WriteColumnWidths(ByVal XmlEP_Column As XmlElement, ByVal sht As Microsoft.Office.Interop.Excel.Worksheet, ByVal colwidth As Double, ByVal xmlD As XmlDocument)
        Dim rnGrid As Microsoft.Office.Interop.Excel.Range
        Dim X As Integer, N As Integer, lMaxCol As Integer, colw As Double, i As Integer
        Dim XmlC_lvL4 As XmlElement
        Dim XmlC_l As XmlElement
        Dim XmlC_l3 As XmlElement
        Dim ifadd As Boolean

        ' Any earlier cols element is dropped, so calling this again rebuilds the list instead of
        ' adding duplicates.
        If XmlEP_Column.SelectSingleNode("cols") IsNot Nothing Then
            XmlEP_Column.RemoveChild(XmlEP_Column.SelectSingleNode("cols"))
        End If
        rnGrid = sht.UsedRange
        N = rnGrid.Columns.Count
        XmlC_lvL4 = xmlD.CreateElement("cols")
        XmlEP_Column.AppendChild(XmlC_lvL4)
        ' An empty cols element is still left in place when the used range has no columns.
        If N = 0 Then Exit Sub

        ' Uses the sheet column number of the last used column, not its position inside UsedRange,
        ' because UsedRange need not start at column A. One extra column is added unless the
        ' sheet's last column is already reached.
        lMaxCol = (TryCast(rnGrid.Columns(N), Microsoft.Office.Interop.Excel.Range)).EntireColumn.Column
        If lMaxCol < sht.Columns.Count Then
            lMaxCol += 1
        End If
        rnGrid = sht.Range(sht.Columns(1), sht.Columns(lMaxCol))    '附件打印区域超过40列，打印不全，处理
        N = rnGrid.Columns.Count
        For X = 1 To N
            ifadd = False
            i = CType(rnGrid.Columns.Item(X), Microsoft.Office.Interop.Excel.Range).EntireColumn.Column
            ' Hidden columns get width 0 so that they fall into their own colwidth group.
            If CBool(CType(rnGrid.Columns.Item(X), Microsoft.Office.Interop.Excel.Range).EntireColumn.Hidden) Then
                colw = 0
            Else
                colw = CDbl(TryCast(rnGrid.Columns.Item(X), Microsoft.Office.Interop.Excel.Range).EntireColumn.Width)
            End If
            If colw <> colwidth Or colw = 0 Then
                ' Looks for a group that already has this width. The XPath compares numbers, so
                ' the formatted value only has to be numerically equal to the stored attribute.
                XmlC_l3 = TryCast(XmlC_lvL4.SelectSingleNode("colwidth[@width=" & Format(colw, "#####0.####") & "]"), XmlElement)
                If XmlC_l3 Is Nothing Then
                    XmlC_l3 = xmlD.CreateElement("colwidth")
                    XmlC_lvL4.AppendChild(XmlC_l3)
                    XmlC_l3.SetAttribute("width", colw)
                    XmlC_l = xmlD.CreateElement("col")
                    XmlC_l3.AppendChild(XmlC_l)
                    XmlC_l.SetAttribute("c1", i)    '序号
                    XmlC_l.SetAttribute("c2", i)    '序号
                    ifadd = True
                End If
                If Not ifadd Then
                    ' A run is extended only when its c2 is the column just before this one.
                    ' Otherwise a gap in the group starts a new col run.
                    XmlC_l = TryCast(XmlC_l3.SelectSingleNode("col[@c2=" & i - 1 & "]"), XmlElement)
                    If XmlC_l IsNot Nothing Then
                        XmlC_l.SetAttribute("c2", i)    '序号
                    Else
                        XmlC_l = xmlD.CreateElement("col")
                        XmlC_l3.AppendChild(XmlC_l)
                        XmlC_l.SetAttribute("c1", i)    '序号
                        XmlC_l.SetAttribute("c2", i)    '序号
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a pic element under XmlParent for every picture or linked picture on every worksheet
    ''' of the active workbook. The element records its size, its absolute position, its offset from
    ''' the top-left cell, and its anchor rows and column. Any error returns False, and pic elements
    ''' added before the error stay in place.
    ''' </summary>
    Private Function ExportPictures(ByRef XmlParent As XmlElement, ByVal sPath As String, ByVal strPath As String,
                         ByRef lAttachID As String) As Boolean
        Dim xmlElement As XmlElement
        Dim shape As Microsoft.Office.Interop.Excel.Shape
        Dim wsht As Microsoft.Office.Interop.Excel.Worksheet
        Dim wbk As Microsoft.Office.Interop.Excel.Workbook = ExcelHost.ExcelApplication.ActiveWorkbook
        On Error GoTo ERR_LINE
        For Each wsht In wbk.Worksheets
            If wsht.Shapes.Count > 0 Then
                For Each shape In wsht.Shapes
                    Select Case shape.Type
                        Case Microsoft.Office.Core.MsoShapeType.msoLinkedPicture, Microsoft.Office.Core.MsoShapeType.msoPicture
                            xmlElement = _xmlDocument.CreateElement("pic")
                            XmlParent.AppendChild(xmlElement)
                            With shape
                                xmlElement.SetAttribute("i", .Name)                 'id
                                xmlElement.SetAttribute("State", "1")
                                ' sh is the one-based Worksheet.Index, unlike the zero-based sheet
                                ' attribute written by ExportCharts.
                                xmlElement.SetAttribute("sh", wsht.Index)
                                xmlElement.SetAttribute("name", .Name)
                                xmlElement.SetAttribute("type", ".bmp")
                                xmlElement.SetAttribute("utype", "1")      '1：bmp 2：高清
                                xmlElement.SetAttribute("path", shape.Name & ".bmp")    '保存文件路径
                                xmlElement.SetAttribute("h", .Height)
                                xmlElement.SetAttribute("w", .Width)
                                xmlElement.SetAttribute("t", .Top)
                                ' The relative offsets are measured from the shape to the top-left
                                ' corner of its anchor cell, so they are zero or positive.
                                xmlElement.SetAttribute("t_rela", .Top - CDbl(.TopLeftCell.Top))
                                xmlElement.SetAttribute("l", .Left)
                                xmlElement.SetAttribute("l_rela", .Left - CDbl(.TopLeftCell.Left))
                                xmlElement.SetAttribute("r", .TopLeftCell.Row)
                                xmlElement.SetAttribute("c", .TopLeftCell.Column)
                                xmlElement.SetAttribute("r2", .BottomRightCell.Row)
                                xmlElement.SetAttribute("ismove", "0")
                            End With
                    End Select
                Next
            End If
        Next
        On Error GoTo ERR_LINE
        Return True
ERR_LINE: Return False
    End Function

    ''' <summary>
    ''' Appends a chart element for each ChartObject on each worksheet of the active workbook and
    ''' hands it to WriteChartObject to fill.
    ''' </summary>
    Private Function ExportCharts(ByRef XmlParent As XmlElement, ByVal arsPath As String, ByRef sRet As String) As Boolean
        ' With Resume Next, a failing sheet or chart is skipped, and the function returns True in
        ' every case.
        On Error Resume Next
        Dim i As Integer
        Dim c As Integer = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count
        Dim ch As Microsoft.Office.Interop.Excel.ChartObject
        Dim xmlElement As XmlElement
        Dim shT As Microsoft.Office.Interop.Excel.Worksheet
        Dim wbk As Microsoft.Office.Interop.Excel.Workbook = ExcelHost.ExcelApplication.ActiveWorkbook

        For i = 1 To c
            shT = wbk.Worksheets(i)
            If shT.ChartObjects.Count = 0 Then GoTo ContinueFor
            For Each ch In shT.ChartObjects
                xmlElement = _xmlDocument.CreateElement("chart")
                ' The sheet attribute is the zero-based position of the worksheet.
                xmlElement.SetAttribute("sheet", i - 1)
                XmlParent.AppendChild(xmlElement)
                WriteChartObject(ch, xmlElement, arsPath, sRet)
            Next
ContinueFor:
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Writes one series element with caption, catagory, values and dataLabel children. The
    ''' children are read from parts 0 to 2 of the SERIES formula. For
    ''' =SERIES(Sheet2!$A$1,Sheet2!$C$2:$C$6,Sheet2!$B$2:$B$6,1) the caption becomes sheet Sheet2,
    ''' cell A1, r1=1, c1=1.
    ''' </summary>
    Private Sub WriteSeriesElement(ByVal srdx As Microsoft.Office.Interop.Excel.Series, ByRef xmlParent As XmlElement, ByVal arsPath As String, ByRef sRet As String)
        On Error GoTo ERR_EXIT
        Dim sForm() As String
        Dim i As Integer, k As Integer
        Dim xmlE As XmlElement
        Dim CT_Cap As XmlElement, CT_XV As XmlElement, CT_V As XmlElement, CT_dL As XmlElement
        Dim sCap As String, sIV As String, shtName As String, rM As String, iK As Integer
        Dim sheetI As String, r As Microsoft.Office.Interop.Excel.Range = Nothing, rng As Microsoft.Office.Interop.Excel.Range, sXValues As String
        Dim sd As String
        Dim sht As Microsoft.Office.Interop.Excel.Worksheet

        xmlE = _xmlDocument.CreateElement("series")
        xmlParent.AppendChild(xmlE)
        CT_Cap = _xmlDocument.CreateElement("caption")
        xmlE.AppendChild(CT_Cap)
        ' Errors are switched to Resume Next here so that a failure reading Formula can be tested
        ' through Err.Number instead of jumping to ERR_EXIT.
        Err.Clear()
        On Error Resume Next
        '=SERIES(Sheet2!$A$1,Sheet2!$C$2:$C$6,Sheet2!$B$2:$B$6,1)
        sd = srdx.Formula
        If Err.Number <> 0 Then
            Err.Clear()
            ' Builds a formula-like array from the series name and the ranges of XValues and
            ' Values, quoting the sheet names. Only parts 0 to 2 are read later, so three slots
            ' are enough.
            ReDim sForm(2)
            sd = srdx.Name
            sForm(0) = "=SERIES(" & sd
            rng = CType(srdx.XValues, Microsoft.Office.Interop.Excel.Range)
            sForm(1) = "'" & rng.Worksheet.Name & "'!" & rng.Address
            rng = CType(srdx.Values, Microsoft.Office.Interop.Excel.Range)
            sForm(2) = "'" & rng.Worksheet.Name & "'!" & rng.Address
        Else
            ' Splitting on commas gives the caption, categories, values and plot order as parts 0
            ' to 3.
            sForm = Split(sd, ",")
        End If
        On Error GoTo ERR_LINE
        ' Takes everything after "=SERIES(". With no "!" the caption is stored as literal text of
        ' type 1, which includes the empty text left by "=SERIES(,...".
        i = InStr(1, sForm(0), "(")
        sd = Mid(sForm(0), i + 1)
        i = InStr(1, sd, "!")
        If i = 0 Then
            CT_Cap.SetAttribute("type", 1)
            CT_Cap.InnerText = sd
        Else
            sCap = Mid(sd, 1, i - 1)       ' 工作表名
            sIV = Mid(sd, i + 1)
            ' A reference such as '[Book1.xlsx]Sheet 2' is cut after "]" and loses its trailing
            ' quote, giving Sheet 2. A plainly quoted 'Sheet 2' instead loses both quotes in the
            ' next step.
            i = InStr(sCap, "]")
            If i > 1 Then
                sCap = Mid(sCap, i + 1)
                If sCap.EndsWith("'") Then sCap = Left(sCap, Len(sCap) - 1)
            End If
            If sCap.StartsWith("'") Then sCap = sCap.Substring(1, sCap.Length - 2)
            sheetI = FindSheetIndex(sCap, arsPath, "")
            ' When FindSheetIndex finds no sheet, a message naming the sheet is added to sRet and
            ' the rest of the series is skipped.
            If sheetI = "" Then
                sRet = sRet & " getCharts error: " & Replace(ESClient10.ResourceExternal.LoadResString("R578"), "@", "[" & sCap & "]") & Chr(13) & Chr(10)
                GoTo ERR_LINE
            End If
            CT_Cap.SetAttribute("type", 0)
            CT_Cap.SetAttribute("sheet", sheetI)
            ' The sheet index from FindSheetIndex is used as the Worksheets index. The cell is
            ' written without "$", for example $A$1 becomes A1.
            sht = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(CInt(sheetI)), Microsoft.Office.Interop.Excel.Worksheet)
            r = sht.Range(sIV)
            sIV = Replace(sIV, "$", "")
            CT_Cap.SetAttribute("cell", sIV)
            CT_Cap.SetAttribute("r1", r.Row.ToString)
            CT_Cap.SetAttribute("c1", r.Column.ToString)
        End If

        CT_XV = _xmlDocument.CreateElement("catagory")
        xmlE.AppendChild(CT_XV)
        sd = sForm(1)
        sXValues = ""
        ' A non-empty category part must contain "!". If it does not, Mid receives a negative
        ' length, which raises an error, and the error description reaches sRet through ERR_LINE.
        If sd <> "" Then
            i = InStr(1, sd, "!")
            sCap = Mid(sd, 1, i - 1)       ' 工作表名
            sIV = Mid(sd, i + 1)
            i = InStr(sCap, "]")
            If i > 1 Then
                sCap = Mid(sCap, i + 1)
                If sCap.EndsWith("'") Then sCap = Left(sCap, Len(sCap) - 1)
            End If
            If sCap.StartsWith("'") Then sCap = sCap.Substring(1, sCap.Length - 2)
            AppendSheetRangeItem(CT_XV, sCap, sIV, arsPath, sRet)
        ElseIf LCase(TypeName(srdx.XValues)) = "variant()" Then
            iK = UBound(srdx.XValues)
            For k = 1 To iK
                If sXValues.Length = 0 Then
                    sXValues = srdx.XValues(k)
                Else
                    sXValues = sXValues & "," & srdx.XValues(k)
                End If
            Next
            CT_XV.SetAttribute("XValues", sXValues)
        End If

        CT_V = _xmlDocument.CreateElement("values")
        xmlE.AppendChild(CT_V)
        sd = sForm(2)
        ' Text up to the first "(" and then up to the first ")" is dropped before the sheet and
        ' range are parsed.
        i = InStr(1, sd, "(")
        If i > 0 Then
            sd = Mid(sd, i + 1)
        End If
        i = InStr(1, sd, ")")
        If i > 0 Then
            sd = Mid(sd, i + 1)
        End If
        i = InStr(1, sd, "!")
        sCap = Mid(sd, 1, i - 1)       ' 工作表名
        sIV = Mid(sd, i + 1)
        i = InStr(sCap, "]")
        If i > 1 Then
            sCap = Mid(sCap, i + 1)
            If sCap.EndsWith("'") Then sCap = Left(sCap, Len(sCap) - 1)
        End If
        If sCap.StartsWith("'") Then sCap = sCap.Substring(1, sCap.Length - 2)
        AppendSheetRangeItem(CT_V, sCap, sIV, arsPath, sRet)

        CT_dL = _xmlDocument.CreateElement("dataLabel")
        xmlE.AppendChild(CT_dL)
        ' The four label flags are written only when the series has data labels, each as 1 or 0.
        CT_dL.SetAttribute("ifHas", IIf(srdx.HasDataLabels, 1, 0))

        If srdx.HasDataLabels Then
            CT_dL.SetAttribute("ShowCategoryName", IIf(srdx.DataLabels.ShowCategoryName, 1, 0))
            CT_dL.SetAttribute("ShowSeriesName", IIf(srdx.DataLabels.ShowSeriesName, 1, 0))
            CT_dL.SetAttribute("ShowValue", IIf(srdx.DataLabels.ShowValue, 1, 0))
            CT_dL.SetAttribute("ShowPercentage", IIf(srdx.DataLabels.ShowPercentage, 1, 0))
        End If

' Both the normal end and the error path arrive here. An error description is added to sRet only
' when Err is set, and the series element stays appended either way.
ERR_LINE:
        If Err.Number <> 0 Then sRet = sRet & " getCharts error: " & Err.Description & Chr(13) & Chr(10)
        xmlE = Nothing
        CT_XV = Nothing
        CT_V = Nothing
        CT_Cap = Nothing
        Exit Sub
' Reached only by an error before the formula is read. The sub then returns without writing
' anything to sRet.
ERR_EXIT:
    End Sub

End Module
