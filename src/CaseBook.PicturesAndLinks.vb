' Restores pictures, hyperlinks and cell formats that were staged per case in the local tables
' case_format, case_pic and case_link (keyed by _caseKey) back onto workbook cells, then deletes
' or resets those staging rows. Each restore routine reads the rows for the case and resolves the
' stored field id through _tables.GetFld. For simple-style tables it moves the target to the
' field's current top-left cell, and it hands the cell work to [Operator]. Picture restoring can
' also decode 2D barcode images, spread the split values over the bound fields and gather triggers
' that FlushPending consumes. PlaceDelimitedValues splits a "|"-joined path list across a byRow or
' byCol table.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports ESClient10.SmartInput
Imports System.Data.OleDb
Imports Excel = Microsoft.Office.Interop.Excel
Imports VBIDE = Microsoft.Vbe.Interop
Imports EsBarcode
Imports ChnCharInfo
Imports ChnSegment
Imports ESClient10.WebService.RtWS
Imports ESDbRead
Imports ESPubWebService
Imports Newtonsoft.Json
Imports CommonNfs

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' Applies each stored format row for the case that has a non-zero rtfId, non-empty data and a
    ''' resolvable field through [Operator].setFldFormat, then deletes every case_format row for the
    ''' case. The result is True on each path. When BTLD is set and the field's table is simple, the
    ''' field's current top-left cell replaces the stored r and c.
    ''' </summary>
    Private Function ApplyFormats(Optional ByVal BTLD As Boolean = False) As Boolean
        Dim pa As CLDBCommon.cESParams
        pa = New CLDBCommon.cESParams()
        pa.SetText(0, "kk", _caseKey)
        Dim Rs As CLDBCommon.IESRecordset = Dba.ExecQuery("select sh,r,c,data,rtfId,_ROWID_ as rowId from case_format where kk=?", pa)
        Using (Rs)
            ' With no rows there is nothing to apply or delete, so the DeleteTable call is
            ' skipped.
            If (Rs.eof) Then
                ApplyFormats = True
                Exit Function
            End If

            Dim sh As Integer
            Dim r As Integer
            Dim c As Integer
            Dim rtfId As Integer
            Dim dat As String
            While (Not Rs.eof)
                sh = Rs.Fields("sh")
                r = Rs.Fields("r")
                c = Rs.Fields("c")
                rtfId = Rs.Fields("rtfId")
                dat = Rs.Fields("Data")
                ' Rows with rtfId 0 are never applied but are still removed by the delete after
                ' the loop.
                If (rtfId <> 0) Then
                    If (dat = "") Then
                        Rs.MoveNext()
                        Continue While
                    End If
                    Dim F As ESClient10.XlField
                    F = _tables.GetFld(rtfId)
                    If (F Is Nothing) Then
                        Rs.MoveNext()
                        Continue While
                    End If
                    If (BTLD = True) Then
                        Dim tbl As ESClient10.XlTable
                        tbl = F.Parent
                        If (tbl.Style = ESClient10.CESEnum_TabStyle.simple) Then
                            r = F.CurrentRange.Row1
                            c = F.CurrentRange.Column1
                        End If
                    End If
                    Call [Operator].setFldFormat(sh, r, c, dat)
                End If
                Rs.MoveNext()
            End While
            ' The delete covers every row for kk, including skipped ones, so a format that could
            ' not be applied is discarded rather than kept for a later call.
            Dba.DeleteTable("case_format", pa)
        End Using
        ApplyFormats = True
    End Function
    ''' <summary>
    ''' Passes restorePicDirect as True and the other flags as False, so triggers gathered during
    ''' barcode decoding are flushed at the end.
    ''' </summary>
    Public Function RefreshPictures(Optional ByVal b2DBarcode As Boolean = False) As Boolean
        RefreshPictures = ReloadPictures(b2DBarcode, False, False, False, True)
    End Function
    ''' <summary>
    ''' Places every pending (state=1) case_pic row of the case on its cell and writes the picture
    ''' name and the two values returned by AddPicture back into the row. Cleanup then deletes
    ''' pending rows without a position or path and sets state 0 on all rows of the case, so a later
    ''' call only sees rows added afterwards. Returns True whenever it completes.
    ''' </summary>
    Private Function ReloadPictures(Optional ByVal b2DBarcode As Boolean = False, _
    Optional ByVal addToTempFiles As Boolean = False, Optional ByVal addPicPathToBind As Boolean = False, Optional ByVal setSignRcId As Boolean = False, _
    Optional ByVal restorePicDirect As Boolean = True) As Boolean
        Dim sql As String
        Dim picModifyId As Integer
        Dim picModifyType As Integer
        ' AllSn, AllPic, picPathkey and PicPath are filled by DecodeBarcode through
        ' CollectTriggers and handed to FlushPending at the end. Note that the local AllSn goes
        ' into DecodeBarcode's AllRelTo slot, while bsignByTab goes into its barcode-cache slot.
        Dim AllSn As New Dictionary(Of String, String)
        Dim AllPic As New Dictionary(Of String, String)
        Dim picPathkey As String = ""
        Dim PicPath As String = ""
        ' Bounding rectangle of the cells that received decoded barcodes; Row1 = 0 marks it as
        ' still empty.
        Dim oldShapes As New ESClient10.XlRange
        Dim pa As CLDBCommon.cESParams
        pa = New CLDBCommon.cESParams()
        pa.SetText(0, "kk", _caseKey)
        Dim Rs As CLDBCommon.IESRecordset = Dba.ExecQuery("select sh,r,c,path,haveThumbnail,thumbnailPath,rtfId,_ROWID_ as rowId from case_pic where kk=? and state=1", pa)

        Using (Rs)
            ' With no pending rows the loop is skipped, but cleanup and the optional flush still
            ' run.
            If (Rs.eof) Then
                GoTo l1
            End If
            ' In barcode mode with SaveFile set, all existing pictures are removed first so that
            ' re-adding them does not duplicate shapes.
            If (b2DBarcode And _formulaSettings.SaveFile) Then
                [Operator].deletePics()
            End If

            Dim parms As New CLDBCommon.cESParams
            Dim PicFileName As String = "", ret As Boolean
            Dim signPic As String
            Dim bsignByTab As Dictionary(Of String, ESStd2dBarCode) = New Dictionary(Of String, ESStd2dBarCode)
            Dim parmswitch As New CLDBCommon.cESParams
            Dim Rs2 As CLDBCommon.IESRecordset = Nothing
            Dim separateByTab As Boolean
            While Not Rs.eof
                Dim linkedFld As ESClient10.XlField
                Dim sh As Integer = Rs.Fields("sh")
                Dim r As Integer = Rs.Fields("r")
                Dim C As Integer = Rs.Fields("c")
                Dim rtfId As Integer = Rs.Fields("rtfId")
                Dim rowId As String = Rs.Fields("rowId")
                ' The thumbnail path is preferred when the row says a thumbnail exists.
                Dim haveThumbnail As Boolean = Rs.Fields("haveThumbnail")
                If (haveThumbnail) Then
                    signPic = Rs.Fields("thumbnailPath")
                Else
                    signPic = Rs.Fields("path")
                End If
                ' Rows without a row position or picture path are skipped. Those with r = 0 or
                ' empty paths are then deleted by the cleanup.
                If (r <= 0 Or Len(signPic) = 0) Then
                    GoTo l2
                End If

                ' A missing field id is recovered by looking up the field whose rectangle on this
                ' sheet contains the stored r and c. If nothing matches, rtfId stays 0.
                If rtfId = 0 Then
                    '获取单位rtfId位置
                    parms.Clear()
                    parms.SetText(0, "rtId", Path, False)
                    parms.SetInt(1, "sh", sh, False)
                    parms.SetInt(2, "r", r, False)
                    parms.SetInt(3, "c", C, False)
                    sql = "select rtfId from ES_v_rtfs where rtId=? and sheetId=? and ? between RF and RT and ? between CF and CT "
                    Rs2 = Dba.ExecQuery(sql, parms)
                    Using (Rs2)
                        If Not Rs2.eof Then
                            rtfId = Rs2.Fields(0)
                        End If
                    End Using
                End If
                linkedFld = _tables.GetFld(rtfId)
                If (linkedFld Is Nothing) Then
                    GoTo l2
                End If

                ' Only picture-type fields are placed. Other rows just advance and are set to
                ' state 0 by the cleanup.
                If (linkedFld.BaseType = CESEnum_BaseType.tPic) Then
                    separateByTab = False
                    Dim Tbl As ESClient10.XlTable = linkedFld.Parent
                    ' In a simple table the picture snaps to the field's current top-left cell.
                    ' separateByTab records the move so that the new r and c are persisted below.
                    If (Tbl.Style = ESClient10.CESEnum_TabStyle.simple) Then
                        If (r <> linkedFld.CurrentRange.Row1) Or (C <> linkedFld.CurrentRange.Column1) Then
                            r = linkedFld.CurrentRange.Row1
                            C = linkedFld.CurrentRange.Column1
                            separateByTab = True
                        End If
                    ElseIf (Tbl.Style = ESClient10.CESEnum_TabStyle.byRow Or Tbl.Style = ESClient10.CESEnum_TabStyle.byCol) Then
                        ' In row or column tables the stored cell is shifted by how far the
                        ' field's origin moved from its design origin. Example: Rf = 5, current
                        ' Row1 = 8, stored r = 6 gives r = 6 - (5 - 8) = 9, which keeps the
                        ' picture one row below the field's first row.
                        If (setSignRcId Or (linkedFld.isSignature And Not b2DBarcode)) Then
                            Dim R2 As ESRtField = RtTables.FindFld(rtfId)
                            If (R2.Rf <> linkedFld.CurrentRange.Row1 Or R2.Cf <> linkedFld.CurrentRange.Column1) Then
                                r = r - (R2.Rf - linkedFld.CurrentRange.Row1)
                                C = C - (R2.Cf - linkedFld.CurrentRange.Column1)
                                separateByTab = True
                            End If
                        End If
                    End If
                    ' For signature fields bound through addPicPathToBind, the field display is
                    ' refreshed instead of placing a picture, unless the field is already pending.
                    If (addPicPathToBind AndAlso linkedFld.StdType = CESEnum_StdType.RcTbSignature AndAlso Not Me.ContainsPendingFld("F" + linkedFld.fldId.ToString)) Then '添加签名图片控件绑定图片内码
                        Call Me.ShowDataOnFields("T" + CStr(Tbl.TabId) + ":F" + linkedFld.fldId.ToString(), True, False, False)
                    ElseIf (r <> 0) Then
                        ' Barcode decoding runs only outside barcode mode and for fields that opt
                        ' in for all picture fields. A failed decode skips the row, so no picture
                        ' is added and the row is not updated.
                        If (Not b2DBarcode AndAlso Uses2dBarcode(linkedFld)) Then
                            If (Not DecodeBarcode(signPic, r, C, linkedFld, bsignByTab, AllSn, picPathkey, AllPic, PicPath, "")) Then GoTo l2
                            ' The first decoded cell starts the rectangle. Later cells on the same
                            ' sheet widen it, and cells on other sheets leave it unchanged.
                            ' Example: (4,2) then (7,1) gives Row1 = 4, Column1 = 1, and a Row2 of
                            ' at least 7.
                            If oldShapes.Row1 = 0 Then
                                oldShapes.SetRng(r, C, -1, -1, linkedFld.sheetId)
                            ElseIf (linkedFld.sheetId = oldShapes.sheetIdx) Then
                                With oldShapes
                                    .Row1 = ReportHelpers.MinOf(.Row1, r)
                                    .Column1 = ReportHelpers.MinOf(.Column1, C)
                                    .Row2 = ReportHelpers.MaxOf(.Row2, r)
                                    .Column2 = ReportHelpers.MaxOf(.Column2, C)
                                End With
                            End If
                        End If
                        ' ret is False only when rtfId appears in HiddenFields; it is passed to
                        ' AddPicture.
                        ret = IsSheetIncluded(rtfId)
                        Dim just2DBarCode As Boolean = False
                        If linkedFld.StdType = CESEnum_StdType.Sn_2DBarCode Then
                            just2DBarCode = True
                        End If
                        ' File properties are applied only outside barcode mode.
                        If (Not b2DBarcode) Then
                            ApplyFileProperties(linkedFld, sh, r, C, signPic, "")
                        End If
                        WatchLinkFile(linkedFld, signPic)

                        ' The values left in PicFileName, picModifyId and picModifyType after this
                        ' call are what the update below stores as name, w and h.
                        [Operator].AddPicture(sh, r, C, signPic, PicFileName, ret, just2DBarCode, linkedFld.fld2dBarcodeType, (linkedFld.StdType <> CESEnum_StdType.RcTbSignature), picModifyId, picModifyType)
                        If addToTempFiles Then
                            TempFiles.Add(signPic)
                        End If
                        sql = "update case_pic set name=?,w=?,h=?"
                        ' r and C are integers, so they are appended as text, and only when the
                        ' cell moved.
                        If (separateByTab) Then
                            sql += ",r = " + r.ToString() + ",c = " + C.ToString()
                        End If
                        sql += " where kk=? and rowid=?"
                        ' parmswitch is reused for every row; all five slots are overwritten
                        ' before each update.
                        parmswitch.SetText(0, "name", PicFileName)
                        parmswitch.SetInt(1, "w", picModifyId)
                        parmswitch.SetInt(2, "h", picModifyType)
                        parmswitch.SetText(3, "kk", _caseKey)
                        parmswitch.SetText(4, "ROWID", rowId)
                        Dba.ExecSql(sql, parmswitch)
                    End If
                End If

l2:
                Rs.MoveNext()
            End While
        End Using
l1:
        '删除图片
        sql = "delete from case_pic where kk = ? and state = 1 and (r = 0 or (path = '' and thumbnailPath = ''))"
        Dba.ExecSql(sql, pa)
        sql = "update case_pic set state=0 where kk=?"
        Dba.ExecSql(sql, pa)
        If (restorePicDirect) Then
            FlushPending(AllSn, picPathkey, AllPic, PicPath, True, oldShapes, True)
        End If
        ReloadPictures = True
    End Function

    ''' <summary>
    ''' HiddenFields is a comma list of field ids. Wrapping both sides in commas forces whole-id
    ''' matches. Example: with "12,345", rtfId 34 searches ",34," in ",12,345," and returns True,
    ''' while rtfId 12 is found and returns False. An empty list includes everything.
    ''' </summary>
    Private Function IsSheetIncluded(ByVal rtfId As Integer) As Boolean
        If (Len(HiddenFields) = 0) Then
            IsSheetIncluded = True
        Else
            IsSheetIncluded = InStr(1, "," + HiddenFields + ",", "," + rtfId.ToString() + ",") <= 0
        End If
    End Function
    ''' <summary>
    ''' For every link-type field of every table, clears links over the field's current rectangle on
    ''' that table's sheet. Both collections are indexed from 1.
    ''' </summary>
    Private Sub DeleteAllLinks()
        Dim i, d, c As Integer
        Dim xlTbl As ESClient10.XlTable
        For i = 1 To _tables.Count()
            xlTbl = _tables.Item(i)
            d = xlTbl.SheetId
            For c = 1 To xlTbl.FieldNum()
                If (xlTbl.Item(c).BaseType = CESEnum_BaseType.tLink) Then
                    Dim rng As ESClient10.XlRange = xlTbl.Item(c).CurrentRange
                    Call [Operator].deleteLinks(d, rng.Row1, rng.Row2, rng.Column1, rng.Column2)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Removes the picture from the sheet, then the case_pic row whose name, sheet, row and column
    ''' all match.
    ''' </summary>
    Public Sub DeletePicture(ByVal picname As String, ByVal sheetIndex As Integer, ByVal r As Integer, ByVal c As Integer)
        SharedState.[Operator].deletePic(picname, sheetIndex, r, c)
        Dim sql As String
        sql = "delete from case_pic where kk=? and name=? and sh=? and r = ? and c = ?"
        Dim parms As CLDBCommon.cESParams
        parms = New CLDBCommon.cESParams()
        parms.SetText(0, "kk", _caseKey)
        parms.SetText(1, "name", picname)
        parms.SetInt(2, "sh", sheetIndex)
        parms.SetInt(3, "r", r)
        parms.SetInt(4, "c", c)
        Dba.ExecSql(sql, parms)
    End Sub
    ''' <summary>
    ''' Link counterpart of ReloadPictures: places pending case_link rows through AddLink, then
    ''' deletes rows without a position or path and marks the rest of the case as done. Returns True
    ''' whenever it completes.
    ''' </summary>
    Private Function ApplyLinks(Optional ByVal bDeleteLinks As Boolean = False, Optional ByVal IsClickMouse As Boolean = False) As Boolean
        Dim sql As String
        Dim parms As New CLDBCommon.cESParams
        parms.SetText(0, "kk", _caseKey)
        Dim Rs As CLDBCommon.IESRecordset = Dba.ExecQuery("select * from case_link where kk=? and state = 1", parms)
        Using Rs
            If (Rs.eof) Then
                GoTo l1
            End If
            If (bDeleteLinks And _formulaSettings.SaveFile) Then
                DeleteAllLinks()
            End If
            Dim lock As Integer
            Dim r As Integer
            Dim c As Integer
            Dim sh As Integer
            Dim linkPath As String
            Dim display As String
            Dim rtfid As Integer
            Dim linkedFld As ESClient10.XlField
            Dim dicShCase As New Dictionary(Of String, Integer)
            Dim tbl As ESClient10.XlTable
            While (Not Rs.eof)
                sh = Rs.Fields("sh")
                r = Rs.Fields("r")
                c = Rs.Fields("c")
                If (r = 0) Then
                    GoTo l2
                End If
                linkPath = Rs.Fields("path")
                display = Rs.Fields("display")
                ' For url-type rows the display text is used as the link target.
                If (Rs.fields("type") = "url") Then
                    linkPath = display
                End If
                rtfid = Rs.Fields("rtfId")
                linkedFld = _tables.GetFld(rtfid)
                If (linkedFld Is Nothing) Then
                    GoTo l2
                End If
                ' Rows whose field is neither link-type nor url are skipped.
                If (Not linkedFld.BaseType = CESEnum_BaseType.tLink And Not linkedFld.isUrl) Then
                    GoTo l2
                End If
                tbl = linkedFld.Parent
                If (tbl.Style = ESClient10.CESEnum_TabStyle.simple) Then
                    r = linkedFld.CurrentRange.Row1
                    c = linkedFld.CurrentRange.Column1
                End If
                ' Checked again because a simple table's current first row may itself be 0.
                If r = 0 Then GoTo l2

                ' In read-only mode each sheet gets one SetRngLocked call on cell (1,1) before its
                ' first link; dicShCase remembers which sheets are done.
                If IsReadOnlyMode AndAlso Not dicShCase.ContainsKey(sh) Then
                    Call Me.[Operator].SetRngLocked(sh, 1, 1, 1, 1, False, True, ESClient10.CESEnum_SetPromptStyleType.No)
                    dicShCase.Add(sh, 0)
                End If
                WatchLinkFile(linkedFld, linkPath)
                ' lock is non-zero only for an editable, unlocked field outside preview, and only
                ' that case selects the ByLockChange prompt style.
                lock = If(IsReadOnlyMode OrElse IsPreview OrElse linkedFld.isLock, 0, 1)
                Me.[Operator].AddLink(sh, r, c, linkPath, display, IsClickMouse, False, 0, 0, IIf(lock <> 0, ESClient10.CESEnum_SetPromptStyleType.ByLockChange, ESClient10.CESEnum_SetPromptStyleType.No))
l2:
                Rs.MoveNext()
            End While
        End Using
l1:

        sql = "delete from case_link where kk=? and state = 1 and (r = 0 or path = '')"
        Dba.ExecSql(sql, parms)
        sql = "update case_link set state = 0 where kk=?"
        Dba.ExecSql(sql, parms)
        ApplyLinks = True
    End Function

    ''' <summary>
    ''' Exports to the local database first, then records sign info keyed "F" plus RtfId, replacing
    ''' any earlier entry for that field and marking it changed. It reads
    ''' _activeField.m_oFldStdList(0), so an active field with at least one standard entry is
    ''' required.
    ''' </summary>
    Public Function AddSignInfo(ByVal RtfId As Integer, ByVal RtId As String, ByVal RttId As Integer, ByVal SignId As Integer) As Boolean
        ExportToLocalDb(False, False)
        If (_signInfos Is Nothing) Then
            _signInfos = New ESSignRcInfos()
        End If
        Dim bindrtfIds As String = _activeField.m_oFldStdList(0).FldSign.BindRtfIds
        Dim aLogInfo As ESSignRcInfo = New ESSignRcInfo()
        aLogInfo.RtfId = RtfId
        aLogInfo.RtId = RtId
        aLogInfo.RttId = RttId
        aLogInfo.SignId = SignId
        aLogInfo.changed = True
        If (_signInfos.ContainsKey("F" + aLogInfo.RtfId.ToString())) Then
            _signInfos.Remove("F" + aLogInfo.RtfId.ToString())
        End If
        _signInfos.Add("F" + aLogInfo.RtfId.ToString(), aLogInfo, 0)
        AddSignInfo = True
    End Function
    ''' <summary>
    ''' Returns the barcode standard for an id, served from d2DBarCodes when cached. On a miss it
    ''' loads the standard from a repository on the shared connection and raises the repository
    ''' error if none is found. Without a dictionary it loads on every call and caches nothing.
    ''' </summary>
    Private Function GetCachedBarCode(ByVal b2DBarcode As Integer, ByRef d2DBarCodes As Dictionary(Of String, ESStd2dBarCode)) As ESStd2dBarCode
        Dim notCached As Boolean
        Dim oRetBarcode As ESStd2dBarCode
        Dim oRepo As New ESStd2dBarCodeRepo()
        If (d2DBarCodes Is Nothing) Then
            notCached = True
        Else
            notCached = Not d2DBarCodes.ContainsKey(b2DBarcode)
        End If
        If (notCached) Then
            oRetBarcode = New ESStd2dBarCode
            oRepo.Connect(SharedState.ConnectionState, "", "")
            oRetBarcode = oRepo.GetOne(b2DBarcode)
            If (oRetBarcode Is Nothing) Then
                Err.Raise(oRepo.ErrNumber, , oRepo.ErrDescription)
            End If
            If (d2DBarCodes IsNot Nothing) Then
                d2DBarCodes.Add(b2DBarcode, oRetBarcode)
            End If
        Else
            oRetBarcode = d2DBarCodes.Item(b2DBarcode)
        End If
        Return oRetBarcode
    End Function
    Private Function DecodeBarcode(ByVal picfilename As String, ByVal r As Integer, ByVal c As Integer, ByRef fld As ESClient10.XlField, _
    Optional ByRef AllSn As Dictionary(Of String, ESStd2dBarCode) = Nothing, Optional ByRef AllRelTo As Dictionary(Of String, String) = Nothing, Optional ByRef pathKey As String = "", _
    Optional ByRef AllPic As Dictionary(Of String, String) = Nothing, Optional ByRef PicPath As String = "", Optional picFilePath As String = "") As Boolean
        '由二维码识别制单数据，恢复时
        If (SharedState.ConnectionState.loginInfo.feature < 2) Then
            ' Below feature level 2 no decoding happens, and the call reports success so the
            ' caller still places the picture.
            Return True
        End If

        Dim setSn As Boolean = False
        Try
            ' setSn is True only if this call unprotected the workbook, and the Finally block
            ' re-protects it only in that case.
            setSn = UnprotectWorkbook(False)
            Dim data As String
            ' A non-empty picFilePath is taken as the decoded text itself and no image is read.
            If (Len(picFilePath) > 0) Then
                data = picFilePath
            Else
                Dim bcHelper As BarcodeHelper = New BarcodeHelper()
                data = bcHelper.DecodeFile(picfilename)
            End If
            If (Len(data) = 0) Then
                Return False
            End If
            Dim b2DBarcode As ESStd2dBarCode = Me.GetCachedBarCode(fld.m_oFldStdList.Item(0).StdId, AllSn)
            Dim arr() As String
            Dim decodeCount As Integer
            Dim newR, newC As Integer
            ' The text is split by the separator of the field's first standard entry. Value i goes
            ' to the i-th binding, and bindings beyond the values are cleared. Example: "A;B" with
            ' three bindings clears the third.
            arr = Split(data, b2DBarcode.SplitChars)
            Dim FldBindCount As Integer = fld.m_oFldIdBinds.Count
            Dim decodeFld As ESClient10.XlField
            decodeCount = UBound(arr) + 1
            If FldBindCount = 0 Then
                Return False
            End If
            For i = 0 To FldBindCount - 1
                decodeFld = _tables.GetFld(fld.m_oFldIdBinds.Item(i).BindRtfId)
                If (decodeFld Is Nothing) Then
                    Continue For
                End If
                Dim baseTbl As ESClient10.XlTable = decodeFld.Parent()
                ' Simple tables use the bound field's own cell. Row-style tables use the picture's
                ' row, and column-style tables use the picture's column. Otherwise headMark
                ' chooses the same way.
                If (baseTbl.Style = ESClient10.CESEnum_TabStyle.simple) Then
                    newR = decodeFld.CurrentRange.Row1
                    newC = decodeFld.CurrentRange.Column1
                ElseIf (baseTbl.Style = ESClient10.CESEnum_TabStyle.byRow) Then
                    newR = r
                    newC = decodeFld.CurrentRange.Column1
                ElseIf (baseTbl.Style = ESClient10.CESEnum_TabStyle.byCol) Then
                    newR = decodeFld.CurrentRange.Row1
                    newC = c
                ElseIf (decodeFld.headMark = 1) Then '按行生成
                    newR = r
                    newC = decodeFld.CurrentRange.Column1
                ElseIf (decodeFld.headMark = 2) Then '按列生成
                    newR = decodeFld.CurrentRange.Row1
                    newC = c
                Else
                    ' An unsupported layout ends the decode with False; bindings written earlier
                    ' in the loop keep their values.
                    Return False
                End If
                If (i + 1 > decodeCount) Then
                    [Operator].SetRangeValue("", decodeFld.sheetId, newR, newC, decodeFld.BaseType, False, False, False, False, False)
                Else
                    [Operator].SetRangeValue(arr(i), decodeFld.sheetId, newR, newC, decodeFld.BaseType, False, False, False, False, False)
                End If
                ' Each written field adds its dependent triggers to the collections that are later
                ' flushed.
                Call CollectTriggers(baseTbl.LocalName, decodeFld, AllRelTo, pathKey, AllPic, PicPath, "")
            Next
            Return True
        Catch ex As Exception
            ' Exceptions are reported and the function then returns False below.
            ESClient10.ErrorControl.EchoError(-1, ex.Message, "decodeBarcode", True, 0)
        Finally
            If (setSn) Then
                ProtectWorkbook(0)
            End If
        End Try
        Return False
    End Function
    ''' <summary>
    ''' True only for a 2D-barcode field whose first standard entry applies to all picture fields; a
    ''' field without standard entries gives False.
    ''' </summary>
    Private Function Uses2dBarcode(ByRef fld As ESClient10.XlField) As Boolean
        If (Not fld.is2dBarcode) Then
            Return False
        End If
        If (fld.m_oFldStdList.Count > 0) Then
            If (fld.m_oFldStdList.Item(0).UseTypeOf2dBarcode = CesEnum_UseTypeOf2dBarcode.UseAllPicFld) Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Restores a picture or link path list onto the active cell and, for several paths, onto
    ''' following cells of a row or column table.
    ''' </summary>
    Friend Sub PlaceDelimitedValues(ByVal picOrLinkPath As String, ByVal picOrLink As ESClient10.CESEnum_PicOrLink, ByVal dataBaseName As String, ByVal AllSn As Boolean)
        '恢复路径字段 附件字段
        Dim patharr() As String
        patharr = picOrLinkPath.Split("|"c)
        Dim PathCount As Integer = patharr.Length
        ' A single path, or a field that accepts several values, gets the whole unsplit string at
        ' position 0,0,0.
        If PathCount = 1 OrElse _activeField.IsMulti Then
            '若为单路径 则恢复第一个路径
            '若控件不包含在按行按列的附件集中，则恢复该单路径
            If picOrLink = ESClient10.CESEnum_PicOrLink.EPic Then
                Call AddPic(picOrLinkPath, 0, 0, 0, dataBaseName, AllSn)
            Else
                AddLink(picOrLinkPath, 0, 0, 0, dataBaseName, "")
            End If
        Else
            '处理多路径(按行 按列) 附件集
            '查找按行集合范围
            Dim newId As Integer
            Dim sh, r, c, _
            PendingR2, PendingR1, PendingC1, PendingC2 As Integer
            '缺省为当前活动单元格
            sh = [Operator].activeSheetId
            r = [Operator].activeRow
            c = [Operator].activeColumn
            Dim Tb As ESClient10.XlTable = ActiveTable
            ' Only byRow and byCol tables are handled; other styles place nothing.
            If (Tb.Style <> ESClient10.CESEnum_TabStyle.byRow And Tb.Style <> ESClient10.CESEnum_TabStyle.byCol) Then
                Exit Sub
            End If
            '获取当前链接表的取值范围
            PendingR1 = Tb.CurrentRange.Row1
            PendingR2 = Tb.CurrentRange.Row2
            PendingC1 = Tb.CurrentRange.Column1
            PendingC2 = Tb.CurrentRange.Column2
            '检查行/列资源
            If (Tb.Style = ESClient10.CESEnum_TabStyle.byRow) Then
                '在纵向位置上的应用
                newId = PendingR2 - r + 1
            ElseIf (Tb.Style = ESClient10.CESEnum_TabStyle.byCol) Then
                '在横向位置上的应用
                newId = PendingC2 - c + 1
            End If
            ' newId counts the cells from the active cell to the table's end. Example: byRow with
            ' Row2 = 10 and r = 8 gives 3 slots. With 5 paths, 2 rows are inserted if the table
            ' can extend; otherwise only the first 3 paths are placed.
            If (newId < PathCount) Then
                '行列资源不够则自动增加
                If (Tb.ExtDownward OrElse Tb.ExtRightward) Then
                    Call InsertRowsOrCols(Tb.Style, sh, IIf(Tb.Style = ESClient10.CESEnum_TabStyle.byRow, r, c), PathCount - newId, Tb, 0, False, False, False, False)
                    newId = PathCount
                End If
            End If
            '恢复数据  第一个路径插入到之前已在活动单元格位置的附件
            For i = 0 To UBound(patharr)
                If (i >= newId) Then Exit For
                If (picOrLink = ESClient10.CESEnum_PicOrLink.EPic) Then
                    ' Row tables step down one row per path and column tables step one column
                    ' right, starting at the active cell.
                    Call AddPic(patharr(i), sh, IIf(Tb.Style = ESClient10.CESEnum_TabStyle.byRow, r + i, r), IIf(Tb.Style = ESClient10.CESEnum_TabStyle.byRow, c, c + i), dataBaseName, AllSn)
                Else
                    Call AddLink(patharr(i), sh, IIf(Tb.Style = ESClient10.CESEnum_TabStyle.byRow, r + i, r), IIf(Tb.Style = ESClient10.CESEnum_TabStyle.byRow, c, c + i), dataBaseName, "")
                End If
            Next
        End If
    End Sub


End Class
