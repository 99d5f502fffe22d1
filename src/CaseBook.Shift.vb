' Inserts rows or columns (positive count) or deletes them (negative count) in an XML workbook
' model, and renumbers everything on the same sheet. ShiftSheetRange picks a pivot position and
' grows or shrinks the source table's range. It moves or stretches the other tables and their f
' children, then updates the sheet's row or column count and its rowheight or colwidth entries. It
' passes the same pivot and count to ShiftCells for the sheet's style cells and to ShiftProperties
' for the RT sheet's Prop entries, and both use AdjustNodeRange for deletions. Positions are
' attribute strings that the code adds to and compares through implicit numeric conversion.
Imports System.Xml
Imports System.Data.SqlClient

Partial Friend Class CaseBook
    Inherits SheetExporterBase
    '插入或删除行
    Public Function ShiftSheetRange(ByRef xRoot As XmlElement, ByRef xTable As XmlElement, ByRef xRt As XmlElement, ByVal nCount As Integer, ByVal sRorC As String, ByRef nNewPos As Integer) As Boolean
        ' Any exception, including one caused by a missing sheet node, is passed to
        ' Error.SetError, and the function then returns False with nNewPos unchanged.
        Try
            Dim nId, nHM, nS, nE, nPos As Integer
            Dim xChild, xCss As XmlElement
            Dim xns As XmlNodeList
            Dim xn As XmlElement
            Dim sSH As String
            ' nHM is the hm value of the child f elements that keep their end when the table
            ' grows: 2 when shifting rows, 1 when shifting columns.
            If sRorC = "r" Then
                nHM = 2
            Else
                nHM = 1
            End If
            ' A table with s equal to 3 reads its start from its f child with hm 0 instead of from
            ' its own attributes, and that start is used to clamp the pivot below.
            If xTable.GetAttribute("s") = 3 Then
                '自制动态工作表
                nS = xTable.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(sRorC & "1").Value
                nE = xTable.SelectSingleNode("f[@hm=0]").Attributes.GetNamedItem(sRorC & "2").Value
            Else
                nS = xTable.GetAttribute(sRorC & "1")
                nE = xTable.GetAttribute(sRorC & "2")
            End If
            nId = xTable.GetAttribute("i")
            ' Items starting after the pivot nPos move by nCount. With no caller position, an
            ' insert pivots on the index before the table's end and a delete on the index after
            ' its start, so r1=5, r2=10 gives nPos 9 for inserting and 6 for deleting; a caller
            ' position of 8 gives 7.
            If nNewPos <= 0 Then
                '缺省作为增加行或者减行的参考数据本身的终止那行
                If nCount < 0 Then
                    nPos = xTable.GetAttribute(sRorC & "1") + 1
                Else
                    nPos = xTable.GetAttribute(sRorC & "2") - 1
                End If
            Else
                nPos = nNewPos - 1
            End If
            ' Keeps the pivot after the table's start, so nS 5 with a caller position of 3 (nPos
            ' 2) becomes nPos 6.
            If nS > nPos Then
                nPos = nS + 1
            End If
            ' sh goes unquoted into the XPath filters below and is compared as a number, while i
            ' is compared as a quoted string.
            sSH = xTable.GetAttribute("sh")
            '数据区域
            xTable.SetAttribute(sRorC & "2", xTable.GetAttribute(sRorC & "2") + nCount)
            '数据区域全部在后
            For Each xChild In xTable.ChildNodes
                ' The table's own end has already moved by nCount, and this loop moves the end of
                ' each child f too, except those whose hm equals nHM.
                If xChild.GetAttribute("hm") <> nHM Then
                    xChild.SetAttribute(sRorC & "2", xChild.GetAttribute(sRorC & "2") + nCount)
                End If
            Next
            ' Other tables on the same sheet that start after the pivot move as a whole by nCount,
            ' or back by it when the count is negative.
            xns = xRoot.SelectNodes("ts/t[@i!='" & nId & "' and @sh=" & sSH & " and @" & sRorC & "1>" & nPos & "]")
            For Each xn In xns
                xn.SetAttribute(sRorC & "1", xn.GetAttribute(sRorC & "1") + nCount)
                xn.SetAttribute(sRorC & "2", xn.GetAttribute(sRorC & "2") + nCount)
            Next
            ' Other tables that straddle the pivot, starting at or before it and ending after it,
            ' only have their end moved, so they grow or shrink around the change.
            xns = xRoot.SelectNodes("ts/t[@i!='" & nId & "' and @sh=" & sSH & " and (@" & sRorC & "1<=" & nPos & " and @" & sRorC & "2>" & nPos & ")]")
            For Each xn In xns
                xn.SetAttribute(sRorC & "2", xn.GetAttribute(sRorC & "2") + nCount)
            Next
            ' The same two passes run for f elements of the other tables; here the sh filter is
            ' tested on the f element itself, not on its parent table.
            xns = xRoot.SelectNodes("ts/t/f[../@i!='" & nId & "' and @sh=" & sSH & " and @" & sRorC & "1>" & nPos & "]")
            For Each xn In xns
                xn.SetAttribute(sRorC & "1", xn.GetAttribute(sRorC & "1") + nCount)
                xn.SetAttribute(sRorC & "2", xn.GetAttribute(sRorC & "2") + nCount)
            Next
            xns = xRoot.SelectNodes("ts/t/f[../@i!='" & nId & "' and @sh=" & sSH & " and (@" & sRorC & "1<=" & nPos & " and @" & sRorC & "2>" & nPos & ")]")
            For Each xn In xns
                xn.SetAttribute(sRorC & "2", xn.GetAttribute(sRorC & "2") + nCount)
            Next
            ' xn is reused for the sheet element, whose rn or cn count follows the change; if no
            ' sheet matches, the next line throws into the handler.
            xn = xRoot.SelectSingleNode("WebContent/bk/sh[@i='" & sSH & "']")
            xn.SetAttribute(sRorC & "n", xn.GetAttribute(sRorC & "n") + nCount)
            '调整 rowheight 中的关联到行的
            If sRorC = "r" Then
                ' The start and end of each rowheight entry are shifted independently, so an entry
                ' that starts before the pivot and ends after it is stretched.
                xns = xn.SelectNodes("att/rows/rowheight/row[@r1>" & nPos & "]")
                For Each xChild In xns
                    xChild.SetAttribute("r1", xChild.GetAttribute("r1") + nCount)
                Next
                xns = xn.SelectNodes("att/rows/rowheight/row[@r2>" & nPos & "]")
                For Each xChild In xns
                    xChild.SetAttribute("r2", xChild.GetAttribute("r2") + nCount)
                Next
            End If
            '调整列的colwidth
            If sRorC = "c" Then
                ' Column widths follow the same rule when shifting columns.
                xns = xn.SelectNodes("att/cols/colwidth/col[@c1>" & nPos & "]")
                For Each xChild In xns
                    xChild.SetAttribute("c1", xChild.GetAttribute("c1") + nCount)
                Next
                xns = xn.SelectNodes("att/cols/colwidth/col[@c2>" & nPos & "]")
                For Each xChild In xns
                    xChild.SetAttribute("c2", xChild.GetAttribute("c2") + nCount)
                Next
            End If
            '样式应用
            xCss = xRoot.SelectSingleNode("WebContent/cs/cssh[@i=" & sSH & "]")
            ' Style cells are shifted only when the sheet has a cssh block.
            If xCss IsNot Nothing Then
                ShiftCells(xCss, sRorC, sSH, nPos, nCount, xRoot)
            End If
            ' xRt may be Nothing; in that case, or when it has no RT Sheet for this sheet, no
            ' properties are shifted.
            If xRt IsNot Nothing Then
                xn = xRt.SelectSingleNode("RT/Sheet[@sh=" & sSH & "]")
                If xn IsNot Nothing Then
                    ShiftProperties(xn, sRorC, sSH, nPos, nCount)
                End If
            End If
            ShiftSheetRange = True
            ' Returns the pivot actually used, after defaulting and clamping, so the caller sees
            ' where the change happened.
            nNewPos = nPos
        Catch ex As Exception
            [Error].SetError(ex, -1)
        End Try
    End Function
    ''' <summary>
    ''' Renumbers the c style elements of a cssh block for an insert or delete at nBaseRC; a cell
    ''' without an r2 or c2 attribute covers a single index.
    ''' </summary>
    Private Sub ShiftCells(ByVal xParent As XmlElement, ByVal sRorC As String, ByVal nSH As String, ByVal nBaseRC As Integer, ByVal nCount As Integer, ByRef xRoot As XmlElement)
        Dim i As Integer
        Dim xci, xc As XmlElement
        Dim xcs As XmlNodeList
        ' On insert, the code first moves every cell that starts after the pivot, so the clones
        ' appended below (which also start after it) are not moved twice.
        If nCount > 0 Then
            xcs = xParent.SelectNodes("c[@" & sRorC & "1>" & nBaseRC & "]")
            For Each xc In xcs
                xc.SetAttribute(sRorC & "1", xc.GetAttribute(sRorC & "1") + nCount)
                If xc.Attributes.GetNamedItem(sRorC & "2") IsNot Nothing Then
                    xc.SetAttribute(sRorC & "2", xc.GetAttribute(sRorC & "2") + nCount)
                End If
            Next
            '从起始处插入行，实际占用区域为 nCount + 1，例如使用控件向导插入表格，
            '使用 nCount + 1 行区域作为实际区域，其中有一行是原本存在，还有插入的合计行，也需要增加行数 nCount + 1
            xcs = xParent.SelectNodes("c[@" & sRorC & "1=" & nBaseRC & " and not(@" & sRorC & "2) ]")
            ' Each single-index cell on the pivot is copied nCount times to pivot+1 through
            ' pivot+nCount, so the new rows or columns take the pivot's style; pivot 9 with count
            ' 2 adds copies at 10 and 11.
            For Each xc In xcs
                For i = 1 To nCount
                    xci = xc.CloneNode(True)
                    xParent.AppendChild(xci)
                    xci.SetAttribute(sRorC & "1", xci.GetAttribute(sRorC & "1") + i)
                    If xci.Attributes.GetNamedItem(sRorC & "2") IsNot Nothing Then
                        xci.SetAttribute(sRorC & "2", xci.GetAttribute(sRorC & "2") + i)
                    End If
                Next
            Next
            ' Ranges covering the pivot with a distinct end are stretched by nCount; the clones
            ' have no end attribute, so they do not match.
            xcs = xParent.SelectNodes("c[(@" & sRorC & "1<=" & nBaseRC & " and @" & sRorC & "2>=" & nBaseRC & ") and @" & sRorC & "1!=@" & sRorC & "2]")
            For i = 0 To xcs.Count - 1
                xc = xcs.Item(i)
                xc.SetAttribute(sRorC + "2", xc.GetAttribute(sRorC + "2") + nCount)
            Next
        Else
            ' On delete, the removed band runs from nBaseRC to nBaseRC+nCount-1, so pivot 6 with
            ' count 2 removes 6 and 7.
            nCount = Math.Abs(nCount)
            ' Cells that lie wholly inside the band, whether a single index or a range, are
            ' deleted.
            xcs = xParent.SelectNodes("c[@" & sRorC & "1>=" & nBaseRC & " and @" & sRorC & "1<" & nBaseRC + nCount & " and (not(@" & sRorC & "2)" & " or @" & sRorC & "2>=" & nBaseRC & " and @" & sRorC & "2<" & nBaseRC + nCount & " ) ]")
            If xcs.Count > 0 Then
                For Each xc In xcs
                    xParent.RemoveChild(xc)
                Next
            End If
            ' The cells left are adjusted in three groups: ranges starting before the band and
            ' ending at or after its start, ranges starting inside it and ending past it, and
            ' cells starting after it.
            xcs = xParent.SelectNodes("c[@" & sRorC & "1<" & nBaseRC & " and " & "@" & sRorC & "2>=" & nBaseRC & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "up")
            End If
            xcs = xParent.SelectNodes("c[@" & sRorC & "1>=" & nBaseRC & " and @" & sRorC & "1<" & nBaseRC + nCount & " and @" & sRorC & "2>=" & nBaseRC + nCount & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "middle")
            End If
            xcs = xParent.SelectNodes("c[@" & sRorC & "1>=" & nBaseRC + nCount & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "down")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies the insert and delete rules of ShiftCells to the Prop entries of an RT Sheet, but
    ''' copies no entry on insert.
    ''' </summary>
    Private Sub ShiftProperties(ByVal xSheet As XmlElement, ByVal sRorC As String, ByVal nSH As String, ByVal nBaseRC As Integer, ByVal nCount As Integer)
        Dim xcs As XmlNodeList
        Dim xc As XmlElement
        If nCount > 0 Then
            ' Unlike style cells, a Prop that starts exactly on the pivot moves with the insert,
            ' because the filter uses >= rather than >.
            xcs = xSheet.SelectNodes("Prop[@" & sRorC & "1>=" & nBaseRC & "]")
            For Each xc In xcs
                xc.SetAttribute(sRorC & "1", xc.GetAttribute(sRorC & "1") + nCount)
                If xc.Attributes.GetNamedItem(sRorC & "2") IsNot Nothing Then
                    xc.SetAttribute(sRorC & "2", xc.GetAttribute(sRorC & "2") + nCount)
                End If
            Next
            ' A Prop that started on the pivot has already moved by this point, so only ranges
            ' that truly start before it and cover it are stretched.
            xcs = xSheet.SelectNodes("Prop[(@" & sRorC & "1<=" & nBaseRC & " and @" & sRorC & "2>=" & nBaseRC & ") and @" & sRorC & "1!=@" & sRorC & "2]")
            For Each xc In xcs
                xc.SetAttribute(sRorC + "2", xc.GetAttribute(sRorC + "2") + nCount)
            Next
        Else
            ' Deletion removes the Props that lie wholly inside the band, then adjusts the same
            ' three groups as ShiftCells.
            nCount = Math.Abs(nCount)
            xcs = xSheet.SelectNodes("Prop[@" & sRorC & "1>=" & nBaseRC & " and @" & sRorC & "1<" & nBaseRC + nCount & " and (not(@" & sRorC & "2)" & " or @" & sRorC & "2>=" & nBaseRC & " and @" & sRorC & "2<" & nBaseRC + nCount & " ) ]")
            If xcs.Count > 0 Then
                For Each xc In xcs : xSheet.RemoveChild(xc) : Next
            End If
            xcs = xSheet.SelectNodes("Prop[@" & sRorC & "1<" & nBaseRC & " and " & "@" & sRorC & "2>=" & nBaseRC & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "up")
            End If
            xcs = xSheet.SelectNodes("Prop[@" & sRorC & "1>=" & nBaseRC & " and @" & sRorC & "1<" & nBaseRC + nCount & " and @" & sRorC & "2>=" & nBaseRC + nCount & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "middle")
            End If
            xcs = xSheet.SelectNodes("Prop[@" & sRorC & "1>=" & nBaseRC + nCount & "]")
            If xcs.Count > 0 Then
                AdjustNodeRange(xcs, sRorC, nBaseRC, nCount, "down")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Applies one deletion group's rule to each node; nCount is the positive size of the band that
    ''' starts at nBaseRC.
    ''' </summary>
    Private Sub AdjustNodeRange(ByRef xNodes As XmlNodeList, ByVal sRorC As String, ByVal nBaseRC As Integer, ByVal nCount As Integer, ByVal sDirection As String)
        If xNodes.Count < 0 Then Exit Sub
        Dim xc As XmlElement
        ' "up" takes ranges starting before the band: if the end reaches the band's last index or
        ' beyond, it drops by nCount (pivot 6, count 2 turns 3..9 into 3..7); otherwise the end is
        ' set to nBaseRC.
        If sDirection = "up" Then
            For Each xc In xNodes
                '向上，不反向
                If xc.GetAttribute(sRorC + "2") >= nBaseRC + nCount - 1 Then
                    xc.SetAttribute(sRorC + "2", xc.GetAttribute(sRorC + "2") - nCount)
                Else
                    '使用向导在sheet标签插入表格时，有地方丢失
                    xc.SetAttribute(sRorC + "2", nBaseRC)
                    ' If the end is no longer after the start, it is removed, which leaves a
                    ' single-index node.
                    If Val(xc.GetAttribute(sRorC + "2")) <= Val(xc.GetAttribute(sRorC + "1")) Then xc.RemoveAttribute(sRorC + "2")
                End If
            Next
        ElseIf sDirection = "middle" Then
            ' "middle" takes ranges starting inside the band and ending past it: the start becomes
            ' nBaseRC+1 and the end drops by nCount, so pivot 6 with count 2 turns 7..12 into
            ' 7..10.
            For Each xc In xNodes
                '包含，扩展
                If xc.GetAttribute(sRorC + "2") < nBaseRC + nCount Then
                    xc.ParentNode.RemoveChild(xc)
                Else
                    xc.SetAttribute(sRorC + "1", nBaseRC + 1)
                    xc.SetAttribute(sRorC + "2", xc.GetAttribute(sRorC + "2") - nCount)
                    If Val(xc.GetAttribute(sRorC + "2")) <= Val(xc.GetAttribute(sRorC + "1")) Then xc.RemoveAttribute(sRorC + "2")
                End If
            Next
        ElseIf sDirection = "down" Then
            ' "down" moves nodes after the band back by nCount at both ends, so count 2 turns
            ' 9..11 into 7..9.
            For Each xc In xNodes
                '向下，不反向
                xc.SetAttribute(sRorC + "1", xc.GetAttribute(sRorC + "1") - nCount)
                If xc.Attributes.GetNamedItem(sRorC + "2") IsNot Nothing Then
                    xc.SetAttribute(sRorC + "2", xc.GetAttribute(sRorC + "2") - nCount)
                End If
            Next
        End If
    End Sub
End Class
