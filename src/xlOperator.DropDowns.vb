' Applies data-validation rules to a block of cells and keeps a hidden "_ESList" sheet whose
' columns store dropdown lists, each exposed as a workbook name. It also splits the current
' selection into row or column bands within a given span, and reads cell values back as an XML
' reply. dd_create needs the list sheet from GetOrCreateListSheet before LoadNameColumns can
' resolve names against it. The caller holds the name-to-column dictionary and the highest used
' column across calls. Any workbook protection lifted to add the list sheet is restored in a
' Finally block.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator

    ''' <summary>
    ''' 设置规则
    ''' </summary>
    ''' <param name="bt">类型 1-开关、2-文本长度、3-时间</param>
    ''' <param name="iLen">长度</param>
    Public Sub SetRngValid(sheetId As Integer, ByVal r1 As Integer, ByVal r2 As Integer, ByVal c1 As Integer, ByVal c2 As Integer, ByVal bt As Integer, ByVal iLen As Integer, ByRef referenceStyleChanged As Boolean) Implements IOperator.SetRngValid
        ' Worksheets(Integer) picks a sheet by its position in whichever workbook is active when
        ' the call is made.
        Dim ws As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
        Dim rng As Excel.Range = ws.Range(ws.Cells(r1, c1), ws.Cells(r2, c2))
        ' A range that already has validation or contains formulas is left exactly as it is, and
        ' the Sub returns without changing anything.
        If Me.HasDataValidation(rng) Then
            Exit Sub
        End If
        If HasFormulaInRange(rng) Then
            Exit Sub
        End If
        ' The top-left cell's input prompt is read before the old rule is deleted so it can be put
        ' back on the new rule. If reading throws, the defaults stay: an empty title and message,
        ' with ShowInput True.
        Dim oldBInputTitle As String = String.Empty       '输入信息标题
        Dim oldSInputMessage As String = String.Empty    '输入信息
        Dim oldBShowInput As Boolean = True '是否显示输入信息
        Try
            With CType(rng.Cells(1, 1), Excel.Range).Validation
                oldBInputTitle = .InputTitle
                oldSInputMessage = .InputMessage
                oldBShowInput = .ShowInput
            End With
        Catch ex As Exception
        End Try
        Try
            ' Excel refuses Validation.Add on a range that already carries a rule, so any rule is
            ' removed first, and a failure here is ignored.
            rng.Validation.Delete()
        Catch ex As Exception
        End Try
        If bt = 1 Then  '开关
            ' RC is an R1C1 relative reference meaning the cell itself, so this text is correct as
            ' it stands only in R1C1 mode, which is the Else branch. The rule accepts a blank cell
            ' or a number.
            Dim vf As String = "=OR(RC="""",ISNUMBER(RC))"
            ' In A1 mode the text RC would not mean the current cell, so the formula is rebuilt
            ' from real addresses.
            If ExcelHost.ExcelApplication.ReferenceStyle = Excel.XlReferenceStyle.xlA1 Then
                Try
                    If IsSingleCell(rng) Then
                        ' The absolute address names the cell itself, so the formula tests the cell
                        ' it sits on whichever cell is active. For example, $B$3.
                        Dim tAddr As String = rng.Address(, , Excel.XlReferenceStyle.xlA1)
                        vf = "=OR(" & tAddr & "="""",ISNUMBER(" & tAddr & "))"
                        rng.Validation.Add(Excel.XlDVType.xlValidateCustom, CESDVAlertStyle.CESValidAlertStop, , vf) '自定义设置
                    Else
                        ' Each cell gets a formula naming itself, so B3 gets
                        ' =OR($B$3="",ISNUMBER($B$3)). One absolute formula applied to the whole
                        ' block would test only the cell it names.
                        For Each iR As Excel.Range In rng
                            Dim tAddr As String = iR.Address(, , Excel.XlReferenceStyle.xlA1)
                            vf = "=OR(" & tAddr & "="""",ISNUMBER(" & tAddr & "))"
                            iR.Validation.Add(Excel.XlDVType.xlValidateCustom, CESDVAlertStyle.CESValidAlertStop, , vf) '自定义设置
                        Next
                    End If
                Catch ex As Exception
                End Try
            Else
                Try
                    rng.Validation.Add(Excel.XlDVType.xlValidateCustom, CESDVAlertStyle.CESValidAlertStop, , vf) '自定义设置
                Catch ex As Exception
                End Try
            End If
            ' The shared settings are applied once to the whole range after Add. They restore the
            ' captured title, message and ShowInput, and take the error text from resources. Each
            ' failure is swallowed, so some settings may apply while others do not.
            Try
                With rng.Validation
                    .IgnoreBlank = True
                    .InCellDropdown = True
                    .ErrorTitle = ResourceExternal.LoadResString("R14")
                    .InputMessage = oldSInputMessage
                    .IMEMode = Excel.XlIMEMode.xlIMEModeNoControl
                    .ShowInput = oldBShowInput
                    .ShowError = True
                    .ErrorMessage = ResourceExternal.LoadResString("R40709")
                    .InputTitle = oldBInputTitle
                End With
            Catch ex As Exception
            End Try
        ElseIf bt = 3 Then '时间
            Try
                ' The only condition is that the time is at least 0:0, so any valid time value
                ' passes. The dropdown is turned off because there is no list.
                rng.Validation.Add(Excel.XlDVType.xlValidateTime, CESDVAlertStyle.CESValidAlertStop, CESFormatConditionOperator.CESGreaterEqual, "0:0")
            Catch ex As Exception
            End Try
            Try
                With rng.Validation
                    .IgnoreBlank = True
                    .InCellDropdown = False
                    .ErrorTitle = ResourceExternal.LoadResString("R14")
                    .InputMessage = oldSInputMessage
                    .IMEMode = Excel.XlIMEMode.xlIMEModeNoControl
                    .ShowInput = oldBShowInput
                    .ShowError = True
                    .ErrorMessage = ResourceExternal.LoadResString("R40710")
                    .InputTitle = oldBInputTitle
                End With
            Catch ex As Exception
            End Try
        ElseIf bt = 2 Then '文本长度
            ' When iLen is zero or negative nothing is added, which leaves the range with no
            ' validation at all because the old rule was already deleted.
            If iLen > 0 Then
                Try
                    rng.Validation.Add(Excel.XlDVType.xlValidateTextLength, CESDVAlertStyle.CESValidAlertStop, CESFormatConditionOperator.CESLessEqual, iLen)
                Catch ex As Exception
                End Try
                Try
                    With rng.Validation
                        .IgnoreBlank = True
                        .InCellDropdown = True
                        .ErrorTitle = ResourceExternal.LoadResString("R14")
                        .InputMessage = oldSInputMessage
                        .IMEMode = Excel.XlIMEMode.xlIMEModeNoControl
                        .ShowInput = oldBShowInput
                        .ShowError = True
                        ' The resource text marks its placeholder with "@". That is turned into
                        ' {0} so String.Format can insert iLen, for example a limit of 20.
                        .ErrorMessage = String.Format(Replace(ResourceExternal.LoadResString("R40711"), "@", "{0}"), iLen)
                        .InputTitle = oldBInputTitle
                    End With
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    '为避免弹出多次密码输入对话框，临时取消工作薄保护
    Private Function UnprotectActiveWorkbook() As Boolean
        ' Returns True only when it actually removed protection, which tells the caller it must
        ' later call ProtectActiveWorkbook. It returns False when checkProtectBook fails or
        ' reports that the workbook is not protected.
        Dim bRet As Boolean
        Dim b_wkProtect As Boolean
        Dim bookName As String = ""
        bRet = False
        If Not checkProtectBook(bookName, b_wkProtect) Then
            Return False
        End If
        If Not b_wkProtect Then
            Return False
        End If
        Dim wk = ExcelHost.ExcelApplication.ActiveWorkbook
        If wk Is Nothing Then Return False
        ' The stored password is passed so Excel does not prompt for it.
        wk.Unprotect(_protectPassword)
        bRet = True
        Return bRet
    End Function

    '为避免弹出多次密码输入对话框，临时取消工作薄保护的，现恢复保护
    Private Sub ProtectActiveWorkbook()
        Dim wk = ExcelHost.ExcelApplication.ActiveWorkbook
        If wk Is Nothing Then Exit Sub
        ' The second argument of Workbook.Protect is Structure, so structure protection is applied
        ' again.
        wk.Protect(_protectPassword, True)
    End Sub

    ''' <summary>
    ''' The list sheet is looked up by name, and a failed lookup is treated the same as a missing
    ''' sheet. When missing, it is created after the last sheet, hidden, and the previously active
    ''' sheet is selected again. On failure eMsg receives the message and Nothing is returned. The
    ''' ByRef sheet argument is set only when a sheet is returned.
    ''' </summary>
    Private Function GetOrCreateListSheet(ByRef sheet As Integer, ByRef eMsg As String) As Microsoft.Office.Interop.Excel.Worksheet
        Dim r As Excel.Worksheet = Nothing
        Try
            r = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets("_ESList"), Excel.Worksheet)
        Catch ex As Exception
        End Try
        '尝试获取序列列表工作表，如果没有则创建
        If r Is Nothing Then
            '创建序列 表
            '序列表放在最后的位置，作为存放临时序列的区域
            Dim mSh As Integer = CType(ExcelHost.ExcelApplication.ActiveWorkbook.ActiveSheet, Excel.Worksheet).Index
            Dim b_PMChange As Boolean = False
            Dim b_WBProtected As Boolean = False
            Try
                b_PMChange = EnableEvent(False)
                If ExcelHost.bEnableUnlockWK Then
                    b_WBProtected = UnprotectActiveWorkbook()
                End If
                ' Passing only the After argument, set to the last sheet, places the new sheet at
                ' the end.
                r = TryCast(ExcelHost.ExcelApplication.Worksheets.Add(, ExcelHost.ExcelApplication.Worksheets(ExcelHost.ExcelApplication.Worksheets.Count)), Excel.Worksheet)
                With r
                    .Name = "_ESList"
                    .Visible = Excel.XlSheetVisibility.xlSheetHidden
                End With
                TryCast(ExcelHost.ExcelApplication.Worksheets(mSh), Excel.Worksheet).Select()
            Catch ex As Exception
                eMsg = ex.Message
                r = Nothing
            Finally
                ' Events are turned back on only if EnableEvent(False) reported a change.
                ' Protection is restored only if this call removed it, and both happen even when
                ' creation failed.
                If b_PMChange Then EnableEvent(True)
                '恢复保护
                If b_WBProtected Then ProtectActiveWorkbook()
            End Try
        End If
        GetOrCreateListSheet = r
        If r IsNot Nothing Then sheet = r.Index
    End Function

    '遍历名称，取出序列名称列表
    Private Sub LoadNameColumns(ByRef ws As Excel.Worksheet, ByRef names As Dictionary(Of String, Integer), ByRef maxCol As Integer)
        ' Only workbook-level names, with no "!", and names scoped to _ESList qualify. A reference
        ' that contains #REF or cannot be resolved on ws is skipped. maxCol is only ever raised,
        ' never reset, so the caller's starting value acts as a floor.
        names.Clear()
        Dim b_ValidName As Boolean
        Dim rng As Excel.Range
        Dim sName As String
        For Each oName As Excel.Name In ExcelHost.ExcelApplication.ActiveWorkbook.Names
            b_ValidName = False
            sName = oName.Name
            If Not names.ContainsKey(sName) Then
                If InStr(sName, "!") <= 0 Then
                    b_ValidName = True
                ElseIf Left(sName, InStr(sName, "!") - 1) = "_ESList" Then
                    b_ValidName = True
                End If
            End If

            If b_ValidName Then
                rng = Nothing
                If InStr(oName.RefersTo, "#REF") <= 0 Then
                    Try
                        ' RefersTo looks like ='_ESList'!$C$1:$C$5, and dropping the leading "="
                        ' leaves an address that Range can parse.
                        rng = CType(ws, Excel.Worksheet).Range(Right(oName.RefersTo, Len(oName.RefersTo) - 1))
                    Catch ex As Exception

                    End Try
                End If
                If rng IsNot Nothing Then
                    names.Add(sName, rng.Column)
                    If maxCol < rng.Column Then maxCol = rng.Column
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' 定义序列
    ''' </summary>
    Public Function dd_create(ByRef ddSheetIndex As Integer, _
                              ByRef ddSheetMaxCol As Integer, _
                              ByRef hNames As System.Collections.Generic.Dictionary(Of String, Integer), _
                              ByVal cboName As String, _
                              ByRef arrV As Object, _
                              ByRef nameOnSheet As String, _
                              ByRef colOnSheet As Integer, _
                              ByRef errMsg As String _
                              ) As Boolean Implements IOperator.dd_create

        Dim r1, cDDBen, rCnt As Integer
        Try
            '取当前时间深度下S序列的内容记录
            rCnt = UBound(arrV, 1)
            If rCnt > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count Then
                errMsg = String.Format(Replace(ResourceExternal.LoadResString("R40715"), "@", "{0}"), TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireColumn.Rows.Count)
                Return False
            End If
            '创建以名称为 "_lst_"+cboName的序列，
            '1、删掉旧序列，并把列号置为旧序列所在的列，
            '2、向序列所在的列写入序列值，
            '    序列所在列：
            '       如果是插入序列，取序列表的最大列号加 1
            '       如果是现有序列，取已有名称对应的列号
            Dim wsDD As Excel.Worksheet = GetOrCreateListSheet(ddSheetIndex, errMsg)
            ' hNames and ddSheetMaxCol belong to the caller and persist between calls. They are
            ' loaded from the workbook only while the dictionary is empty, and after that this
            ' function keeps them up to date itself.
            If wsDD Is Nothing Then Return False
            If hNames.Count = 0 Then
                LoadNameColumns(wsDD, hNames, ddSheetMaxCol)
            End If
            '此部分逻辑为后台生成序列名（同插入列表，数据区域于先，序列依附于表，不附带相关修改区）
            Dim rngDD As Excel.Range
            Dim cboNameOld As String = "_lst_" + cboName
            '名称不能中包含中文的小括号
            '！但由于部份机器存在繁体合体字符导致循环，改成仅处理常见的小括号  20200118
            cboNameOld = cboNameOld.Replace("（", "_").Replace("）", "_")
            Dim curName As Excel.Name
            ' For an existing list the column is reused. The old values are cleared so a shorter
            ' new list leaves no stale rows, and the name is deleted so it can be added again with
            ' the new extent.
            If hNames.ContainsKey(cboNameOld) Then
                '存在：旧的序列
                curName = ExcelHost.ExcelApplication.ActiveWorkbook.Names.Item(cboNameOld)
                rngDD = wsDD.Range(Right(curName.RefersTo, Len(curName.RefersTo) - 1))
                cDDBen = rngDD.Column
                rngDD.ClearContents()
                curName.Delete()
            Else
                ''不存在 新的序列
                cDDBen = ddSheetMaxCol + 1  '将旧名称的列向后延一列
                If cDDBen > TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireRow.Columns.Count Then
                    errMsg = String.Format(Replace(ResourceExternal.LoadResString("R47016"), "@", "{0}"), TryCast(ExcelHost.ExcelApplication.Cells(1, 1), Excel.Range).EntireRow.Columns.Count)
                    Return False
                End If
                ddSheetMaxCol = cDDBen
                hNames.Add(cboNameOld, cDDBen)
            End If
            '序列 只有一列
            rngDD = wsDD.Range(wsDD.Cells(1, cDDBen), wsDD.Cells(rCnt, cDDBen))
            For r1 = 1 To rCnt
                wsDD.Cells(r1, cDDBen).Value2 = arrV(r1, 1)
            Next
            ' Address defaults to absolute A1, so the name refers to something like
            ' ='_ESList'!$E$1:$E$10. Quoting the sheet name keeps names with special characters
            ' valid.
            ExcelHost.ExcelApplication.ActiveWorkbook.Names.Add(cboNameOld, "='" & wsDD.Name & "'!" & rngDD.Address)
            '将定义好的序列名返回，在修改指令中写入
            nameOnSheet = cboNameOld
            colOnSheet = cDDBen
            Return True
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Splits the selection into bands clipped to the span r1_0..r2_0, or c1_0..c2_0 for columns,
    ''' and returns them in rngs as sorted "start:count" strings. The first and last index of the
    ''' span, when covered, each get a band of their own. Areas entirely outside the span contribute
    ''' nothing, and the function returns True in every case.
    ''' </summary>
    Public Function DeleteRCSelection(rcFlag As CESEnum_TabStyle, ByVal r1_0 As Integer, ByVal r2_0 As Integer, ByVal c1_0 As Integer, ByVal c2_0 As Integer, ByRef rngs As Microsoft.VisualBasic.Collection) As Boolean Implements IOperator.DeleteRCSelection
        Dim r1, c1, r2, c2, ra As Integer
        Dim sRngs As New Microsoft.VisualBasic.Collection
        Dim oRng As Excel.Range = CType(ExcelHost.ExcelApplication.Selection, Excel.Range)
        ' A selection with several areas, or more than one row or column thick in the chosen
        ' direction, is narrowed to its visible cells. A single row or column is used as it is.
        Dim bc_NEC As Boolean = oRng.Areas.Count > 1
        If Not bc_NEC Then
            bc_NEC = Not ((rcFlag = CESEnum_TabStyle.byRow And oRng.Rows.Count = 1) Or (rcFlag = CESEnum_TabStyle.byCol And oRng.Columns.Count = 1))
        End If
        If bc_NEC Then
            oRng = Me.GetSpecialCells(oRng, Excel.XlCellType.xlCellTypeVisible)
        End If
        '把工作区所有 删掉的
        For ra = 1 To oRng.Areas.Count
            With oRng.Areas.Item(ra)
                r1 = .Row
                c1 = .Column
                r2 = .Row + .Rows.Count - 1
                c2 = .Column + .Columns.Count - 1
            End With
            If rcFlag = CESEnum_TabStyle.byRow Then
                '删掉的行
                If r1 > r2_0 Or r2 < r1_0 Then Continue For
                If r1 < r1_0 Then r1 = r1_0
                If r2 > r2_0 Then r2 = r2_0
                If r2 < r1 Then r2 = r1 '避差
                If r1 = r1_0 Then
                    '第一行
                    AddRowColRange(sRngs, r1, r1)
                    r1 = r1 + 1
                End If
                ' When an area is a single row that is both the first and the last of the span,
                ' the same "r:1" key comes up twice, and AddRowColRange drops the duplicate.
                If r2 = r2_0 Then
                    '最后一行
                    AddRowColRange(sRngs, r2, r2)
                    r2 = r2 - 1
                End If
                If r2 >= r1 Then
                    AddRowColRange(sRngs, r1, r2)
                End If
            Else
                '删掉的列
                If c1 > c2_0 Or c2 < c1_0 Then Continue For
                If c1 < c1_0 Then c1 = c1_0
                If c2 > c2_0 Then c2 = c2_0
                If c2 < c1 Then c2 = c1 '避差
                If c1 = c1_0 Then
                    '第一列
                    AddRowColRange(sRngs, c1, c1)
                    c1 = c1 + 1
                End If
                If c2 = c2_0 Then
                    '最后一列
                    AddRowColRange(sRngs, c2, c2)
                    c2 = c2 - 1
                End If
                If c2 >= c1 Then
                    AddRowColRange(sRngs, c1, c2)
                End If
            End If
        Next
        rngs = sRngs
        Return True
    End Function

    ''' <summary>
    ''' Inserts the key "v1:count" into a collection kept in ascending order of start value, so v1 =
    ''' 6 and v2 = 7 give "6:2". The key doubles as the stored value, and a key already present is
    ''' ignored. si = 0 means append; otherwise the key goes before item si of the 1-based
    ''' Collection.
    ''' </summary>
    Private Sub AddRowColRange(ByRef sColl As Microsoft.VisualBasic.Collection, ByVal v1 As Integer, ByVal v2 As Integer)
        Dim si, sb, sk As Integer
        Dim sc As Integer = sColl.Count
        Dim sKey As String
        If sc = 0 Then
            si = 0
        ElseIf v1 < CInt(Split(sColl.Item(1), ":")(0)) Then
            si = 1
        ElseIf v1 >= CInt(Split(sColl.Item(sc), ":")(0)) Then
            si = 0
        Else
            sb = 1
            ' The bounds keep start(sb) < v1 <= start(sc) until they are adjacent, and the key is
            ' then inserted before sc. With starts 2, 5 and 9 and v1 = 6: sk = 2, and since 6 > 5,
            ' sb becomes 2, the loop stops, and the key goes before 9.
            Do While sc > sb + 1
                sk = (sc + sb) \ 2
                If v1 > CInt(Split(sColl.Item(sk), ":")(0)) Then
                    sb = sk
                Else
                    sc = sk
                End If
            Loop
            si = sc
        End If
        sKey = v1 & ":" & (v2 - v1 + 1)
        If si = 0 Then
            If Not sColl.Contains(sKey) Then sColl.Add(sKey, sKey)
        Else
            If Not sColl.Contains(sKey) Then sColl.Add(sKey, sKey, si)
        End If
    End Sub

    ''' <summary>
    ''' The request's root carries i and sh (the sheet position), and each child carries r1, c1, bt
    ''' and i. The reply is &lt;t i&gt;&lt;r n="1"&gt; with one f element per child, each reading
    ''' only that child's top-left cell, and it is returned as d. Parse or conversion errors
    ''' propagate as exceptions; otherwise the result is True.
    ''' </summary>
    Public Function GetSheetData(ByVal t As String, ByRef d As String) As Boolean Implements IOperator.GetSheetData
        '取双击的数据
        Dim rng As Microsoft.Office.Interop.Excel.Range
        '加载 双击发送指令
        _xmlDocument.LoadXml(t)
        '获由解析数据，得到 "0" 和 子指令
        Dim m_xe As System.Xml.XmlElement = _xmlDocument.DocumentElement
        ' These elements are created from the shared document but never attached to its tree.
        ' OuterXml still serializes them, and the next LoadXml replaces the document's content.
        Dim r As System.Xml.XmlElement = _xmlDocument.CreateElement("t")
        r.SetAttribute("i", m_xe.GetAttribute("i"))
        Dim sk As System.Xml.XmlElement = Nothing
        sk = _xmlDocument.CreateElement("r")
        sk.SetAttribute("n", "1")
        r.AppendChild(sk)
        Dim ok As Excel.Worksheet
        Dim hk As Integer
        hk = CInt(m_xe.GetAttribute("sh"))
        '双动区域
        ok = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(hk)
        Dim ft, fr1, fc1, fi, rc As Integer
        Dim rx As System.Xml.XmlElement
        Dim v As Object
        rc = m_xe.ChildNodes.Count
        For fi = 0 To rc - 1
            '各个区域
            rx = m_xe.ChildNodes(fi)
            With rx
                ' The attribute strings are converted implicitly to Integer, so every child must
                ' carry numeric r1, c1 and bt values.
                fr1 = .GetAttribute("r1")
                fc1 = .GetAttribute("c1")
                ft = .GetAttribute("bt")
            End With
            rng = CType(ok.Cells(fr1, fc1), Excel.Range)
            v = rng.Value2
            ' A value that IsError accepts, or that arrives as an Integer, is reported as an empty
            ' v.
            If IsError(v) OrElse TypeOf v Is Integer Then
                v = ""
            End If
            ' A cell holding only a non-breaking space counts as empty.
            If CStr(v) = ChrW(160) Then
                v = ""
            End If

            Dim xd1 As System.Xml.XmlElement = _xmlDocument.CreateElement("f")
            With xd1
                .SetAttribute("i", rx.GetAttribute("i"))
                .SetAttribute("v", CStr(v))
                .SetAttribute("bt", ft)
                .SetAttribute("s", "0")
                ' v holds the raw Value2 and txt holds the formatted display text. For a date
                ' cell, v is the serial number and txt is the date as it is shown.
                .SetAttribute("txt", rng.Text)
            End With
            sk.AppendChild(xd1)
        Next
        d = r.OuterXml
        Return True
    End Function


End Class
