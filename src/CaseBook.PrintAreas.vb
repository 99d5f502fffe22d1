Imports System.Xml
Imports CLDBCommon

Partial Friend Class CaseBook
    Inherits SheetExporterBase
#Region "printArea"
    ''' <summary>
    ''' Copies each sheet's print-area setting from SheetElement into target's RT/Sheet nodes as a
    ''' Prop named PropNames(9). A sheetIndex of -1 processes every sheet. Any other value handles
    ''' only that sheet and returns once it is done.
    ''' </summary>
    Private Sub ApplyPrintAreas(ByRef target As XmlElement, Optional ByVal sheetIndex As Integer = -1)
        ' Without sheet settings there is nothing to copy, and target is left as it is.
        If SheetElement Is Nothing Then Return
        Dim col1 As Integer, col2 As Integer, row1 As Integer, row2 As Integer,
            sheet As Integer,
            old As XmlElement,
            oldOne As XmlElement,
            area As String,
            oldAreas() As String,
            No As XmlElement,
            addr As String
        For Each No In SheetElement.ChildNodes
            ' The i attribute ties a settings node to the RT/Sheet node whose sh attribute has the
            ' same value.
            sheet = CType(No.GetAttribute("i"), Integer)
            If sheetIndex <> -1 AndAlso sheetIndex <> sheet Then Continue For
            ' The area text is the v attribute of the first PropNames(9) element under the sheet
            ' node. It may list several areas separated by commas.
            area = No.GetElementsByTagName(PrinterFormHelpers.PropNames(9)).Item(0).Attributes.GetNamedItem("v").Value
            old = CType(target.SelectSingleNode("RT/Sheet[@sh='" & No.GetAttribute("i") & "']"), XmlElement)
            oldOne = CType(old.SelectSingleNode("Prop[@PropName='" & PrinterFormHelpers.PropNames(9) & "']"), XmlElement)
            ' A non-empty area creates or updates the Prop. An empty area removes any Prop already
            ' there, at 61.
            If area <> "" Then
                If oldOne Is Nothing Then
                    oldOne = CType(Document.CreateElement("Prop"), XmlElement)
                    old.AppendChild(oldOne)
                    oldOne.SetAttribute("PropName", PrinterFormHelpers.PropNames(9))
                End If
                With oldOne
                    ' PropValue1 keeps the raw text, and the numeric bounds are stored beside it.
                    .SetAttribute("PropValue1", area)
                    oldAreas = area.Split(","c)
                    If oldAreas.Length = 1 Then
                        ' A single area must parse. If it does not, the Prop is removed and an
                        ' error is raised, so this sheet is not left with area text but no bounds.
                        If CellAddress.TryParseRange(area, row1, col1, row2, col2, "") Then
                            .SetAttribute("r1", row1)
                            .SetAttribute("c1", col1)
                            .SetAttribute("r2", row2)
                            .SetAttribute("c2", col2)
                        Else
                            old.RemoveChild(oldOne)
                            Err.Raise(-1, , ErrorControl.GetErrMsg(Localizer.LoadText("R28628", "不识别的打印区域 @ "), area))
                        End If
                    Else
                        ' With several areas, r1 to c2 hold only the first area, and PropValue2
                        ' lists every area as row1,col1,row2,col2 joined by semicolons. If the
                        ' areas parse to 1,1,2,2 and 4,4,5,5, PropValue2 is "1,1,2,2;4,4,5,5".
                        addr = ""
                        For i As Integer = 0 To oldAreas.Length - 1
                            area = oldAreas(i)
                            CellAddress.TryParseRange(area, row1, col1, row2, col2, "")
                            If i = 0 Then
                                .SetAttribute("r1", row1)
                                .SetAttribute("c1", col1)
                                .SetAttribute("r2", row2)
                                .SetAttribute("c2", col2)
                            End If
                            PubFunc.AppItemToList(row1 & "," & col1 & "," & row2 & "," & col2, addr, ";", False)
                        Next
                        .SetAttribute("PropValue2", addr)
                    End If
                End With

            ElseIf oldOne IsNot Nothing Then
                old.RemoveChild(oldOne)
            End If
            ' When one sheet was requested, the loop ends after that sheet, so later settings
            ' nodes are not read.
            If sheetIndex = CDbl(No.GetAttribute("i")) Then
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes from xml each sheet that is not to be output. With sheetIndex above -1 that is every
    ''' other sheet, and in all cases it includes each sheet marked hide=1. Matching nodes go from
    ''' ts/t, WebContent/bk/sh and WebContent/cs/cssh.
    ''' </summary>
    Private Sub RemoveHiddenSheets(ByRef xml As XmlElement, sheetIndex As Integer)
        Dim nodes As XmlNodeList,
            node As XmlElement, sheetList As String = "", filter As String
        '除参数sheet外，都删除
        If sheetIndex > -1 Then
            ' Gathers the indexes of all sheets except the requested one into a comma list.
            nodes = xml.SelectNodes("WebContent/bk/sh[@i!=" & sheetIndex & "]")
            If nodes.Count > 0 Then
                For Each node In nodes
                    PubFunc.AppItemToList(node.GetAttribute("i"), sheetList, ",", False)
                Next
            End If
        End If
        '全删，含隐藏的表
        nodes = xml.SelectNodes("WebContent/bk/sh[@hide=1]")
        If nodes.Count > 0 Then
            For Each node In nodes
                PubFunc.AppItemToList(node.GetAttribute("i"), sheetList, ",", False)
            Next
        End If
        If sheetList <> "" Then
            ' The list is wrapped in commas and tested against the node's index wrapped the same
            ' way. For sheetList "1,11" the test string is ",1,11,": sh=1 matches through ",1,"
            ' and sh=2 does not, so 1 never matches inside 11.
            filter = "[contains('," & sheetList & ",',concat(',',@sh,','))]"
            ' Entries under ts/t carry the sheet index in sh, while sheet and style nodes carry it
            ' in i, so a second filter is built at 93.
            nodes = xml.SelectNodes("ts/t" & filter)
            For Each node In nodes
                node.ParentNode.RemoveChild(node)
            Next
            filter = "[contains('," & sheetList & ",',concat(',',@i,','))]"
            nodes = xml.SelectNodes("WebContent/bk/sh" & filter)
            For Each node In nodes
                node.ParentNode.RemoveChild(node)
            Next
            ' The style nodes use the same i-based filter as the sheet nodes.
            nodes = xml.SelectNodes("WebContent/cs/cssh" & filter)
            For Each node In nodes
                node.ParentNode.RemoveChild(node)
            Next
        End If
    End Sub
#End Region

#Region "case"
    '将table的记录拼装成一条记录，相当于列转行的过程，用于第三方调用的接口中
    Private Function BuildTableXml(ByRef xml As String, ByRef sheets As XmlNodeList) As Boolean
        ' Converts each sheet node into record XML by the operator call that matches its table
        ' style, and gathers the results under a new d element. xml is assigned only after every
        ' sheet succeeds.
        On Error GoTo err
        Dim ok As Boolean,
            style As CESEnum_TabStyle,
            sheet As Integer,
            element As XmlElement = Nothing,
            root As XmlElement,
            tmpStrContent As String = String.Empty
        ' An empty sheets list returns True at once and leaves xml untouched. After that the
        ' result is reset to False, so any early exit reports failure.
        BuildTableXml = True
        If sheets.Count = 0 Then Exit Function
        BuildTableXml = False
        root = Document.CreateElement("d")
        For Each No As XmlElement In sheets
            sheet = CType(No.GetAttribute("i"), Integer)
            style = CType(No.GetAttribute("s"), CESEnum_TabStyle)
            tmpStrContent = String.Empty
            element = Nothing
            Select Case style
                Case CESEnum_TabStyle.simple
                    ok = [Operator].getData_1(No.OuterXml, tmpStrContent)
                Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                    ok = [Operator].getData_rc(No.OuterXml, tmpStrContent)
                Case CESEnum_TabStyle.cross
                    ok = [Operator].getData_x(No.OuterXml, tmpStrContent)
            End Select
            ' A failed conversion jumps to exit1 with the result still False and xml unchanged.
            If ok = False Then GoTo exit1
            If Not String.IsNullOrEmpty(tmpStrContent) Then
                ' Each sheet's output is loaded into Document, and its root element is then
                ' appended under root. Empty output adds nothing for that sheet.
                Document.LoadXml(tmpStrContent)
                element = Document.DocumentElement
            End If
            If element IsNot Nothing Then
                root.AppendChild(element)
            End If
        Next
        xml = root.OuterXml
        BuildTableXml = True
exit1:
        element = Nothing
        root = Nothing
        Exit Function
err:
        ' Errors are shown to the user, and the function returns False through exit1.
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "", True, False)
        Resume exit1
    End Function
    ''' <summary>
    ''' Stores the print sequence and user for this case through a new repository connection. A
    ''' False from setPrintTime is raised into the Catch and shown, so callers never receive an
    ''' exception.
    ''' </summary>
    Friend Sub SavePrintTime()
        Try
            Dim repo = New cRepCaseRepo
            repo.Connect(SharedState.ConnectionState, "", "")
            If Not repo.setPrintTime(_caseKey, PrintSeq, PrintUser) Then
                Err.Raise(repo.ErrNumber, , repo.ErrDescription)
            End If
            repo = Nothing
        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, Err.Description, "", True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the repository's CheckPrintTimes result for this case's path, key and print
    ''' sequence. Any exception is shown and gives False.
    ''' </summary>
    Friend Function ValidatePrintTimes() As Boolean
        Try
            Dim repo = New cRepCaseRepo
            repo.Connect(SharedState.ConnectionState, "", "")
            Return repo.CheckPrintTimes(Path, _caseKey, PrintSeq)
        Catch ex As Exception
            ErrorControl.EchoError(AppInstance.ExcelAppHwnd, -1, ex.Message, "", True, False)
            Return False
        End Try
    End Function
    '获取当前第一个图片在数据库中记录的fileno，现用于复制图片
    Friend Function ResolvePictureNo(source As PictureSource) As String
        ' Without an active field there is no rtfId to look up, so the result is an empty string.
        If _activeField Is Nothing Then Return ""
        Dim params As New cESParams,
            sheetId As Integer, row As Integer
        On Error GoTo err
        sheetId = [Operator].activeSheetId
        row = [Operator].activeRow
        Dim col As Integer = [Operator].activeColumn
        ' A row is matched by the case key, the active field's id, and the active cell's row and
        ' column.
        Dim sql As String = "select no,path,fromNo from case_pic where kk=? and rtfId=? and r = ? and c = ?"
        params.SetText(0, "kk", _caseKey, False, False, Nothing)
        params.SetInt(1, "rtfId", _activeField.fldId, False, Nothing)
        params.SetInt(2, "r", row, False, Nothing)
        params.SetInt(3, "c", col, False, Nothing)
        Dim Reader As IESRecordset,
            no As String, path As String
        Reader = Dba.ExecQuery(sql, params, Nothing)
        Using Reader
            With Reader
                If Not .eof Then
                    path = CType(.fields(1), String)
                    ' A stored path is returned as it is. An empty path means the picture is
                    ' fetched to a local file: from the fromNo record when one is set (mode 1),
                    ' otherwise from this row's own no (mode 0).
                    If path = "" Then
                        If .fields("fromNo", "") <> "" Then
                            path = source.SrcPicToLocal(_caseKey, .fields("fromNo", ""), 1)
                            ' SrcPicToLocal reports failure through ErrNumber. Raising it sends
                            ' control to err.
                            If source.ErrNumber <> 0 Then
                                Err.Raise(source.ErrNumber, , source.ErrDescription)
                            End If
                        Else
                            no = .fields(0)
                            path = source.SrcPicToLocal(_caseKey, no, 0)
                            If source.ErrNumber <> 0 Then
                                Err.Raise(source.ErrNumber, , source.ErrDescription)
                            End If
                        End If
                    End If
                Else
                    path = ""
                End If
            End With
        End Using
        ' The result is a file path, and no matching row gives an empty string.
        ResolvePictureNo = path
exit1:
        On Error Resume Next
        Exit Function
err:
        ' On error the message is shown and the function exits without assigning a result, so
        ' callers get Nothing.
        ErrorControl.EchoError(Err.Number, Err.Description, "getPicNo", True, 0)
        Resume exit1
    End Function
    ''' <summary>
    ''' Replaces the HANDLE attribute of each child node with a handle to a copy of that shape's
    ''' picture, taken through the clipboard. OLE control objects give an enhanced-metafile copy and
    ''' pictures give a bitmap copy. Other shape types, or a clipboard lacking the expected format,
    ''' give 0.
    ''' </summary>
    Private Sub ConvertShapeHandles(ByRef xml As String)
        If Len(xml) = 0 Then Return
        Dim counter As Integer,
            handle As Integer,
            handleText As String,
            node As XmlElement,
            shape As Object,
            doc As New XmlDocument
        shape = Nothing
        doc.LoadXml(xml)
        counter = 0
        For Each node In doc.DocumentElement.ChildNodes
            handle = 0
            handleText = node.GetAttribute("HANDLE")
            shape = [Operator].GetShapeObject(handleText)
            ' If any handle no longer resolves to a shape, the method returns before writing doc
            ' back. xml then keeps its original handles for every node, including nodes already
            ' processed.
            If shape Is Nothing Then Return
            With shape
                If .Type = CESShapeType.CESOLEControlObject Then
                    .CopyPicture(2, -4147)
                    ' The handle returned by GetClipboardData stays owned by the clipboard, so it
                    ' is copied, and the copy is what gets stored.
                    If IsClipboardFormatAvailable(14) Then
                        OpenClipboard(0)
                        handle = GetClipboardData(14)
                        CloseClipboard()
                        handle = CopyEnhMetaFileA(handle, Nothing)
                    Else
                        handle = 0
                    End If
                Else
                    If .type = CESShapeType.CESPicture Then
                        .CopyPicture(1, 2)
                        If IsClipboardFormatAvailable(2) Then
                            OpenClipboard(0)
                            handle = GetClipboardData(2)
                            CloseClipboard()
                            handle = CopyImage(handle, 0, 0, 0, 4)
                        Else
                            handle = 0
                        End If
                    End If
                End If
            End With
            ' Every visited node is rewritten, and 0 marks a shape whose image could not be taken.
            node.SetAttribute("HANDLE", handle)
        Next
        xml = doc.OuterXml
    End Sub
    '将调用者传递的数据同步到本地表中，调用者传递的xml中存放表名TabName 字段名value。
    '调用者需要注意有不能提供哪些字段的数据，需和ESL/ESF的数据规范一致（调用者可以和ESL/ESF的开发者沟通）
    Friend Sub SaveTables(data As XmlElement)
        ' Writes caller-supplied values into this case's local tables. data holds table elements
        ' named by TabName, each with a fields element. Simple tables get one update of the case
        ' row, row and column tables one insert per row, and cross tables one insert per cell. All
        ' writes share one transaction.
        If data Is Nothing Then Return
        If Not data.HasChildNodes Then Return
        Dim inTrans As Boolean,
            found As Boolean,
            isRow As Boolean,
            rows() As Object, index As Integer, maxCount As Integer, colCount As Integer, rowCount As Integer, fieldCount As Integer,
            ht As Hashtable,
            xt As XlTable,
            tab As XmlElement,
            fields As XmlElement,
            field As XmlElement,
            col As XmlElement,
            vals() As Object,
            sql As String = "", tmp As String,
            xf As XlField,
            p1 As String, p2 As String
        ' A transaction is opened here only if none is active, and only that one is committed or
        ' rolled back here.
        inTrans = Dba.inTrans
        If Not inTrans Then Dba.BeginTrans()
        Try
            ' Tables are handled in _tables order, which decides which _1 or _2 table has set the
            ' counts before a cross table is reached.
            For Each xt In _tables
                ht = New Hashtable
                maxCount = 0
                fieldCount = xt.FieldNum
                tmp = xt.LocalName
                ' Tables that are absent from data, or that have no fields, are left untouched.
                tab = CType(data.SelectSingleNode("table[@name ='" & xt.TabName & "']"), XmlElement)
                If tab Is Nothing Then Continue For
                If Not tab.HasChildNodes Then Continue For
                fields = CType(tab.SelectSingleNode("fields"), XmlElement)
                If fields Is Nothing Then Continue For
                If Not fields.HasChildNodes Then Continue For
                Select Case xt.Style
                    Case CESEnum_TabStyle.simple
                        For Each field In fields.ChildNodes
                            ' Simple tables map each field name to one value. A repeated name
                            ' makes Hashtable.Add throw, which ends in the rollback in Catch.
                            ht.Add(field.GetAttribute("name"),
                                   field.GetAttribute("value"))
                        Next
                    Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol, CESEnum_TabStyle.cross
                        For Each col In fields.ChildNodes
                            ' For tables whose local name contains an underscore, columns that are
                            ' not fields of the table are skipped.
                            If tmp.IndexOf("_") > -1 Then
                                found = False
                                For i As Integer = 1 To xt.FieldNum
                                    xf = xt.Item(i)
                                    If col.GetAttribute("name") = xf.FldName Then
                                        found = True
                                        Exit For
                                    End If
                                    xf = Nothing
                                Next
                                If Not found Then Continue For
                            End If
                            ReDim vals(col.ChildNodes.Count - 1)
                            index = 0
                            ' maxCount tracks the longest column, and that sets how many rows are
                            ' inserted.
                            maxCount = CInt(ReportHelpers.MaxOf(maxCount, col.ChildNodes.Count))
                            For Each field In col
                                vals(index) = field.GetAttribute("value")
                                index = index + 1
                            Next
                            ht.Add(col.GetAttribute("name"), vals)
                        Next
                        ' rowCount and colCount are not reset between tables. A table whose local
                        ' name contains _1 sets rowCount, one containing _2 sets colCount, and a
                        ' later cross table uses both.
                        If tmp.IndexOf("_1") > -1 Then
                            rowCount = maxCount
                        ElseIf tmp.IndexOf("_2") > -1 Then
                            colCount = maxCount
                        End If
                        If xt.Style = CESEnum_TabStyle.cross Then
                            ' A cross table gets one slot per cell, rowCount times colCount.
                            ReDim rows(rowCount * colCount - 1)
                        Else
                            ReDim rows(maxCount - 1)
                        End If
                End Select
                p1 = ""
                p2 = ""
                sql = ""
                For i As Integer = 1 To fieldCount
                    xf = xt(i)
                    If Not ht.ContainsKey(xf.FldName) Then Continue For
                    Select Case xt.Style
                        Case CESEnum_TabStyle.simple
                            ' Single quotes in values are doubled, and each field becomes a
                            ' column='value' item of the SET list.
                            PubFunc.AppItemToList(xf.LocalName & "='" & Replace(CStr(ht(xf.FldName)), "'", "''") & "'", p2, ",", True)
                        Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                            PubFunc.AppItemToList(xf.LocalName, p1, ",", False)
                            vals = ht(xf.FldName)
                            ' rows(j) collects row j's values in field order. A shorter column is
                            ' padded with '', so with maxCount 3 and two values the third row gets
                            ' ''.
                            For j As Integer = 0 To maxCount - 1
                                If j > UBound(vals) Then
                                    PubFunc.AppItemToList("''", rows(j), ",", True)
                                Else
                                    PubFunc.AppItemToList("'" & Replace(CStr(vals(j)), "'", "''") & "'", rows(j), ",", True)
                                End If
                            Next
                        Case CESEnum_TabStyle.cross
                            PubFunc.AppItemToList(xf.LocalName, p1, ",", False)
                            vals = ht(xf.FldName)
                            For j As Integer = 0 To rowCount * colCount - 1
                                If j > UBound(vals) Then
                                    PubFunc.AppItemToList("''", rows(j), ",", True)
                                Else
                                    PubFunc.AppItemToList("'" & Replace(CStr(vals(j)), "'", "''") & "'", rows(j), ",", True)
                                End If
                            Next
                    End Select
                    xf = Nothing
                Next

                Select Case xt.Style
                    Case CESEnum_TabStyle.simple
                        If Len(p2) > 0 Then
                            sql = "update @t set @f where kk='@kk'"
                            sql = Replace(sql, "@t", tmp)
                            sql = Replace(sql, "@f", p2)
                            sql = Replace(sql, "@kk", _caseKey)
                            Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                        End If
                    Case CESEnum_TabStyle.byRow, CESEnum_TabStyle.byCol
                        If Len(p1) > 0 Then
                            ' The inserted numbering column is rn for byRow tables and for local
                            ' names ending in _2. Other byCol tables number by cn.
                            If xt.Style = CESEnum_TabStyle.byRow Then
                                isRow = True
                            ElseIf tmp.EndsWith("_2") Then
                                isRow = True
                            Else
                                isRow = False
                            End If
                            For i As Integer = 0 To rows.Length - 1
                                ' kk and the numbering column are added to the column list so they
                                ' line up with the case key and count expression placed after the
                                ' values.
                                PubFunc.AppItemToList("kk", p1, ",", False)
                                PubFunc.AppItemToList(IIf(isRow, "rn", "cn"), p1, ",", False)
                                ' The new number is the count of this case's existing rows plus
                                ' one, read from the same table, so each insert in turn gets the
                                ' next number.
                                sql = "insert into @t (@f) select @val,'@kk',@maxrncn from @t where kk='@kk'"
                                sql = Replace(sql, "@t", tmp)
                                sql = Replace(sql, "@f", p1)
                                sql = Replace(sql, "@kk", _caseKey)
                                sql = Replace(sql, "@val", CStr(rows(i)))
                                sql = Replace(sql, "@maxrncn", CStr(IIf(isRow, "count(rn) + 1", "count(cn) + 1")))
                                Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                            Next
                        End If
                    Case CESEnum_TabStyle.cross
                        If Len(p1) > 0 Then
                            For i As Integer = 0 To rows.Length - 1
                                PubFunc.AppItemToList("kk,rn,cn", p1, ",", False)
                                sql = "insert into @t (@f) values (@val,'@kk',@rn,@cn)"
                                sql = Replace(sql, "@t", tmp)
                                sql = Replace(sql, "@f", p1)
                                sql = Replace(sql, "@kk", _caseKey)
                                sql = Replace(sql, "@val", CStr(rows(i)))
                                ' Cells are placed in row-major order. With colCount 3, i = 4
                                ' gives rn 2 and cn 2.
                                sql = Replace(sql, "@rn", CStr(i \ colCount + 1))
                                sql = Replace(sql, "@cn", CStr((i Mod colCount) + 1))
                                Dba.ExecSql(sql, Nothing, Nothing, False, Nothing)
                            Next
                        End If
                End Select
            Next
            If Not inTrans AndAlso Dba.inTrans Then
                Dba.CommitTrans()
            End If
        Catch ex As Exception
            If Not inTrans AndAlso Dba.inTrans Then
                Dba.RollbackTrans()
            End If
            ' The original exception is replaced by a new one that carries only its message.
            Throw New Exception(ex.Message)
        End Try
    End Sub
#End Region
End Class
