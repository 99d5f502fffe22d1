' Binds picture and link files to fields of a case workbook and keeps one database record per
' bound cell in case_pic or case_link, keyed by the case key, the field id and the cell's row and
' column. AddPic and AddLink share the same sequence. Each resolves the target cell from explicit
' arguments or from the active cell and field, and checks the file against the size limits. It
' then suspends events and workbook protection, places the file through the Operator, writes the
' record, and finally calls WatchLinkFile and ApplyFileProperties. ResolveLocalPath and
' GetLinkPath turn a stored record back into a local path, downloading the file when the record
' holds only a source number. ComputeFileHash returns a lowercase hex MD5 of a plain file, or of
' the concatenated file entries of a zip archive.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports CLDBCommon
Imports EsXlUI
Imports ICSharpCode.SharpZipLib.Zip

Partial Friend Class CaseBook
    Inherits SheetExporterBase


#Region "字段属性"


#Region "图片、链接、字段属性"

    ''' <summary>
    ''' 绑定图片
    ''' </summary>
    ''' <param name="srcFile">外部文件的路径。</param>
    ''' <param name="r">待插入图片的工作表序号</param>
    ''' <param name="c">待插入图片行</param>
    ''' <param name="col">待插入图片列</param>
    ''' <remarks></remarks>
    Friend Sub AddPic(ByVal srcFile As String, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional ByVal col As Integer = 0, Optional ByVal fldname As String = "", Optional ByVal compressCase As Boolean = False)
        Dim m_w, m_h As Integer
        Dim p As cESParams
        Dim IsBarcodeTaskkey, eventsDisabled, unprotected As Boolean
        Dim rangeTriggers, fieldTriggers As Dictionary(Of String, String)
        Dim onFormColIndex, onFormRowIndex, onPageIndex As Integer
        Dim fi As XlField
        Dim cellVal As Object
        Dim m_table As XlTable
        Dim m_Rng As XlRange
        Dim rangeTriggerKeys, picName As String
        Dim picKey As String = ""
        Dim sSql, fieldTriggerKeys, newPath As String

        picName = ""
        fi = Nothing
        ' Any raised error jumps to hErr, which reports it and resumes at Last, so the event and
        ' protection state is restored on every exit path after this point.
        On Error GoTo hErr
        '如果图片过大则不允许绑定。
        If SharedState.Home.CheckFileLimit(srcFile, "pic", fldname) = False Then
            ' Only when the limit check reports error 55604 and the caller passed compressCase is
            ' the image recompressed, into workDir\sesId\ under its original file name (e.g.
            ' workDir\sesId\a.jpg); that copy replaces srcFile for every later step. Any other
            ' limit failure, or a failed compression, is raised with the Home object's own error
            ' number and text.
            If CType(SharedState.Home, ESBaseObj).ErrNumber = 55604 AndAlso compressCase Then
                newPath = SharedState.ConnectionState.loginInfo.workDir & "\" & SharedState.ConnectionState.loginInfo.sesId & "\" & System.IO.Path.GetFileName(srcFile)
                If Not PubFunc.CompressImage(srcFile, newPath, fldname, 1080) Then
                    Err.Raise(CType(SharedState.Home, ESBaseObj).ErrNumber, , CType(SharedState.Home, ESBaseObj).ErrDescription)
                End If
                srcFile = newPath
            Else
                Err.Raise(CType(SharedState.Home, ESBaseObj).ErrNumber, , CType(SharedState.Home, ESBaseObj).ErrDescription)
            End If
        End If

        ' Both calls return whether they actually changed state, and the cleanup under Last reads
        ' these flags, so it only re-enables events or re-protects the workbook when this call was
        ' the one that changed them.
        eventsDisabled = Me.DisableEvents()
        unprotected = Me.UnprotectWorkbook(False)

        ' If any of the three position arguments is zero, the active sheet, row, column and field
        ' are used. Otherwise r is taken as the sheet index, c as the row and col as the column,
        ' and the field covering that cell is looked up.
        If r = 0 Or c = 0 Or col = 0 Then

            onPageIndex = [Operator].activeSheetId
            onFormRowIndex = [Operator].activeRow
            onFormColIndex = [Operator].activeColumn

            fi = _activeField
        Else

            If Not Me.FindField(r, c, col, c, col, fi) Then
                GoTo Last
            End If
            onPageIndex = r
            onFormRowIndex = c
            onFormColIndex = col
        End If
        If fi Is Nothing Then
            GoTo Last
        End If

        ' Only fields of base type Pic accept a picture; a missing field or any other type ends
        ' the call quietly, without an error message.
        If fi.BaseType <> CESEnum_BaseType.Pic Then
            GoTo Last
        End If

        fieldTriggers = New Dictionary(Of String, String)
        rangeTriggers = New Dictionary(Of String, String)
        fieldTriggerKeys = ""
        rangeTriggerKeys = ""
        m_Rng = New XlRange

        ' For fields that use 2D barcodes the image is decoded first, and the decode may fill the
        ' trigger collections. A failed decode stops before the cell or the database is touched.
        If Me.Uses2dBarcode(fi) Then
            If Not Me.DecodeBarcode(srcFile, onFormRowIndex, onFormColIndex, fi, Nothing, fieldTriggers, fieldTriggerKeys, rangeTriggers, rangeTriggerKeys, "") Then
                GoTo Last
            End If
        End If

        ' The cell value holds the name of the picture already placed there. A non-empty value
        ' means that picture is removed first, so the new picture does not stack on an old one.
        cellVal = [Operator].GetCellVal(onPageIndex, onFormRowIndex, onFormColIndex, "")
        If CStr(cellVal) <> "" Then
            [Operator].deletePic(CStr(cellVal), 0, 0, 0)
        End If

        ' Every case_pic row of this case for the same sheet, row and column is deleted before the
        ' insert, so the cell ends up with at most one picture record.
        sSql = "delete from case_pic where kk=? and r = ? and c = ? and sh=?"
        p = New cESParams
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "r", onFormRowIndex)
        p.SetInt(2, "c", onFormColIndex)
        p.SetInt(3, "sh", onPageIndex)
        Dba.ExecSql(sSql, p, Nothing, False, Nothing)

        IsBarcodeTaskkey = False
        ' Fields whose standard type is Barcode tell AddPicture to treat the image as a barcode of
        ' the field's 2D barcode type.
        If fi.StdType = CESEnum_StdType.Barcode Then
            IsBarcodeTaskkey = True
        End If

        ' AddPicture returns the generated picture name in picName and the placed width and height
        ' in m_w and m_h; all three are stored with the record.
        If [Operator].AddPicture(onPageIndex, onFormRowIndex, onFormColIndex, srcFile, picName, True, IsBarcodeTaskkey, fi.fld2dBarcodeType, True, m_w, m_h) Then

            ' While items are being collected, each new picture name is appended to the
            ' comma-separated list in _pendingValue.
            If _collectItems Then
                PubFunc.AppItemToList(picName, _pendingValue, ",", False)
            End If

            ' With no row key, a new case_pic row is inserted with an empty number and state 0,
            ' together with the name, extension, source path, field id, position and size.
            If picKey = "" Then '新增记录

                p = New cESParams
                p.SetText(0, "kk", _caseKey)
                p.SetText(1, "no", "")
                p.SetInt(2, "state", 0)
                p.SetText(3, "name", picName)
                ' Type is the extension with its dot, e.g. "C:\img\a.jpg" gives ".jpg"; a name with no
                ' dot gives "".
                p.SetText(4, "type", System.IO.Path.GetExtension(srcFile))
                p.SetText(5, "path", srcFile)
                p.SetInt(6, "rtfId", fi.fldId)
                p.SetInt(7, "sh", onPageIndex)
                p.SetInt(8, "r", onFormRowIndex)
                p.SetInt(9, "c", onFormColIndex)
                p.SetInt(10, "w", m_w)
                p.SetInt(11, "h", m_h)
                Dba.InsertTable("case_pic", p, Nothing, Nothing, Nothing)
            Else
                ' The update form also resets the thumbnail and storage-location columns to empty
                ' or zero, so the row describes a freshly bound local file.
                sSql = "update case_pic set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?,haveThumbnail=?,thumbnailName=?,thumbnailPath=?,w=?,h=? "
                sSql = sSql & ",saveInto=?,NFSFolderId=?,RelaFolder=?,PhyFileName=?,folderPath=?,Ip=?,port=?,fromNo=? "
                sSql = sSql & " where kk=? and rowId=?"

                p = New cESParams
                p.SetText(0, "name", picName)
                p.SetText(1, "path", srcFile)
                p.SetText(2, "type", System.IO.Path.GetExtension(srcFile))
                p.SetInt(3, "rtfId", fi.fldId)
                p.SetInt(4, "sh", onPageIndex)
                p.SetInt(5, "r", onFormRowIndex)
                p.SetInt(6, "c", onFormColIndex)
                p.SetInt(7, "haveThumbnail", 0)
                p.SetText(8, "thumbnailName", "")
                p.SetText(9, "thumbnailPath", "")
                p.SetInt(10, "w", m_w)
                p.SetInt(11, "h", m_h)

                p.SetInt(12, "saveInto", 0)
                p.SetInt(13, "NFSFolderId", 0)
                p.SetText(14, "RelaFolder", "")
                p.SetText(15, "PhyFileName", "")
                p.SetText(16, "folderPath", "")
                p.SetText(17, "Ip", "")
                p.SetInt(18, "port", 0)
                p.SetText(19, "fromNo", "")

                p.SetText(20, "kk", _caseKey)
                p.SetText(21, "_ROWID_", picKey)
                Dba.ExecSql(sSql, p, Nothing, False, Nothing)
            End If
        End If

        m_table = Nothing
        ' The field is looked up again, this time to obtain its owning table, whose local name
        ' CollectTriggers needs. Triggers gathered earlier during barcode decoding are then
        ' flushed together with this field's own triggers.
        If Not Me.FindField(fi.sheetId, onFormRowIndex, onFormColIndex, onFormRowIndex, onFormColIndex, fi, CESEnum_TabStyle.simple, m_table) Then
            GoTo Last
        End If
        Me.CollectTriggers(m_table.LocalName, fi, fieldTriggers, fieldTriggerKeys, rangeTriggers, rangeTriggerKeys, "")
        Me.FlushPending(fieldTriggers, fieldTriggerKeys, rangeTriggers, rangeTriggerKeys, True, m_Rng, True)

        '执行图片属性绑定。
        Me.WatchLinkFile(fi, srcFile)
        ' The file's property bindings are applied to this cell with an empty display name.
        Me.ApplyFileProperties(fi, onPageIndex, onFormRowIndex, onFormColIndex, srcFile, "")
Last:
        ' Cleanup ignores its own errors, so both restore steps are attempted even if one of them
        ' fails.
        On Error Resume Next
        If eventsDisabled Then
            Me.EnableEvents()
        End If
        If unprotected Then
            Me.ProtectWorkbook(0)
        End If
        Exit Sub
hErr:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add pic", True, False)
        Resume Last
    End Sub

    ''' <summary>
    ''' Returns the local path stored for the picture or link at the given field and cell, or ""
    ''' when no record exists. An empty stored path means the file is held on the server. In that
    ''' case it is fetched into the case work directory by fromNo, falling back to the record's no,
    ''' and the returned map is read under that same key; a missing key leaves the result "".
    ''' </summary>
    Friend Function ResolveLocalPath(ByVal kk As String, ByVal rtfId As Integer, ByVal r As Integer, ByVal c As Integer, ByVal tp As CESEnum_PicOrLink) As String

        Dim fileName As String = ""
        Dim tn As String = CStr(IIf(tp = CESEnum_PicOrLink.EPic, "case_pic", "case_link"))

        Dim sql As String = "select no,path,fromNo from " & tn & " where kk=? and rtfId=? and r = ? and c = ?"
        Dim p As New cESParams
        p.SetText(0, "kk", kk)
        p.SetInt(1, "rtfId", rtfId)
        p.SetInt(2, "r", r)
        p.SetInt(3, "c", c)
        Dim rst As IESRecordset = Dba.ExecQuery(sql, p, Nothing)
        Using rst
            If Not rst.eof Then
                fileName = CStr(rst.fields(1))
                If fileName = "" Then
                    Dim fromNo As String = CStr(rst.fields(2, ""))
                    If String.IsNullOrEmpty(fromNo) Then fromNo = CStr(rst.fields(0))

                    Dim case1 As New ESCasePic
                    Call case1.Connect(SharedState.ConnectionState, "", "")
                    Dim lst As Dictionary(Of String, String)
                    If tp = CESEnum_PicOrLink.EPic Then
                        lst = case1.GetPicsToLocal(fromNo, DBHelper.GetKKWkDir(SharedState.ConnectionState, ""), False)
                        If lst.ContainsKey(fromNo) Then fileName = lst.Item(fromNo)
                    Else
                        lst = case1.GetLinksToLocal(fromNo, DBHelper.GetKKWkDir(SharedState.ConnectionState, ""), Nothing)
                        If lst.ContainsKey(fromNo) Then fileName = lst.Item(fromNo)
                    End If

                End If
            End If

        End Using
        Return fileName

    End Function

    ''' <summary>
    ''' Works like ResolveLocalPath, but only for links, and uses the active field and active cell.
    ''' It returns "" when no field is active or the cell has no case_link record.
    ''' </summary>
    Friend Function GetLinkPath() As String
        Dim p As cESParams
        Dim needRm As Boolean
        GetLinkPath = ""
        If Me._activeField Is Nothing Then
            Exit Function
        End If
        needRm = False
        On Error GoTo hErr

        Dim r As Integer
        Dim c As Integer
        Dim sh As Integer = [Operator].activeSheetId
        r = [Operator].activeRow
        c = [Operator].activeColumn

        Dim rst As IESRecordset
        Dim fromNo As String
        Dim rtPath As String

        '链接是由附件表中的数据判断是壳文件还是原文件。
        Dim sql As String = "select no,path,fromNo from case_link where kk=? and rtfId=? and r = ? and c = ?"

        p = New cESParams
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", _activeField.fldId)
        p.SetInt(2, "r", r)
        p.SetInt(3, "c", c)
        rst = Dba.ExecQuery(sql, p, Nothing)
        Using rst
            If Not rst.eof Then
                rtPath = CStr(rst.fields(1))
                ' An empty path means only a server copy exists. needRm becomes True only when the
                ' record carries a fromNo; it is passed to linkToLocal together with the case key,
                ' PicFolder and the chosen number.
                If rtPath = "" Then
                    fromNo = CStr(rst.fields(2, ""))
                    If String.IsNullOrEmpty(fromNo) Then
                        fromNo = CStr(rst.fields(0))
                    Else
                        needRm = True
                    End If
                    CesControl.ShowWaiting(Localizer.GetText("32507", "正在下载..."), 0, True, 3000)
                    rtPath = SharedState.ServerManager.linkToLocal(_caseKey, PicFolder, fromNo, needRm)
                    ' linkToLocal reports failure through ErrNumber instead of throwing, so a
                    ' non-zero value is raised here to route the error through hErr.
                    If CType(SharedState.ServerManager, ESBaseObj).ErrNumber <> 0 Then
                        Err.Raise(CType(SharedState.ServerManager, ESBaseObj).ErrNumber, , CType(SharedState.ServerManager, ESBaseObj).ErrDescription)
                    End If
                End If
            Else
                rtPath = ""
            End If
        End Using
        GetLinkPath = rtPath
Last:
        On Error Resume Next
        rst = Nothing
        ' The wait message is closed on both the success path and the error path; after an error,
        ' EndWaiting runs in hErr and again here.
        CesControl.EndWaiting()
        Return GetLinkPath

hErr:
        CesControl.EndWaiting()
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "getLinkPath", True, False)
        Resume Last

    End Function

    ''' <summary>
    ''' 添加链接
    ''' </summary>
    ''' <param name="srcFile"></param>
    ''' <remarks></remarks>
    Friend Sub AddLink(ByVal srcFile As String, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0, Optional ByVal col As Integer = 0, Optional ByVal fldname As String = "", Optional ByVal linkDisplay As String = "")

        ' AddLink follows the same steps as AddPic for Link fields. The differences are that there
        ' is no compression fallback, that the display text and link target are resolved first,
        ' and that an existing record is updated in place rather than deleted.
        Dim eventsDisabled, unprotected As Boolean
        Dim baseRow, baseCol As Integer
        Dim p As cESParams
        Dim colIndex, onFormRowIndex, onPageIndex As Integer
        Dim m_fld As XlField
        Dim rst As IESRecordset
        Dim splitIndex As Integer
        Dim displayName, m_fileName, rowId, sql As String
        Dim m_type As String = ""

        displayName = ""
        rowId = ""
        m_fileName = ""
        m_fld = Nothing

        On Error GoTo hErr

        ' Links have no compression fallback: any failed size or limit check is raised at once.
        If SharedState.Home.CheckFileLimit(srcFile, "Link", fldname) = False Then
            Err.Raise(CType(SharedState.Home, ESBaseObj).ErrNumber, , CType(SharedState.Home, ESBaseObj).ErrDescription)
        End If

        If r = 0 Or c = 0 Or col = 0 Then
            onPageIndex = [Operator].activeSheetId
            onFormRowIndex = [Operator].activeRow
            colIndex = [Operator].activeColumn

            m_fld = _activeField
        Else
            If Not Me.FindField(r, c, col, c, col, m_fld) Then
                GoTo Last
            End If
            onPageIndex = r
            onFormRowIndex = c
            colIndex = col
        End If

        If m_fld Is Nothing Then
            GoTo Last
        End If
        If m_fld.BaseType <> CESEnum_BaseType.Link Then GoTo Last

        ' Unlike AddPic, events and protection are changed only after the field checks pass, so
        ' the early exits above leave both untouched.
        eventsDisabled = Me.DisableEvents()
        unprotected = Me.UnprotectWorkbook(False)

        ' A caller-supplied display text wins. Otherwise the display text is the part of srcFile
        ' after the last separator.
        If Not String.IsNullOrEmpty(linkDisplay) Then
            displayName = linkDisplay
        Else
            displayName = srcFile
            ' InStrRev gives 0 when there is no backslash or slash, so Mid returns the whole string,
            ' e.g. "C:\docs\a.pdf" or "/docs/a.pdf" shows "a.pdf". A path ending in one keeps the full path.
            splitIndex = Math.Max(InStrRev(srcFile, "\"), InStrRev(srcFile, "/"))
            If (splitIndex >= 0 And splitIndex < Len(srcFile)) Then
                displayName = Mid(srcFile, splitIndex + 1)
            End If
        End If

        ' ResolveLinkTarget fills m_type and m_fileName from srcFile. m_fileName is stored in both
        ' the name and fileName columns, and m_type in type.
        Call Me.ResolveLinkTarget(srcFile, m_type, m_fileName)

        ' An existing case_link row for this field and cell decides between insert and update, so
        ' repeated links to one cell reuse the same row.
        sql = "select _ROWID_ from case_link where kk=? and rtfId=? and r = ? and c = ?"
        p = New cESParams
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", m_fld.fldId)
        p.SetInt(2, "r", onFormRowIndex)
        p.SetInt(3, "c", colIndex)
        rst = Dba.ExecQuery(sql, p, Nothing)
        Using rst
            If Not rst.eof Then
                rowId = CStr(rst.fields(0))
            End If
        End Using

        If [Operator].AddLink(onPageIndex, onFormRowIndex, colIndex, srcFile, displayName, False, False, 0, 0, CESEnum_SetPromptStyleType.ByLockChange) Then
            Dim m_table As XlTable = m_fld.Parent
            Dim tbStyle As CESEnum_TabStyle = m_table.Style

            ' ComputeFillOffsets turns the cell into base row and column offsets for the field's
            ' table style. The collected entry has the form fldId_baseRow_baseCol; for example,
            ' field 12 at offsets 3 and 1 appends "12_3_1" to _linkNames.
            Me.ComputeFillOffsets(m_fld, tbStyle, onFormRowIndex, colIndex, baseRow, baseCol)
            If _collectItems Then
                Dim txt As String = m_fld.fldId & "_" & baseRow & "_" & baseCol
                PubFunc.AppItemToList(txt, _linkNames, ",", False)
            End If
            If rowId = "" Then
                p = New cESParams
                p.SetText(0, "kk", _caseKey)
                p.SetText(1, "no", "")
                p.SetInt(2, "state", 0)
                p.SetText(3, "name", m_fileName)
                p.SetText(4, "type", m_type)
                p.SetText(5, "path", srcFile)
                p.SetInt(6, "rtfId", m_fld.fldId)
                p.SetInt(7, "sh", onPageIndex)
                p.SetInt(8, "r", onFormRowIndex)
                p.SetInt(9, "c", colIndex)
                p.SetText(10, "display", displayName)
                p.SetText(11, "fileName", m_fileName)
                Dba.InsertTable("case_link", p, Nothing, Nothing, Nothing)
            Else
                sql = "update case_link set name=?,path=?,type=?,rtfId=?,sh=?,r=?,c=?,display = ?,fileName = ? where kk=? and rowId=?"

                p = New cESParams
                p.SetText(0, "name", m_fileName)
                p.SetText(1, "path", srcFile)
                p.SetText(2, "type", m_type)
                p.SetInt(3, "rtfId", m_fld.fldId)
                p.SetInt(4, "sh", onPageIndex)
                p.SetInt(5, "r", onFormRowIndex)
                p.SetInt(6, "c", colIndex)
                p.SetText(7, "display", displayName)
                p.SetText(8, "fileName", m_fileName)
                p.SetText(9, "kk", _caseKey)
                p.SetText(10, "_ROWID_", rowId)
                Dba.ExecSql(sql, p, Nothing, False, Nothing)
            End If
        End If

        '附件属性绑定
        Me.WatchLinkFile(m_fld, srcFile)

        Me.ApplyFileProperties(m_fld, onPageIndex, onFormRowIndex, colIndex, srcFile, displayName)
Last:
        On Error Resume Next
        rst = Nothing
        If eventsDisabled Then
            Me.EnableEvents()
        End If
        If unprotected Then
            Me.ProtectWorkbook(0)
        End If
        Exit Sub
hErr:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "add Link", True, False)
        Resume Last
    End Sub

    ''' <summary>
    ''' 附件字段存在图片（链接）属性绑定时，监控文件的变化
    ''' </summary>
    ''' <param name="f">附件字段信息</param>
    ''' <param name="pathName">文件路径</param>
    ''' <remarks></remarks>
    Private Sub WatchLinkFile(ByVal f As XlField, ByVal pathName As String)
        ' A watcher is started only for a non-empty path on a field whose property bindings
        ' include at least one picture-change, picture-size-change or picture-center-position
        ' binding; other binding types never trigger one.
        Dim handler As New FileWatchHandler
        handler.Owner = Me
        handler.Field = f
        If String.IsNullOrEmpty(pathName) Then Exit Sub
        If f.PropBinds IsNot Nothing Then
            If f.PropBinds.Count = 0 Then Exit Sub
            Dim FSfound As Boolean = False
            Dim FSWatch As FileSystemWatcher

            For Each pb As ESRtFldPropBind In f.PropBinds
                '只有长度，图片中心点位置，监控 图片（链接）属性变化时 才触发更新
                If pb.Type = FldPropType.PicChgPropOf OrElse pb.Type = FldPropType.PicSizeChgPropOf OrElse pb.Type = FldPropType.PicCenterPosOf Then
                    FSfound = True
                    Exit For
                End If
            Next

            If Not FSfound Then Exit Sub

            ' The watcher is limited to the exact file name inside its directory, and its Changed
            ' events go to a handler that carries this workbook and the field.
            FSWatch = New FileSystemWatcher(System.IO.Path.GetDirectoryName(pathName), System.IO.Path.GetFileName(pathName))
            AddHandler FSWatch.Changed, AddressOf handler.OnFileChanged
            FSWatch.EnableRaisingEvents = True
        End If

    End Sub

    ''' <summary>
    ''' 对引用该文件的所有单元格重新执行文件属性绑定
    ''' </summary>
    ''' <param name="f"></param>
    ''' <param name="pathName"></param>
    ''' <remarks></remarks>
    Private Sub RefreshLinkedCells(ByVal f As XlField, ByVal pathName As String)
        ' Re-applies the file properties to every cell of this case whose record for the field has
        ' the same path. A Link field reads case_link and any other base type reads case_pic. All
        ' cells are taken on the field's own sheet.
        Dim p As cESParams
        Dim r, c As Integer
        Dim rs As IESRecordset
        Dim sql As String
        Dim tn As String = CStr(IIf(f.BaseType = CESEnum_BaseType.Link, "case_link", "case_pic"))
        sql = "select r,c  from  " & tn & " where kk=? and rtfId=? and path=? "

        p = New cESParams
        p.SetText(0, "kk", _caseKey)
        p.SetInt(1, "rtfId", f.fldId)
        p.SetText(2, "path", pathName)
        rs = Dba.ExecQuery(sql, p, Nothing)

        Using rs
            While (Not rs.eof)
                r = CInt(rs.fields(0))
                c = CInt(rs.fields(1))
                Me.ApplyFileProperties(f, f.sheetId, r, c, pathName, "")
                rs.MoveNext()
            End While
        End Using

    End Sub

    Public Function ComputeFileHash(ByVal fileName As String, Optional ByVal isZip As Boolean = False) As String
        ' An empty file name returns "" without touching the disk.
        If String.IsNullOrEmpty(fileName) Then
            Return ""
        End If
        Dim hash As Byte()
        Dim sb As StringBuilder
        Dim ms As MemoryStream
        Dim zip As ZipFile
        Dim buffer As Byte()
        Dim count As Integer
        Dim input As Stream
        ' Static makes the MD5 instance get created once and reused by later calls instead of
        ' being recreated on every call.
        Static md5Hasher As MD5 = MD5.Create()

        ' For a zip, the bytes of each file entry are read in the archive's entry order, appended
        ' to one memory stream, and hashed as a whole. Entry names and directory entries do not
        ' affect the result, but the order of the entries does.
        If isZip Then
            zip = New ZipFile(fileName)
            ms = New MemoryStream()
            For Each entry As ZipEntry In zip
                If entry.IsFile Then
                    buffer = New Byte(12040) {}
                    input = zip.GetInputStream(entry)
                    count = input.Read(buffer, 0, buffer.Length)
                    While count > 0
                        ms.Write(buffer, 0, count)
                        count = input.Read(buffer, 0, buffer.Length)
                    End While
                    input.Close()
                End If
            Next
            ms.Position = 0
            hash = md5Hasher.ComputeHash(ms)
            ms.Close()
            zip.Close()
        Else
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' An empty file returns "" rather than the hash of zero bytes, the same result as
                ' an empty file name.
                If fs.Length = 0 Then
                    Return ""
                End If
                hash = md5Hasher.ComputeHash(fs)
                fs.Close()
            End Using
        End If

        ' Each byte becomes two lowercase hex digits, giving a 32-character string; for example,
        ' bytes 0A and FF start the result with "0aff".
        sb = New StringBuilder()
        For Each b As Byte In hash
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes into the fields bound to a file field's property bindings, at the cell matching the
    ''' source cell. Every changed field's triggers are then run in one flush.
    ''' </summary>
    Private Sub SyncPropBindings(ByVal f As XlField, ByVal sheet As Integer, ByVal row As Integer, ByVal col As Integer)
        Dim rangeTriggers, fieldTriggers As Dictionary(Of String, String)
        Dim targetCol, targetRow, targetSheet As Integer
        Dim bindFld As XlField
        Dim curVal As Object
        Dim rng As XlRange
        Dim rangeTriggerKeys, fieldTriggerKeys As String
        Dim newVal As Object
        Dim table As XlTable

        If f.PropBinds IsNot Nothing Then
            If f.PropBinds.Count = 0 Then
                Exit Sub
            End If
            fieldTriggers = New Dictionary(Of String, String)
            rangeTriggers = New Dictionary(Of String, String)
            fieldTriggerKeys = ""
            rangeTriggerKeys = ""

            For Each pb As ESRtFldPropBind In f.PropBinds
                ' The tables are searched in order for a field named "F" plus the bound field id.
                ' Only the first table that has such a field is written for each binding.
                For i As Integer = 1 To _tables.Count()
                    table = _tables.Item(i)
                    bindFld = table("F" & CStr(pb.BindRtfId))
                    If bindFld Is Nothing Then
                        Continue For
                    End If
                    newVal = ""
                    targetSheet = bindFld.sheetId
                    ' The target cell follows the source cell along the table's repeating
                    ' direction. A by-row table uses the given row with the field's own column, a
                    ' by-column table uses the given column with the field's own row, and other
                    ' styles use the start of the field's current range.
                    targetRow = CInt(IIf(table.Style = CESEnum_TabStyle.byRow, row, bindFld.CurrentRange.Row1))
                    targetCol = CInt(IIf(table.Style = CESEnum_TabStyle.byCol, col, bindFld.CurrentRange.Column1))
                    curVal = SharedState.[Operator].getValue2(targetSheet, targetRow, targetCol)
                    ' For size-change bindings, a numeric cell value is read as an OLE Automation
                    ' date before comparing; for example, 45000 becomes a DateTime, which is then
                    ' compared by its string form.
                    If pb.Type = FldPropType.PicSizeChgPropOf AndAlso IsNumeric(curVal) Then
                        curVal = DateTime.FromOADate(CDbl(curVal))
                    End If
                    ' When the current value already equals the new one, the write and its
                    ' triggers are skipped for this binding.
                    If curVal IsNot Nothing AndAlso CStr(curVal) = CStr(newVal) Then
                        Exit For
                    End If
                    SharedState.[Operator].setValue2(targetSheet, targetRow, targetCol, newVal)
                    Me.CollectTriggers(table.LocalName, bindFld, fieldTriggers, fieldTriggerKeys, rangeTriggers, rangeTriggerKeys, "")
                    Exit For
                Next
            Next

            ' All collected triggers are flushed once, with the single source cell on the given
            ' sheet as the range.
            rng = New XlRange
            With rng
                .sheetIdx = sheet
                .Row1 = row
                .Row2 = row
                .Column1 = col
                .Column2 = col
            End With
            Me.FlushPending(fieldTriggers, fieldTriggerKeys, rangeTriggers, rangeTriggerKeys, True, rng, True)
        End If
    End Sub

#End Region

#End Region


End Class
