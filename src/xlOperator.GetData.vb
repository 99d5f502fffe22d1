' Reads rectangular worksheet ranges described by an XML request and returns them as XML records,
' and also holds a few workbook helpers. getData_rc handles list layouts, where each request field
' fixes a column (layout 2) or a row (layout 3) and each step along the other axis becomes one r
' record of f items. getData_x handles the cross-tab layout 4, where header fields surround a data
' block and each data cell becomes one record together with its headers. Both methods parse the
' request into the shared _xmlDocument and create every result element from it, so each call
' replaces the previous request; the result comes back as OuterXml in d. The remaining members
' report cell size and page breaks, switch the active workbook, install a VBA module for
' form-control events, and use the _isDisposed flag to limit ribbon invalidation to one call at a
' time.
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Xml
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports MetroFramework
Imports ESCore3_x64

Imports prjshared = CLDBCommon_x64.PubStruct

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements prjshared.Io.IOperator

    ''' <summary>
    ''' 获取数据
    ''' </summary>
    ''' <param name="t">数据XML描述</param>
    ''' <param name="d">[out]</param>
    ''' <returns></returns>
    Public Function getData_rc(ByVal t As String, ByRef d As String) As Boolean Implements IOperator.getData_rc
        ' w is a 5-row table with one column per request field: row 0 holds the item id, row 1 the
        ' fixed column (layout 2) or fixed row (layout 3), row 2 the type bt, and row 4 the name.
        Dim w(,) As Object
        Dim bv() As String

        Dim rBlank As Boolean
        Dim rSimple As Boolean

        Dim j As Integer
        Dim j_Max As Integer

        Dim k As Integer

        Dim rowIndex_Min As Integer
        Dim colIndex_Min As Integer

        Dim rowIndex_Max As Integer
        Dim colIndex_Max As Integer

        Dim layout As Integer
        Dim rowCount As Integer
        Dim sheetId As Integer

        Dim ele As XmlElement

        Dim field As XmlElement

        Dim xmlResRow As XmlElement
        Dim xmlResCol As XmlElement = Nothing
        Dim xmlResColIx As XmlElement

        Dim xlRng As Excel.Range
        Dim xlWs As Excel.Worksheet

        Dim itmValueDr As String
        Dim itmText As String
        Dim itmValue As Object

        Dim tmp1 As Integer
        Dim tmp2 As Integer

        getData_rc = False

        ' Loading into the shared _xmlDocument replaces whatever it held before, and all result
        ' elements below are created from this same document.
        _xmlDocument.LoadXml(t)

        Dim xmlErDc As XmlElement = _xmlDocument.DocumentElement

        ' The result root t copies the request's i attribute, so the reply carries the same table
        ' identifier as the request.
        xmlResColIx = _xmlDocument.CreateElement("t")

        xmlResColIx.SetAttribute("i", xmlErDc.GetAttribute("i"))

        '-----------------------------------------------
        ele = xmlErDc
        ' The string attributes are converted implicitly to Integer: r1 to c2 bound the rectangle,
        ' sh is the sheet position in the active workbook, and s selects the layout.
        rowIndex_Min = ele.GetAttribute("r1")
        colIndex_Min = ele.GetAttribute("c1")

        rowIndex_Max = ele.GetAttribute("r2")
        colIndex_Max = ele.GetAttribute("c2")

        sheetId = ele.GetAttribute("sh")

        layout = ele.GetAttribute("s")

        ele = Nothing

        xlWs = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Microsoft.Office.Interop.Excel.Worksheet)

        ' Layout 2 walks rows and layout 3 walks columns; for example r1=5 and r2=7 give rowCount
        ' 3. Any other layout leaves rowCount at 0, so no records are built and d receives an
        ' empty t element.
        If layout = 2 Then
            rowCount = rowIndex_Max - rowIndex_Min + 1
        ElseIf layout = 3 Then
            rowCount = colIndex_Max - colIndex_Min + 1
        End If

        ' The default sizes hold 11 fields (indices 0 to 10), and the check below enlarges both
        ' arrays only when more child elements arrive.
        ReDim w(4, 10)

        ReDim bv(10)
        '-----------------------------------------------

        j_Max = xmlErDc.ChildNodes.Count

        If j_Max > 11 Then
            ReDim w(4, j_Max - 1)
            ReDim bv(j_Max - 1)
        End If

        For j = 0 To j_Max - 1
            field = CType(xmlErDc.ChildNodes(j), XmlElement)

            ' Every child node is cast to XmlElement, so the request root must contain only
            ' element children.
            w(0, j) = field.GetAttribute("i")
            If layout = 2 Then
                w(1, j) = field.GetAttribute("c1")
            Else
                w(1, j) = field.GetAttribute("r1")
            End If

            w(2, j) = field.GetAttribute("bt")

            w(4, j) = field.GetAttribute("n")
        Next

        ' k is the 1-based record number written as n; blank records are dropped later, so the n
        ' values in the result can have gaps.
        For k = 1 To rowCount
            xmlResCol = _xmlDocument.CreateElement("r")
            xmlResCol.SetAttribute("n", k)

            rBlank = True
            rSimple = True

            itmText = ""
            itmValueDr = ""

            ' 取得一个数据行
            For j = 0 To j_Max - 1
                If layout = 2 Then
                    ' Example: in layout 2 with r1=5, k=2 reads row 6 at the field's own column;
                    ' in layout 3 with c1=4, k=2 reads column 5 at the field's own row.
                    tmp1 = rowIndex_Min + k - 1
                    tmp2 = CInt(w(1, j))
                Else
                    tmp1 = CInt(w(1, j))
                    tmp2 = colIndex_Min + k - 1
                End If

                ' The value is read from the top-left cell of the merge area, so every cell inside
                ' a merged region yields that region's value.
                xlRng = CType(xlWs.Cells(tmp1, tmp2), Excel.Range)

                ' 合并单元
                itmValue = CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Value2
                ' 错误值时置空
                If IsError(itmValue) OrElse TypeOf itmValue Is Integer Then
                    ' Value2 returns numbers as Double, so an Integer here is the way interop
                    ' delivers an Excel error code; both cases become an empty string.
                    itmValue = ""
                End If
                ' A cell that holds only a non-breaking space (character 160) is treated as empty.
                If CStr(itmValue) = ChrW(160) Then
                    itmValue = ""
                End If

                ' Once one field has shown content, the remaining fields of the record skip this
                ' test.
                If rBlank Then
                    ' For bt=1 fields, only a non-zero number counts as content: 0, an empty value
                    ' or non-numeric text leave the record blank. For any other type, any
                    ' non-empty string counts.
                    If CInt(w(2, j)) = 1 Then
                        If IsNumeric(itmValue) Then
                            If CDbl(itmValue) <> 0 Then rBlank = False
                        End If
                    Else
                        If CStr(itmValue) <> "" Then rBlank = False
                    End If
                End If

                ' 输出一个项目
                xmlResRow = _xmlDocument.CreateElement("f")

                With xmlResRow
                    .SetAttribute("i", w(0, j))
                    ' v holds the raw Value2 and txt holds the displayed text, so a date or
                    ' formatted number appears as a serial or plain number in v and as shown on
                    ' screen in txt.
                    .SetAttribute("v", itmValue)  ' 值
                    .SetAttribute("bt", w(2, j))   ' 类型
                    .SetAttribute("s", "0")
                    .SetAttribute("txt", CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Text)

                End With

                xmlResCol.AppendChild(xmlResRow)
            Next

            ' Only records with content join the result; a blank record is marked nu="1" and stays
            ' detached unless the step below picks it.
            If rBlank = False Then
                xmlResColIx.AppendChild(xmlResCol)
            Else
                '空行，标记为空行
                xmlResCol.SetAttribute("nu", "1")
            End If
        Next


        '加入空行的最后一行,确保被加元素有且仅有一个
        If xmlResColIx.ChildNodes.Count = 0 And Not xmlResCol Is Nothing Then
            ' At this point xmlResCol is the record built for the last k, and it is Nothing only
            ' when rowCount was 0.
            xmlResColIx.AppendChild(xmlResCol)
        End If

        If xmlResColIx IsNot Nothing Then '2016.09.26 add
            d = xmlResColIx.OuterXml
        End If

        ' The function returns True whenever it runs to the end; malformed XML or an invalid sheet
        ' index raises an exception instead of returning False.
        getData_rc = True
    End Function

    ''' <summary>
    ''' Builds the cross-tab extract for layout 4. Every cell of the hm=0 data block becomes one r
    ''' record holding its header values and its own value. For any other layout it returns False
    ''' and leaves d untouched.
    ''' </summary>
    Public Function getData_x(ByVal t As String, ByRef d As String) As Boolean Implements IOperator.getData_x
        ' ivasTitleCol holds the hm=2 fields, each a header row fixed by r1 and read at the
        ' current data column. vBsTitleRow holds the hm=1 fields, each a header column fixed by c1
        ' and read at the current data row. Both start with room for 11 fields.
        Dim ivasTitleCol(4, 10) As Object
        Dim vBsTitleRow(4, 10) As Object

        Dim xlRng As Excel.Range

        Dim j As Integer

        Dim k1, k2 As Integer

        Dim aIxTitleRow_combineRows, aIxTitleCol_combineCols As Integer

        Dim newRowIx, newColIx As XmlElement

        Dim xmlErCol As XmlElement

        Dim xmlErColIx As XmlElement

        Dim itmValue As Object

        getData_x = False

        '解析xml
        Call _xmlDocument.LoadXml(t)

        Dim xmlErDc As XmlElement

        xmlErDc = _xmlDocument.DocumentElement

        xmlErColIx = _xmlDocument.CreateElement("t")

        '表内部编号
        xmlErColIx.SetAttribute("i", xmlErDc.GetAttribute("i"))

        Dim xlErDs As XmlNodeList
        Dim xlWs As Excel.Worksheet
        Dim rowCount As Integer
        Dim sheetId As Integer
        Dim layout As Integer
        With xmlErDc
            sheetId = .GetAttribute("sh")
            layout = .GetAttribute("s")
        End With

        If layout = 4 Then
            xlWs = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Microsoft.Office.Interop.Excel.Worksheet)

            ' The XPath selects direct f children whose hm attribute equals 2.
            xlErDs = xmlErDc.SelectNodes("f[./@hm=2]")
            'getData方法获取的是Flag=2的数据， 
            aIxTitleCol_combineCols = xlErDs.Count
            If aIxTitleCol_combineCols > 11 Then
                ReDim ivasTitleCol(4, aIxTitleCol_combineCols - 1)
            End If
            'xlErDs是一行
            For j = 0 To aIxTitleCol_combineCols - 1
                'xmlErCol是一列
                xmlErCol = CType(xlErDs.Item(j), XmlElement)
                '表内部索引
                ivasTitleCol(0, j) = xmlErCol.GetAttribute("i")
                ivasTitleCol(1, j) = xmlErCol.GetAttribute("r1")
                ivasTitleCol(2, j) = xmlErCol.GetAttribute("bt")
                ivasTitleCol(4, j) = xmlErCol.GetAttribute("n")
            Next

            '获取Flag=1的数据
            xlErDs = xmlErDc.SelectNodes("f[./@hm=1]")

            aIxTitleRow_combineRows = xlErDs.Count


            If aIxTitleRow_combineRows > 11 Then
                ReDim vBsTitleRow(4, aIxTitleRow_combineRows - 1)
            End If

            For j = 0 To aIxTitleRow_combineRows - 1

                xmlErCol = CType(xlErDs.Item(j), XmlElement)

                '表内部索引
                vBsTitleRow(0, j) = xmlErCol.GetAttribute("i")
                vBsTitleRow(1, j) = xmlErCol.GetAttribute("c1")
                vBsTitleRow(2, j) = xmlErCol.GetAttribute("bt")
                vBsTitleRow(4, j) = xmlErCol.GetAttribute("n")
            Next

            ' The request must contain an hm=0 field. SelectSingleNode takes the first one, and
            ' its r1 to c2 rectangle defines the data block.
            xmlErCol = CType(xmlErDc.SelectSingleNode("f[./@hm=0]"), XmlElement)


            Dim irIxDr As Integer
            Dim iBtDr As Integer
            Dim ivRwDr As Integer
            Dim ivCIxDr As Integer

            Dim ivRwDrE As Integer
            Dim ivCIxDrE As Integer
            Dim sNmeDr As String

            With xmlErCol
                irIxDr = .GetAttribute("i")
                iBtDr = .GetAttribute("bt")

                ivRwDr = .GetAttribute("r1")
                ivCIxDr = .GetAttribute("c1")

                ivRwDrE = .GetAttribute("r2")
                ivCIxDrE = .GetAttribute("c2")

                sNmeDr = .GetAttribute("n")

            End With

            Dim rwDrCount As Integer
            Dim rwDrTitleColCount As Integer
            ' Example: a block on rows 10 to 12 and columns 3 to 6 gives rwDrCount 3 and
            ' rwDrTitleColCount 4, so rn=12, rn1=3 and rn2=4.
            rwDrCount = ivRwDrE - ivRwDr + 1
            rwDrTitleColCount = ivCIxDrE - ivCIxDr + 1

            xmlErColIx.SetAttribute("rn", rwDrCount * rwDrTitleColCount)

            xmlErColIx.SetAttribute("rn1", rwDrCount)
            xmlErColIx.SetAttribute("rn2", rwDrTitleColCount)


            rowCount = rwDrCount * rwDrTitleColCount
            For k1 = ivRwDr To ivRwDrE
                For k2 = ivCIxDr To ivCIxDrE

                    newColIx = _xmlDocument.CreateElement("r")
                    ' n numbers the cells row by row starting at 1; in that block, cell (11,5)
                    ' gets (11-10)*4 + (5-3) + 1 = 7.
                    newColIx.SetAttribute("n", (k1 - ivRwDr) * rwDrTitleColCount + (k2 - ivCIxDr) + 1)
                    '下面两行用于输出Excel行标，列标
                    newColIx.SetAttribute("x", k1)
                    newColIx.SetAttribute("y", k2)
                    Dim fData As Boolean
                    ' fData means that no content has been seen yet, and any non-empty header or
                    ' data value clears it. Unlike getData_rc, a numeric 0 counts as content here
                    ' because the test only compares strings.
                    fData = True

                    Dim rBlank As Boolean
                    rBlank = True
                    For j = 0 To aIxTitleRow_combineRows - 1
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        '列 取得列标题
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        newRowIx = _xmlDocument.CreateElement("f")
                        Dim tmp As Integer
                        Dim tmp2 As Integer
                        tmp = k1
                        tmp2 = CInt(vBsTitleRow(1, j))
                        ' An hm=1 header is read on the same sheet row as the data cell, in the
                        ' field's own column, through the merge area, so a merged header repeats
                        ' for every cell it spans.
                        xlRng = CType(xlWs.Cells(tmp, tmp2), Excel.Range)
                        itmValue = CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Value2
                        If IsError(itmValue) OrElse TypeOf itmValue Is Integer Then
                            itmValue = ""
                        End If
                        If CStr(itmValue) = ChrW(160) Then
                            itmValue = ""
                        End If
                        If CStr(itmValue) <> "" Then '有一个不为空就认为行不为空
                            fData = False
                        End If
                        With newRowIx
                            .SetAttribute("i", vBsTitleRow(0, j))
                            .SetAttribute("v", itmValue)
                            .SetAttribute("bt", vBsTitleRow(2, j))
                            .SetAttribute("s", "0")
                            .SetAttribute("txt", CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Text)
                        End With

                        newColIx.AppendChild(newRowIx)
                    Next

                    For j = 0 To aIxTitleCol_combineCols - 1
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        '行 取得行标题
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        newRowIx = _xmlDocument.CreateElement("f")
                        Dim tmp As Integer
                        Dim tmp2 As Integer
                        ' An hm=2 header is read in the field's own row, in the same column as the
                        ' data cell.
                        tmp = CInt(ivasTitleCol(1, j))
                        tmp2 = k2
                        xlRng = CType(xlWs.Cells(tmp, tmp2), Excel.Range)
                        itmValue = CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Value2
                        If IsError(itmValue) OrElse TypeOf itmValue Is Integer Then
                            itmValue = ""
                        End If
                        If CStr(itmValue) = ChrW(160) Then
                            itmValue = ""
                        End If
                        If CStr(itmValue) <> "" Then '有一个不为空就认为行不为空
                            fData = False
                        End If
                        With newRowIx
                            .SetAttribute("i", ivasTitleCol(0, j))
                            .SetAttribute("v", itmValue)
                            .SetAttribute("bt", ivasTitleCol(2, j))
                            .SetAttribute("s", "0")
                            .SetAttribute("txt", CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Text)
                        End With

                        newColIx.AppendChild(newRowIx)
                    Next
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '取当前值
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    xlRng = CType(xlWs.Cells(k1, k2), Excel.Range)
                    itmValue = xlRng.Value2
                    If IsError(itmValue) OrElse TypeOf itmValue Is Integer Then
                        itmValue = ""
                    End If
                    If CStr(itmValue) = ChrW(160) Then
                        itmValue = ""
                    End If
                    newRowIx = _xmlDocument.CreateElement("f")
                    With newRowIx
                        ' Each record lists its items in a fixed order: all hm=1 headers, then all
                        ' hm=2 headers, then this data item.
                        .SetAttribute("i", irIxDr)
                        .SetAttribute("v", itmValue)
                        .SetAttribute("bt", iBtDr)
                        .SetAttribute("s", "0")
                        .SetAttribute("txt", CType(xlRng.MergeArea.Cells(1, 1), Excel.Range).Text)
                    End With
                    newColIx.AppendChild(newRowIx)
                    If CStr(itmValue) <> "" Then
                        fData = False
                    End If '有一个不为空就认为行不为空
                    ' A cell whose headers and value are all empty is dropped, so n can have gaps;
                    ' unlike getData_rc, no placeholder record is kept when every cell is dropped.
                    If Not fData Then
                        xmlErColIx.AppendChild(newColIx)
                    End If

                Next
            Next
            If xmlErColIx IsNot Nothing Then '2016.09.26 add
                d = xmlErColIx.OuterXml
            End If

            getData_x = True

        End If

    End Function

    ''' <summary>
    ''' Converts the merge area's size from points to pixels at 96 DPI, where 1 pixel is 0.75 point;
    ''' for example, a row 15 points tall reports 20. CInt rounds to the nearest whole number, with
    ''' halves going to the even number. For a merged cell, the size is that of the whole region.
    ''' </summary>
    Public Sub GetCellSize(sheetId As Integer, r1 As Integer, c1 As Integer, ByRef width As Integer, ByRef height As Integer) Implements prjshared.Io.IOperator.GetCellSize, IOperator.GetCellSize
        Dim xlRg As Excel.Range
        Dim xlWs As Excel.Worksheet

        xlWs = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        xlRg = CType(xlWs.Cells(r1, c1), Excel.Range)

        width = CInt(xlRg.MergeArea.Width / 0.75)
        height = CInt(xlRg.MergeArea.Height / 0.75)
    End Sub

    Public Sub AyncSetActiveWorkbook(filename As String)
        ' This runs on the thread-pool thread started by setActivateWorkBookForOffice365;
        ' activation happens only after a one-second pause, and the Boolean result is discarded.
        System.Threading.Thread.Sleep(1000)
        setActivateWorkBook(filename)
    End Sub

    Public Sub setActivateWorkBookForOffice365(fileName As String)
        ' BeginInvoke queues AyncSetActiveWorkbook to run asynchronously and returns at once, so
        ' the caller does not wait for activation.
        Dim binvoke As PubDelegate.ArgCallback(Of String) = New PubDelegate.ArgCallback(Of String)(AddressOf Me.AyncSetActiveWorkbook)
        binvoke.BeginInvoke(fileName, Nothing, Nothing)
    End Sub

    Public Function setActivateWorkBook(ByVal fileName As String) As Boolean Implements IOperator.setActivateWorkBook
        Dim xlWb As Excel.Workbook
        ' With no workbook open, the method returns False before touching ActiveWorkbook, which
        ' would have nothing to refer to.
        If ExcelHost.ExcelApplication.Workbooks.Count = 0 Then
            Return False
        End If
        Me.ProcInEditMode(True) '不管处于什么模式都要将修改状态取消掉，否则先处于修改模式，切换EXCEL以后返回，不能退出编辑模式
        If ExcelHost.ExcelApplication.ActiveWorkbook.Name = fileName Then Return True
        Try
            ' The lookup uses the workbook's name rather than a full path; Workbooks.Item throws
            ' for an unknown name, and the Catch turns that into False.
            xlWb = ExcelHost.ExcelApplication.Workbooks.Item(fileName)

            If Not xlWb Is Nothing Then

                ' The cast to _Workbook selects the Activate method, because on the Workbook
                ' interface Activate is also the name of an event.
                CType(xlWb, Excel._Workbook).Activate()
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 检测当前操作设定调用InvalidateMenu操作的返回值是否为True
    ''' </summary>
    ''' <returns></returns>
    Public Function InvalidateMenuDoOnce() As Boolean
        ' Returns True only while the host is connected and is not reconnecting in the UI.
        If ExcelHost.IsConnected = False OrElse ExcelHost.IsReconnectInUI Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Works as a latch on _isDisposed: the first call invalidates the ribbon through
    ''' RibbonHost.InvalidateControl and sets the flag, and later calls return False until
    ''' EndMenuDoOnce clears it.
    ''' </summary>
    Private Function BeginMenuDoOnce() As Boolean
        If Me.InvalidateMenuDoOnce = False Then Return False
        If _isDisposed Then
            Return False
        End If
        RibbonHost.InvalidateControl("")
        _isDisposed = True
        Return True
    End Function
    Private Sub EndMenuDoOnce()
        If _isDisposed = False Then Return
        _isDisposed = False
    End Sub
    Public Function GetPageBreaks(sheetId As Integer) As String Implements prjshared.Io.IOperator.GetPageBreaks, IOperator.GetPageBreaks
        Dim hBreak As Excel.HPageBreak
        Dim sheet As Excel.Worksheet, str As String = ""
        ' Returns an empty string when no workbook is open or when sheetId is larger than the
        ' number of sheets.
        If ExcelHost.ExcelApplication.Workbooks.Count = 0 OrElse sheetId > ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count Then
            Return ""
        End If
        sheet = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId), Excel.Worksheet)
        ' Each horizontal page break adds the row number of its Location cell to str through
        ' PubFunc.AppItemToList, using a comma as the separator.
        For Each hBreak In sheet.HPageBreaks
            PubFunc.AppItemToList(CStr(hBreak.Location.Row), str, ",", False)
        Next
        Return str
    End Function
    Public Sub MakeFormControlEventMethod(Optional name As String = "FormControlEvent", Optional code As String = "") Implements prjshared.Io.IOperator.MakeFormControlEventMethod
        Dim components As Microsoft.Vbe.Interop.VBComponents
        Dim vbComponent As Microsoft.Vbe.Interop.VBComponent
        Dim strBuilder As System.Text.StringBuilder
        Try
            Try
                ' Reading VBProject throws when VBA project access is unavailable; this inner
                ' Catch returns without an alert, while later failures go to the outer Catch.
                components = CType(ExcelHost.ExcelApplication.ActiveWorkbook.VBProject, Microsoft.Vbe.Interop.VBProject).VBComponents
            Catch ex As Exception
                Return '2015.12.30 B+不支持VBA
            End Try


            If components IsNot Nothing Then
                Dim idx As Integer
                ' VBComponents is 1-based. An existing standard module with the same name means
                ' the macro is already installed, so nothing is added; a class or form module with
                ' that name does not stop the install.
                For idx = 1 To components.Count
                    If components.Item(idx).Type = Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule AndAlso components.Item(idx).Name = name Then
                        Return
                    End If
                Next
            End If
            strBuilder = New System.Text.StringBuilder()
            If String.IsNullOrEmpty(code) Then
                ' The default macro takes the module's name and passes the sheet id and shape name
                ' to the add-in's FormControlEvent through Application.COMAddIns, then releases
                ' the reference.
                strBuilder.Append("Sub " & name & "(ByVal sheetId As Integer, ByVal shapeName As String)" & vbCrLf)
                strBuilder.Append("    Dim oAdd As Object" & vbCrLf)
                strBuilder.Append("    Set oAdd = Application.COMAddIns(""ESClient10.EsExcelAddIn"").Object" & vbCrLf)
                strBuilder.Append("    oAdd.FormControlEvent sheetId, shapeName" & vbCrLf)
                strBuilder.Append("    Set oAdd = Nothing" & vbCrLf)
                strBuilder.Append("end Sub" & vbCrLf)

            Else
                ' A code string supplied by the caller is inserted unchanged, so it must be
                ' complete VBA source.
                strBuilder.Append(code)
            End If
            ' The new standard module is added and renamed before its code is inserted; an error
            ' in any of these steps reaches the outer Catch.
            vbComponent = CType(ExcelHost.ExcelApplication.ActiveWorkbook.VBProject, Microsoft.Vbe.Interop.VBProject).VBComponents.Add(Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_StdModule)
            vbComponent.Name = name
            vbComponent.CodeModule.AddFromString(strBuilder.ToString())
        Catch ex As Exception
            ' Any failure while adding the module shows an alert asking the user to enable trust
            ' access to the VBA project object model, with the exception message appended.
            ExcelHost.Alert(ResourceExternal.LoadResString("40722", "请确认选项""信任对VBA工程对象模型的访问""已勾选。") & " " & ex.Message, "MakeFormControlEventMethod")
        End Try
    End Sub
    ''' <summary>
    ''' Maps the CheckBox and OptionButton form-control kinds to Excel's matching XlFormControl
    ''' values.
    ''' </summary>
    Private Function ToXlFormControl(formControlType As CESEnum_StdFormControlType) As Excel.XlFormControl
        Select Case formControlType
            Case CESEnum_StdFormControlType.CheckBox
                Return Excel.XlFormControl.xlCheckBox
            Case CESEnum_StdFormControlType.OptionButton
                Return Excel.XlFormControl.xlOptionButton
        End Select
    End Function
End Class
