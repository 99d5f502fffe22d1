Option Explicit On

Imports Microsoft.Office.Interop
Imports System.Xml

Partial Module ChartXmlExporter

#Region "公式处理"
    '添加行的公式处理
    Private Function WriteCellFormula(ByVal b As Integer, ByVal c As Excel.Range, ByRef d As XmlElement, Optional ByRef e As String = "") As Boolean
        Dim fm, txt, rcs, rc As XmlElement
        '处理一个公式
        If IsDBNull(c.MergeCells) OrElse CBool(c.MergeCells) = False OrElse (c.Row <= c.MergeArea.Row AndAlso c.Column <= c.MergeArea.Column) Then
            Dim f As String
            f = CType(c.Cells(1, 1), Excel.Range).FormulaR1C1
            Dim g, h As Integer
            g = c.Row
            h = c.Column
            fm = _xmlDocument.CreateElement("fm")
            d.AppendChild(fm)
            fm.SetAttribute("t", 0)
            fm.SetAttribute("sh", b)

            txt = _xmlDocument.CreateElement("txt")
            fm.AppendChild(txt)
            txt.InnerText = f

            rcs = _xmlDocument.CreateElement("rcs")
            fm.AppendChild(rcs)

            rc = _xmlDocument.CreateElement("rc")
            rcs.AppendChild(rc)
            With rc
                .SetAttribute("sh", b)
                .SetAttribute("i", StyleCounter)
                StyleCounter = StyleCounter + 1
                .SetAttribute("r1", g)
                .SetAttribute("c1", h)
                .SetAttribute("r2", g)
                .SetAttribute("c2", h)
            End With

            txt = _xmlDocument.CreateElement("pas")
            fm.AppendChild(txt)
            Dim bk As String
            ' The leading "=" is dropped and the text is wrapped in commas before parsing. For
            ' example, "=SUM(R1C1)" becomes ",SUM(R1C1),". The outer commas are stripped again
            ' before the text is stored as txt1.
            bk = "," & Mid(f, 2) & ","
            ParseFormulaSpec(bk, txt, rc, b, g, h, e, 0, 0, False)
            bk = Mid(bk, 2, Len(bk) - 2)

            txt = _xmlDocument.CreateElement("txt1")
            fm.AppendChild(txt)
            txt.InnerText = bk

        End If
        fm = Nothing
        txt = Nothing
        rcs = Nothing
        rc = Nothing
    End Function

    Private Function WriteRangeFormulas(ByVal b As Excel.Worksheet, ByVal c As XmlElement, ByVal d As Integer, ByRef e As XmlElement, Optional ByRef g As String = "") As Boolean
        '0		原公式（初始化时）
        '1		公共公式（自动扩展）		fm	[@r1,@r2,@c1,@c2]
        '2		行公式（横向）			fm	[@r1,@r2]
        '3		列公式（竖向）			fm	[@c1,@c2]，[@r1,@c1]为左上角单元格
        '4		移动公式（以整个被移动的区域处理）	fm	原区域：[@or1,@or2,@oc1,@oc2] 目标区域：[@r1,@r2,@c1,@c2]，[@r1,@c1]为左上角单元格
        '5       行标记公式（元公式在标记行时）   fm  

        '处理一个群组内的公式
        Dim f As Integer
        Dim h As Excel.Range
        Dim bk, bl, bm, l, m, k, bn As Integer
        Dim bo, bp, bq As XmlElement
        Dim bs, bt As String
        f = b.Index
        ' Any COM or conversion error ends the scan silently. fm elements already appended stay in
        ' e.
        On Error GoTo err

        k = CInt(c.GetAttribute("r1"))
        bn = CInt(c.GetAttribute("r2"))
        l = CInt(c.GetAttribute("c1"))
        m = CInt(c.GetAttribute("c2"))

        ' GetAttribute returns "" for a missing attribute, and CInt("") throws. So hm must be
        ' present even for types other than 4, or nothing is written.
        bk = CInt(c.GetAttribute("hm"))
        ' Types 2 and 4 with hm=1 scan only column c1, and r2 is stretched to the bottom of the
        ' merge area. Types 3 and 4 with hm=2 scan only row r1, and c2 is stretched to the right
        ' end. Every other type scans the whole rectangle.
        If d = 2 OrElse (d = 4 AndAlso bk = 1) Then
            ' "行公式"或"行移动公式且横向偏移"
            bs = "r"
            m = l
        ElseIf d = 3 OrElse (d = 4 AndAlso bk = 2) Then
            '列公式或列移动公式
            bs = "c"
            bn = k
        Else
            bs = "x"
        End If
        For bi As Integer = l To m
            For bh As Integer = k To bn
                h = CType(b.Cells(bh, bi), Excel.Range).MergeArea
                ' Only the top-left cell of a merge area is taken, so a merged block is not
                ' written once per row or column.
                If IsDBNull(h.MergeCells) OrElse CBool(h.MergeCells) = False OrElse (bh <= h.Row AndAlso bi <= h.Column) Then
                    If CBool(CType(h.Cells(1, 1), Excel.Range).HasFormula) Then
                        '如果存在公式则需要处理
                        bt = CType(h.Cells(1, 1), Excel.Range).FormulaR1C1
                        bo = _xmlDocument.CreateElement("fm")
                        e.AppendChild(bo)
                        bo.SetAttribute("t", 0)
                        bo.SetAttribute("sh", f)

                        bp = _xmlDocument.CreateElement("txt")
                        bo.AppendChild(bp)
                        bp.InnerText = bt

                        bp = _xmlDocument.CreateElement("rcs")
                        bo.AppendChild(bp)

                        bq = _xmlDocument.CreateElement("rc")
                        bp.AppendChild(bq)
                        With bq
                            .SetAttribute("sh", f)
                            .SetAttribute("i", StyleCounter)
                            StyleCounter = StyleCounter + 1
                            .SetAttribute("r1", bh)
                            .SetAttribute("c1", bi)
                            .SetAttribute("r2", IIf(bs = "r", h.Row + h.Rows.Count - 1, bh))
                            .SetAttribute("c2", IIf(bs = "c", h.Column + h.Columns.Count - 1, bi))
                        End With

                        bp = _xmlDocument.CreateElement("pas")
                        bo.AppendChild(bp)
                        bt = "," & Mid(bt, 2) & ","
                        ParseFormulaSpec(bt, bp, bq, f, bh, bi, g, 0, 0, False)
                        bt = Mid(bt, 2, Len(bt) - 2)

                        bp = _xmlDocument.CreateElement("txt1")
                        bo.AppendChild(bp)
                        bp.InnerText = bt
                    End If
                End If
            Next
        Next
        bo = Nothing
        bp = Nothing
        bq = Nothing
        Exit Function
err:
    End Function

    Private Function ShiftFormulaReferences(ByVal b As XmlElement, ByVal c As Excel.Range, ByVal d As String) As Boolean
        '返回是否扩展成功
        Dim e As Boolean = False
        Dim g As Integer
        '添加行列存在的公式及该经过该行列后的公式
        If b Is Nothing Then
            Exit Function
        End If
        ' "x" blocks are extended along rows.
        If d = "x" Then d = "r"
        '数据结束位置
        Dim f As Integer
        '判断是否扩展公式
        If b.Attributes.GetNamedItem(d & "2") Is Nothing Then
            f = CInt(b.GetAttribute(d & "1"))
        Else
            f = CInt(b.GetAttribute(d & "2"))
        End If
        If d = "r" Then
            If c.Row = f + 1 Then
                e = True
                g = c.Rows.Count
            End If
        Else
            If c.Column = f + 1 Then
                e = True
                g = c.Columns.Count
            End If
        End If
        ' Only a range that starts right after the current end extends the formula. For example,
        ' r2=10 with three rows inserted at row 11 gives g=3 and a new r2 of 13.
        If Not e Then Exit Function

        '批量扩展公式
        e = CanShiftFormulaSpan(b, c, d)
        If Not e Then Exit Function

        f = f + g
        b.SetAttribute(d & "2", f)
        For Each ob As XmlElement In b.ChildNodes
            Dim bk As XmlElement
            bk = b.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & ob.GetAttribute("i") & "']")
            Dim bl, bm As String
            bl = bk.GetAttribute(d & "1")
            bm = bk.GetAttribute(d & "2")
            ' A pa endpoint starting with "+" or "-", or equal to "0", is relative and moves by g.
            ' The move starts from the _n value when one exists, so repeated extensions add up.
            ' Any other endpoint is absolute and keeps its original value.
            If Left(bl, 1) = "+" Or Left(bl, 1) = "-" Or bl = "0" Then
                '相对偏移正常处理
                If ob.Attributes.GetNamedItem(d & "1_n") IsNot Nothing Then
                    f = CInt(ob.GetAttribute(d & "1_n"))
                Else
                    f = CInt(ob.GetAttribute(d & "1"))
                End If
                f = f + g
            Else
                ' 绝对公式不处理
                f = CInt(ob.GetAttribute(d & "1"))
            End If
            ob.SetAttribute(d & "1_n", f)
            If Left(bm, 1) = "+" Or Left(bm, 1) = "-" Or bm = "0" Then
                '相对偏移正常处理
                If ob.Attributes.GetNamedItem(d & "2_n") IsNot Nothing Then
                    f = CInt(ob.GetAttribute(d & "2_n"))
                Else
                    f = CInt(ob.GetAttribute(d & "2"))
                End If
                f = f + g
            Else
                If bm = "" Then
                    '如果没有第二个公式 则排除此情况
                    f = CInt(ob.GetAttribute(d & "1_n"))
                Else
                    '绝对公式不处理
                    f = CInt(ob.GetAttribute(d & "2"))
                End If
            End If
            ' The end is never allowed before the start, so a reference whose first endpoint moved
            ' past a fixed second endpoint collapses to a single row or column.
            If f < CDbl(ob.GetAttribute(d & "1_n")) Then
                f = CInt(ob.GetAttribute(d & "1_n"))
            End If
            ob.SetAttribute(d & "2_n", f)
        Next

        Return e
    End Function
    Private Function CanShiftFormulaSpan(ByVal b As XmlElement, ByVal c As Excel.Range, ByVal d As String) As Boolean
        '需要检验有没有遇到合并单元格
        Dim e, f As Boolean
        Dim g As Integer
        Dim h As Boolean = False
        Dim bk, bl, bm, bn, bo, bp As Integer
        Dim bq As Integer = CInt(b.GetAttribute("r1"))
        Dim bs As Integer = CInt(b.GetAttribute("c1"))

        If d = "r" Then
            ' g is the distance from the block start to the new rows or columns. For example, r1=5
            ' and c.Row=11 give g=6.
            g = c.Row - bq
        Else
            g = c.Column - bs
        End If

        For Each bt As XmlElement In b.ChildNodes
            Dim bu, bv As Integer
            bu = CInt(bt.GetAttribute("r1"))
            bv = CInt(bt.GetAttribute("r2"))
            bo = CInt(bt.GetAttribute("c1"))
            bp = CInt(bt.GetAttribute("c2"))
            bm = CInt(bt.GetAttribute("sh"))

            Dim bw As Excel.Worksheet
            bw = CType(c.Application.ActiveWorkbook.Sheets(bm), Excel.Worksheet)

            Dim bx As XmlElement
            bx = b.ParentNode.ParentNode.SelectSingleNode("pas/pa[@i='" & bt.GetAttribute("i") & "']")

            Dim by, bz, ca, cc As String
            by = bx.GetAttribute(d & "1")
            bz = bx.GetAttribute(d & "2")
            e = True
            f = True
            If Left(by, 1) = "+" Or Left(by, 1) = "-" Or by = "0" Then
                e = False
            End If
            If Left(bz, 1) = "+" Or Left(bz, 1) = "-" Or bz = "0" Then
                f = False
            End If

            ' e and f mean the first or second endpoint is absolute. When both are absolute, the
            ' new part is not checked.
            If e And f Then
                ' 代表两个偏移都无效，则不判断新增部分
            ElseIf (d = "r" And bu = bv) Or (d = "c" And bo = bp) Then
                '只需要判断单行或单列 检查行或列不存在合并单元格即可
                For bn = bu To bv
                    For bl = bo To bp
                        ca = ""
                        cc = ""
                        Dim cb As Excel.Range
                        cb = CType(bw.Cells(bn, bl), Excel.Range).MergeArea
                        If IsDBNull(cb.HasFormula) OrElse CBool(cb.HasFormula) Then
                            If IsDBNull(cb.MergeCells) OrElse CBool(cb.MergeCells) = False OrElse (bn <= cb.Row AndAlso bl <= cb.Column) Then
                                Try
                                    ' FormulaR1C1 on a multi-cell merge area may return an array,
                                    ' so the first element is read instead. Cells that are not the
                                    ' top-left of a merge area compare as an empty string.
                                    ca = cb.FormulaR1C1
                                Catch ex As Exception
                                    ca = cb.FormulaR1C1(1, 1)
                                End Try
                            End If
                        End If

                        If d = "r" Then
                            cb = CType(bw.Cells(bn + g, bl), Excel.Range).MergeArea
                            '备注：如果开启了公式 只要有一个单元格是公式则检查合并单元格即可
                            If (IsDBNull(cb.HasFormula) OrElse CBool(cb.HasFormula)) AndAlso (Not cb.MergeCells.Equals(True) OrElse ((bn + g) <= cb.Row AndAlso bl <= cb.Column)) Then
                                Try
                                    cc = cb.FormulaR1C1
                                Catch ex As Exception
                                    cc = cb.FormulaR1C1(1, 1)
                                End Try
                            End If
                        Else
                            cb = CType(bw.Cells(bn, bl + g), Excel.Range).MergeArea
                            '备注：如果开启了公式 只要有一个单元格是公式则检查合并单元格即可
                            If IsDBNull(cb.HasFormula) OrElse CBool(cb.HasFormula) Then
                                If Not cb.MergeCells.Equals(True) OrElse (bn <= cb.Row AndAlso (bl + g) <= cb.Column) Then
                                    Try
                                        cc = cb.FormulaR1C1
                                    Catch ex As Exception
                                        cc = cb.FormulaR1C1(1, 1)
                                    End Try
                                End If
                            End If
                        End If

                        ' Relative R1C1 text is the same in every row that follows the same
                        ' pattern. Any difference means the formula cannot stretch, and the
                        ' function returns False.
                        If ca <> cc Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            ElseIf e = False Then
                '代表第一个要变化 第二个不变动
                If d = "r" Then
                    ' Only the first endpoint moves here, so only the g rows or columns from the
                    ' start of the reference are checked.
                    bv = bu + g - 1
                Else
                    bp = bo + g - 1
                End If
                For bn = bu To bv
                    For bl = bo To bp
                        Dim cb As Excel.Range
                        cb = CType(bw.Cells(bn, bl), Excel.Range).MergeArea
                        ' HasFormula is Null when a merge area mixes formula and non-formula
                        ' cells. Such an area blocks the extension.
                        If IsDBNull(cb.HasFormula) Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            ElseIf f = False Then
                '代表第二个变化第一个不动
                If d = "r" Then
                    ' Only the second endpoint moves here, so the span from the old end to g
                    ' beyond it is checked.
                    bu = bv
                    bv = bv + g
                Else
                    bo = bp
                    bp = bp + g
                End If
                For bn = bu To bv
                    For bl = bo To bp
                        Dim cb As Excel.Range
                        cb = CType(bw.Cells(bn, bl), Excel.Range).MergeArea
                        If IsDBNull(cb.HasFormula) Then
                            Exit Function '也就代表不允许扩展公式
                        End If
                    Next
                Next
            End If
        Next
        h = True
        Return h
    End Function
#End Region

    Private Function BuildSheetAttributes(ByVal b As Excel.Worksheet, ByRef c As String, Optional ByRef d As Boolean = False) As XmlElement
        Dim e As XmlElement = _xmlDocument.CreateElement("att")
        On Error GoTo err
        Dim f, g, h
        Dim i, j As Double
        Dim k As XmlElement
        k = _xmlDocument.CreateElement("standard")
        e.AppendChild(k)
        i = b.StandardHeight
        j = b.Range("IV1").Width
        ' Below this minimum, the width is raised to the minimum.
        If j < b.StandardWidth * 5.625 Then
            '经测试pdf.js中需要比实际多一个列标的宽度不确定还能不能大一点
            j = b.StandardWidth * 5.625
        End If

        ' A zero size is written as 1.
        If i = 0.0 Then i = 1
        If j = 0.0 Then j = 1

        '防止出现错误（暂时主要发现导航的文本框采用这个来处理会出现这个错误）
        '取冻结行列
        g = b.Application.ActiveSheet
        b.Activate()
        If b.Application.ActiveWindow.FreezePanes Then
            k.SetAttribute("splitrow", b.Application.ActiveWindow.SplitRow)
            k.SetAttribute("splitcolumn", b.Application.ActiveWindow.SplitColumn)
        End If

        k.SetAttribute("height", i)
        k.SetAttribute("width", j)
        k.SetAttribute("fontname", StandardFontName)
        k.SetAttribute("fontsize", 10)

        ' Display options are written only when the caller asks for them.
        If d Then
            k.SetAttribute("zero", IIf(b.Application.ActiveWindow.DisplayZeros, 1, 0))
            k.SetAttribute("gridline", IIf(b.Application.ActiveWindow.DisplayGridlines, 1, 0))
            k.SetAttribute("header", IIf(b.Application.ActiveWindow.DisplayHeadings, 1, 0))
        End If

        g.Activate()

        WriteRowHeights(e, b, i, _xmlDocument)
        WriteColumnWidths(e, b, j, _xmlDocument)
finish:
        BuildSheetAttributes = e
        Exit Function
' Errors are appended to c and never raised. The caller gets the att element with whatever was
' built before the error.
err:
        c = c & "getSheetAtt error :" & Err.Description & vbCrLf
        Resume finish
    End Function

    '获取行高的地方就要获取一下单元格内容情况首先获取行列范围
    Sub WriteRowHeights(ByVal b As XmlElement, ByVal c As Excel.Worksheet, ByVal d As Double, ByVal e As XmlDocument)

        ' Removing the old rows node lets a repeated call replace the data instead of duplicating
        ' it.
        If Not b.SelectSingleNode("rows") Is Nothing Then
            b.RemoveChild(b.SelectSingleNode("rows"))
        End If
        '单元格的范围
        Dim f As Excel.Range
        f = c.UsedRange
        Dim g As Integer
        g = f.Rows.Count
        If g = 0 Then Exit Sub
        ' The range always starts at row 1, so rows above UsedRange are included and i equals the
        ' sheet row number.
        f = c.Range(c.Rows(1), c.Rows(CType(f.Rows(g), Excel.Range).EntireRow.Row))
        Dim blAttr As Boolean
        Dim i As Integer
        Dim j As Double
        Dim k, l As Integer
        k = f.Rows.Count
        '行的信息
        Dim m, n, o As XmlElement
        m = e.CreateElement("rows")
        b.AppendChild(m)
        Dim lstAttr As New List(Of String)
        For i = 1 To k
            blAttr = False
            l = CType(f.Rows(i), Excel.Range).EntireRow.Row
            ' Hidden rows are recorded as height 0, and a height of 0 is always written, even when
            ' it matches d.
            If CBool(CType(f.Rows(i), Excel.Range).EntireRow.Hidden) Then
                j = 0.0
            Else
                j = CType(f.Rows(i), Excel.Range).Height
            End If
            '获得行高
            If j > 0.0 AndAlso CBool(CType(f.Rows(i), Excel.Range).EntireRow.UseStandardHeight) Then
                ' Visible rows using the standard height are listed by number in
                ' useStandardHeight.
                lstAttr.Add(CStr(i))
            End If

            If (j <> d) Or j = 0.0 Then
                '如果不是标准行高
                o = m.SelectSingleNode("rowheight[@height=" & Format(j, "#####0.####") & "]")
                If o Is Nothing Then
                    '代表没有此高度的对象
                    o = e.CreateElement("rowheight")
                    m.AppendChild(o)
                    o.SetAttribute("height", j)
                    n = e.CreateElement("row")
                    o.AppendChild(n)
                    n.SetAttribute("r1", l)
                    n.SetAttribute("r2", l)
                    blAttr = True
                End If
                If Not blAttr Then
                    ' A row that follows a run of the same height extends that run. For example,
                    ' rows 3 to 5 and row 8 at 20 give a rowheight of 20 with row r1=3 r2=5 and
                    ' row r1=8 r2=8.
                    n = o.SelectSingleNode("row[@r2=" & l - 1 & "]")
                    If Not n Is Nothing Then
                        '和上一行的行高是一样并且两行相同等于标准行高则不再记录将行高的结束行置为当前行
                        n.SetAttribute("r2", l)
                    Else
                        '和上一行的行高不一样或两行相同不等于标准行高则记录一行新的行高
                        '同时添加行
                        n = e.CreateElement("row")
                        o.AppendChild(n)
                        n.SetAttribute("r1", l)
                        n.SetAttribute("r2", l)
                    End If
                End If

            End If

        Next

        '使用标准高度的行信息只在页内的自定义框和打印预览中
        '需要使用全部的行高信息的情况只有在转成excel时，可能会用在其他地方，但是至少在浏览和编录时用不上
        m.SetAttribute("useStandardHeight", String.Join(",", lstAttr))
    End Sub

End Module
