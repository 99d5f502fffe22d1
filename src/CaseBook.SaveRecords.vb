' Saves a case's worksheet content to database tables keyed by the case key, and writes file
' metadata back into bound cells. ApplyFileProperties derives file attributes such as name, size,
' creation time or hash, writes any that changed, then flushes the triggers those writes
' collected. WriteFieldBlock stores field values row by row and registers picture and attachment
' rows with state 1 and zero positions. SaveCasePictures later records where each picture sits,
' clears cells of pictures that are gone and deletes their rows. ResolveLinkTarget turns relative
' attachment paths into absolute paths under the case working directory.
Imports System.Text.RegularExpressions
Imports CLDBCommon

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' For each property binding of the field, derives a value from the file and writes it into the
    ''' bound field's cell. Changed cells collect triggers, which are flushed once for the single
    ''' cell at r, c.
    ''' </summary>
    Private Sub ApplyFileProperties(ByVal fld As XlField, ByVal sheetIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal fullFileName As String, ByVal orgFileName As String)

        ' With no bindings the method returns before the flush, so no triggers fire.
        If fld.PropBinds Is Nothing Then
            Return
        End If
        If fld.PropBinds.Count = 0 Then
            Return
        End If

        ' These dictionaries and keys are filled by CollectTriggers and consumed together by
        ' FlushPending.
        Dim dic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim dicAtt As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim xlKeyA4Picture As String = "", xlKeyA4Att As String = ""

        Dim val As Object
        For Each pb As ESRtFldPropBind In fld.PropBinds
            If pb.Type = FldPropType.文件名后辍 Then
                val = IO.Path.GetExtension(fullFileName)
            ElseIf pb.Type = FldPropType.文件名 Then
                val = IO.Path.GetFileName(fullFileName)
                ' "L12_report.pdf" loses its "L12_" prefix and becomes "report.pdf". "L12_.pdf"
                ' keeps its name, because stripping would leave nothing before the extension.
                If Not Regex.IsMatch(IO.Path.GetFileNameWithoutExtension(val), "^L\d+_$") Then
                    val = Regex.Replace(val, "^L\d+_", "")
                End If

                ' The extension is always dropped. orgFileName wins only when it is set and
                ' differs from the stripped name.
                val = IIf(String.IsNullOrEmpty(orgFileName) OrElse orgFileName = val, IO.Path.GetFileNameWithoutExtension(val), IO.Path.GetFileNameWithoutExtension(orgFileName))

            ElseIf pb.Type = FldPropType.文件大小 Then
                Dim fi As New IO.FileInfo(fullFileName)
                val = fi.Length
            ElseIf pb.Type = FldPropType.文件创建时间 Then
                Dim fi As New IO.FileInfo(fullFileName)
                val = fi.CreationTime
            ElseIf pb.Type = FldPropType.文件 Then
                val = ComputeFileHash(fullFileName, fld.IsMulti)
            ElseIf pb.Type = FldPropType.base64编码 Then
                ' The cell receives this marker text, not encoded content.
                val = "Base64Code_NeedCompute"
            End If

            ' Only the first table (1-based) that holds field "F" & BindRtfId is handled; every
            ' path through the body ends with Continue or Exit.
            For i As Integer = 1 To Me._tables.Count
                Dim tb As XlTable = Me._tables.Item(i)

                Dim bdFld As XlField = tb.Item("F" & pb.BindRtfId)
                If bdFld Is Nothing Then
                    Continue For
                End If

                Dim sh As Integer = bdFld.sheetId
                ' Row-style tables take the row from r and the column from the field. Column-style
                ' tables take the column from c and the row from the field. Other styles use the
                ' field's own top-left cell.
                Dim rr As Integer = IIf(tb.Style = CESEnum_TabStyle.byRow, r, bdFld.CurrentRange.Row1)
                Dim cc As Integer = IIf(tb.Style = CESEnum_TabStyle.byCol, c, bdFld.CurrentRange.Column1)

                Dim orgVal As Object = SharedState.[Operator].getValue2(sh, rr, cc)

                ' A date read back as a number is converted from an OLE Automation date, so the
                ' string comparison matches an unchanged creation time.
                If pb.Type = FldPropType.文件创建时间 AndAlso IsNumeric(orgVal) Then
                    orgVal = Date.FromOADate(orgVal)
                End If

                ' An unchanged value is neither rewritten nor allowed to raise triggers.
                If orgVal IsNot Nothing AndAlso CStr(orgVal) = CStr(val) Then
                    Exit For
                End If

                SharedState.[Operator].setValue2(sh, rr, cc, val)
                CollectTriggers(tb.LocalName, bdFld, dic, xlKeyA4Picture, dicAtt, xlKeyA4Att, "")

                Exit For
            Next
        Next

        ' One range covering only cell (r, c) on sheetIdx is passed to the flush.
        Dim rng As XlRange = New XlRange
        rng.sheetIdx = sheetIdx
        rng.Row1 = r
        rng.Row2 = r
        rng.Column1 = c
        rng.Column2 = c

        FlushPending(dic, xlKeyA4Picture, dicAtt, xlKeyA4Att, True, rng, True)
    End Sub

#Region "表格格式保存"

    ''' <summary>
    ''' Replaces the case's stored cell formats with those read from the sheet for each field in
    ''' _fieldIdList. Returns True when there are no charts or on success. Any exception is recorded
    ''' and gives False.
    ''' </summary>
    Friend Function SaveCaseFormats() As Boolean
        If Not Me.HasCharts Then
            Return True
        End If

        Dim xlField As XlField = Nothing
        Dim tb As XlTable = Nothing
        Dim para As New cESParams()
        Try
            Dim delPara As New cESParams()
            ' Existing format rows for this case are deleted first, so the insert below replaces
            ' them rather than adding to them.
            delPara.SetText(0, "kk", Me._caseKey, False, False)
            Me.Dba.DeleteTable("case_format", delPara)

            ' The list holds comma-separated field ids. A non-numeric id makes CInt throw, and the
            ' catch returns False.
            Dim keys As String() = Split(Me._fieldIdList, ",")
            Dim i As Integer, ir As Integer

            Dim last As Integer = UBound(keys)

            For i = 0 To last
                xlField = Me._tables.GetFld(CInt(keys(i)))
                If xlField Is Nothing Then
                    Continue For
                End If

                tb = CType(xlField.Parent, XlTable)
                Dim row As Integer = 0
                Dim val As Object = New Object(2, 0) {}
                ' getFont fills val with three rows per formatted cell (row, column, format data),
                ' indexed from 1, and sets row to the cell count.
                [Operator].getFont(tb.Style, tb.SheetId, xlField.CurrentRange.Row1, xlField.CurrentRange.Row2, xlField.CurrentRange.Column1, xlField.CurrentRange.Column2, val, row)
                For ir = 0 To row - 1
                    para.SetText(0, "kk", Me._caseKey, False, False)
                    para.SetInt(1, "r", val(0, ir + 1), False)
                    para.SetInt(2, "c", val(1, ir + 1), False)
                    para.SetInt(3, "sh", tb.SheetId, False)
                    para.SetInt(4, "rtfId", xlField.fldId, False)
                    para.SetText(5, "data", val(2, ir + 1), False, False)
                Next
            Next

            ' The table is written once after all fields, and only when some format data was
            ' collected.
            If para.count > 0 Then
                Me.Dba.InsertTable("case_format", para)
            End If

            Return True
        Catch ex As Exception
            [Error].SetError(ex, -1)
            Return False
        Finally
            tb = Nothing
            xlField = Nothing
        End Try
    End Function

#End Region

#Region "粘贴图片记录"

    ''' <summary>
    ''' Syncs case_pic with the pictures present in the sheet by mark and sweep. Every row is marked
    ''' 0, found pictures are re-marked 1 with their position, and rows still at 0 are cleared from
    ''' the sheet and deleted.
    ''' </summary>
    Friend Function SaveCasePictures() As Boolean
        Dim para As cESParams
        Dim picCount As Integer
        If Not HasPictures Then
            Return True
        End If

        Dim vas(3, 0) As Object
        Try
            para = New cESParams()
            para.SetText(0, "kk", Me._caseKey, False, False)
            ' Mark phase: every picture row of the case starts as not found.
            Me.Dba.ExecSql("update case_pic set state=0 where kk=? ", para)

            ' vas holds one column per picture: sheet id, name, row, column. picCount gives the
            ' number of pictures.
            [Operator].GetPics(vas, picCount)

            Dim i As Integer
            Dim updPara As New cESParams()
            Dim sql As String = "update case_pic set state=1,r=?,c=? where kk=? and sh=? and name=?"
            For i = 0 To picCount - 1
                updPara.SetInt(0, "r", vas(2, i), False)
                updPara.SetInt(1, "c", vas(3, i), False)
                updPara.SetText(2, "kk", Me._caseKey, False, False)
                updPara.SetInt(3, "sh", vas(0, i), False)
                updPara.SetText(4, "name", vas(1, i), False, False)
            Next

            Me.Dba.ExecSql(sql, updPara)

            ' Rows still at state 0 belong to pictures no longer found in the sheet.
            sql = "select p.name,p.rtfId,rf.rttid,p.r,p.c,p.sh from case_pic p,es_v_rtfs rf where p.state=0 and p.kk=? and p.rtfId=rf.rtfId order by rf.rttid,p.rtfId"
            Using rs As IESRecordset = Me.Dba.ExecQuery(sql, para)
                While Not rs.eof
                    ' A zero sheet, row or column means no position was ever recorded, as
                    ' WriteFieldBlock inserts with r = c = 0. Those rows clear nothing.
                    If rs.Fields(5, 0) <> 0 And rs.Fields(3, 0) <> 0 And rs.Fields(4, 0) <> 0 Then
                        [Operator].ClearRngVal(rs.Fields(5), rs.Fields(3), rs.Fields(3), rs.Fields(4), rs.Fields(4), False, False, True, "", False, False, True)
                    End If
                    rs.MoveNext()
                End While
            End Using

            ' After the sweep, surviving rows are reset to 0, leaving the case ready for the next
            ' mark phase.
            Me.Dba.ExecSql("delete from case_pic where state=0 and kk=? ", para)
            Me.Dba.ExecSql("update case_pic set state=0 where kk=? ", para)

            Return True

        Catch ex As Exception
            [Error].SetError(ex, -1)
            Return False
        End Try

    End Function

#End Region

#Region "超链记录"

    Private Sub ResolveLinkTarget(ByRef picName As String, Optional ByRef linkFileName As String = "", Optional ByRef dispName As String = "")

        If String.IsNullOrEmpty(picName) Then
            Return
        End If

        ' The test is a case-insensitive substring match anywhere in the name, not only at the
        ' start.
        If InStr(LCase(picName), "http") > 0 Or InStr(LCase(picName), "ftp:") > 0 Or InStr(LCase(picName), "mailto:") > 0 Then
            dispName = picName
            linkFileName = "@URL"
            Return
        End If

        Dim pos As Integer = InStrRev(picName, "\")
        Dim pos2 As Integer = InStrRev(picName, "/")
        Dim path As String = ""
        dispName = ""
        ' When both separators occur, the backslash decides the display name and separator.
        If pos = 0 And pos2 = 0 Then
            dispName = picName
        ElseIf pos <> 0 Then
            dispName = Mid(picName, pos + 1)
            path = "\"
        ElseIf pos2 <> 0 Then
            dispName = Mid(picName, pos2 + 1)
            path = "/"
        Else
            dispName = Mid(picName, pos + 1)
            path = "\"
        End If

        Dim kkPath As String = DBHelper.GetKKWkDir(SharedState.ConnectionState, "")
        ' With kkPath "D:\work\kk", "..\docs\a.pdf" strips one directory and becomes
        ' "D:\work\docs\a.pdf". Each pass drops everything up to and including the first marker.
        Dim pos3 As Integer = InStr(1, picName, ".." & path)
        If pos3 > 0 Then
            Dim pos4 As Integer
            While pos3 > 0
                pos4 = InStrRev(kkPath, "\")
                If pos4 > 0 Then
                    kkPath = Mid(kkPath, 1, pos4 - 1)
                End If
                picName = Mid(picName, pos3 + 3)
                pos3 = InStr(1, picName, ".." & path)
            End While
            picName = kkPath & "\" & Replace(picName, path, "\")
        ElseIf path = "" Then
            ' A name with no separator is placed directly in the working directory. Paths with
            ' separators but no "..", such as absolute ones, stay unchanged.
            picName = kkPath & "\" & picName
        End If

        '	取后辍
        If InStrRev(dispName, ".") > 0 Then
            ' The extension keeps its dot, for example ".pdf". A name without a dot gives an empty
            ' string.
            linkFileName = Mid(dispName, InStrRev(dispName, "."))
        Else
            linkFileName = ""
        End If
    End Sub

#End Region

#Region "结构化单元格常用属性"

    ''' <summary>
    ''' Computes 1-based offsets of the selected cell inside a field's range. Column-style tables
    ''' report their offset in nSAdd_R. Only cross tables set nSAdd_C, and styles not listed leave
    ''' both at 0.
    ''' </summary>
    Private Sub ComputeFillOffsets(ByRef tbField As XlField, ByVal tbStyle As CESEnum_TabStyle, ByVal selRow As Integer, ByVal selCol As Integer, ByRef nSAdd_R As Integer, ByRef nSAdd_C As Integer)
        '求得偏移
        nSAdd_R = 0
        nSAdd_C = 0
        ' Example: with Row1 = 5 and selRow = 7, a row-style table gives nSAdd_R = 3.
        If tbStyle = CESEnum_TabStyle.simple Then
            nSAdd_R = 1
        ElseIf tbStyle = CESEnum_TabStyle.byRow Then
            nSAdd_R = selRow - tbField.CurrentRange.Row1 + 1
        ElseIf tbStyle = CESEnum_TabStyle.byCol Then
            nSAdd_R = selCol - tbField.CurrentRange.Column1 + 1
        ElseIf tbStyle = CESEnum_TabStyle.cross Then
            nSAdd_R = selRow - tbField.CurrentRange.Row1 + 1
            nSAdd_C = selCol - tbField.CurrentRange.Column1 + 1
        End If
    End Sub

    ''' <summary>
    ''' Reads one cell of the field. A simple-style table reads the field's whole range. Row-style
    ''' pairs the given row with the field's column, column-style pairs the field's row with the
    ''' given column, and other styles use ar1 and ac1 unchanged.
    ''' </summary>
    Friend Function ReadFieldValue(ByRef xlField As XlField, ByVal tbStyle As CESEnum_TabStyle, ByVal ar1 As Integer, ByVal ac1 As Integer) As Object

        If tbStyle = CESEnum_TabStyle.simple Then
            Return Me.ReadRangeValue(xlField.CurrentRange, True, False, "")
        End If

        Dim rng As XlRange = New XlRange
        Dim ar As Integer = ar1
        Dim ac As Integer = ac1
        If tbStyle = CESEnum_TabStyle.byRow Then
            ac = xlField.CurrentRange.Column1
        ElseIf tbStyle = CESEnum_TabStyle.byCol Then
            ar = xlField.CurrentRange.Row1
        ElseIf tbStyle = CESEnum_TabStyle.cross Then
        End If

        rng.SetRng(ar, ac, ar, ac, xlField.CurrentRange.sheetIdx)
        Return Me.ReadRangeValue(rng, True, False, "")

    End Function

#End Region

#Region "高速保存域内容"

    ''' <summary>
    ''' Writes a block of records for one table and inserts them in a single InsertTable call. vals
    ''' is either one-dimensional (one value per record) or two-dimensional (key index, record
    ''' index). Unless bApp is set, the case's existing rows are deleted first.
    ''' </summary>
    Private Sub WriteFieldBlock(ByRef xltb As XlTable, ByRef keyNames() As String, ByRef vals As Object, ByVal iRowCnt As Integer, Optional ByVal bAddNew As Integer = 0, Optional ByVal nFldDir As CesEnum_FillDirect = 0, Optional ByVal bApp As Boolean = False)

        ' Zero means unset for both the starting row number and the starting column number; each
        ' defaults to 1.
        If iRowCnt = 0 Then
            iRowCnt = 1
        End If

        If bAddNew = 0 Then
            bAddNew = 1
        End If
        Dim pic_dir As String = ""
        Dim para As cESParams = New cESParams
        Dim xlfld As XlField
        Dim i As Integer
        Dim j As Integer
        Dim u0 As Integer = UBound(keyNames)
        ' The last dimension indexes records, so cc is the record count minus one.
        Dim enr As Integer = vals.rank
        Dim cc As Integer = UBound(vals, enr)

        Dim tabName As String = xltb.LocalName

        If Not bApp Then
            Dim tempPara As New cESParams()
            tempPara.SetText(0, "kk", Me._caseKey, False, False)
            Me.Dba.DeleteTable(tabName, tempPara)
        End If

        Dim str As String
        Dim value As Object
        Dim picPath As String = ""
        For i = 0 To cc
            para.SetText(0, "kk", Me._caseKey, False, False)

            ' Example: with iRowCnt = 3, vertical filling gives rn 3, 4, 5, and horizontal filling
            ' keeps rn = 3 for every record.
            para.SetInt(1, "rn", IIf(nFldDir = CesEnum_FillDirect.horiz, iRowCnt, iRowCnt + i), False)

            For j = 0 To u0
                str = keyNames(j)
                xlfld = xltb.Item(str)

                If xlfld Is Nothing Then
                    ' A key name without a matching field aborts the whole block with error -1.
                    Err.Raise(-1, , "iRtfRng为null,文件以字段形式存在")
                End If

                If enr = 1 Then
                    value = vals(i)
                Else
                    value = vals(j, i)
                End If
                If xlfld.BaseType = CESEnum_BaseType.图片 Then
                    If Not String.IsNullOrEmpty(value) Then
                        pic_dir = ""
                        picPath = SharedState.ServerManager.picToLocal(value, 1)
                        If picPath <> "" Then
                            ' The type is the extension including its dot; "C:\p\a.png" gives
                            ' ".png".
                            pic_dir = Right(picPath, Len(picPath) - InStrRev(picPath, ".") + 1)
                        End If
                        ' The row starts with state 1 and no position; SaveCasePictures fills in r
                        ' and c later.
                        Dim sql As String = "insert into case_pic(kk,no,state,name,type,path,RtfId,sh,r,c)"
                        sql = sql & " values (?,'',1,?,?,?,?,?,0,0)"
                        Dim picPara As New cESParams()
                        picPara.SetText(0, "kk", Me._caseKey, False, False)
                        picPara.SetText(1, "name", CStr(value), False, False)
                        picPara.SetText(2, "type", pic_dir, False, False)
                        picPara.SetText(3, "path", picPath, False, False)
                        picPara.SetInt(4, "RtfId", xlfld.fldId, False)
                        picPara.SetInt(5, "sh", xlfld.sheetId, False)
                        Me.Dba.ExecSql(sql, picPara)

                        ' When the picture could not be localized, the field column is stored
                        ' empty.
                        If picPath = "" Then
                            value = Nothing
                        End If
                    End If
                End If
                If xlfld.BaseType = CESEnum_BaseType.附件 Then
                    If Not String.IsNullOrEmpty(value) Then
                        pic_dir = ""
                        picPath = SharedState.ServerManager.picToLocal(value, 2)
                        Dim dispName As String = "", attName As String = picPath, a As Integer = InStrRev(picPath, "\")
                        ' attName becomes the text after the last backslash, or the whole path if
                        ' there is none.
                        If a >= 0 And a < Len(picPath) Then
                            attName = Mid(picPath, a + 1)
                        End If
                        ' picPath is resolved in place, pic_dir receives the extension or "@URL",
                        ' and dispName receives the file name.
                        ResolveLinkTarget(picPath, pic_dir, dispName)
                        ' The leading value plus one separator character is dropped; value "abc"
                        ' turns "abc_report.pdf" into "report.pdf".
                        If InStrRev(attName, value) > 0 Then
                            attName = Mid(attName, Len(value) + 2)
                        End If
                        Dim sql As String = "insert into case_link(kk,state,name,type,rtfId,path,r,display,fileName,sh)"
                        sql = sql & " values (?,1,?,?,?,?,0,?,?,?)"
                        Dim linkPara As New cESParams()
                        linkPara.SetText(0, "kk", Me._caseKey, False, False)
                        linkPara.SetText(1, "name", CStr(value), False, False)
                        linkPara.SetText(2, "type", pic_dir, False, False)
                        linkPara.SetInt(3, "rtfId", xlfld.fldId, False)
                        linkPara.SetText(4, "path", picPath, False, False)
                        linkPara.SetText(5, "display", attName, False, False)
                        linkPara.SetText(6, "fileName", dispName, False, False)
                        linkPara.SetInt(7, "sh", [Operator].activeSheetId, False)
                        Me.Dba.ExecSql(sql, linkPara)
                    End If
                End If
                ' Field columns follow kk and rn, so key j goes to parameter position j + 2.
                DBHelper.SetColObject(para, str, value, ToDataType(xlfld.BaseType), False, Nothing, False, j + 2)
            Next

            If xltb.Style = CESEnum_TabStyle.cross Then
                ' Cross tables add a column number after all key columns. Horizontal filling
                ' advances it per record (bAddNew 2 gives 2, 3, 4); otherwise every record gets
                ' bAddNew.
                para.SetInt(u0 + 3, "cn", IIf(nFldDir = CesEnum_FillDirect.horiz, bAddNew + i, bAddNew), False)
            End If

        Next

        Me.Dba.InsertTable(tabName, para)
    End Sub

#End Region

End Class
