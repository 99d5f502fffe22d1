' Builds the in-memory sheet table and field definitions for a case from runtime table metadata,
' then writes the values read from the sheet into local database tables keyed by the case key.
' InitTables fills _tables through CopyTableDefinition, which uses IsTableRequired, IsFieldNotNull
' and ResolveControlType to set required flags and control types. ExportToLocalDb walks _tables
' inside a transaction and hands each table to SaveTableRows or WriteTableData. WriteTableData
' clears the case's old rows, gathers values, and inserts them through BatchInsertRows or
' InsertCrossTableCells. BatchInsertRemote sends the same value arrays to a session-prefixed
' remote table and falls back to InsertRowsChunked if the batch call throws. InitTables must run
' first, because every export path reads _tables, FillProp and _caseKey.
Imports ESBasic
Imports ESBasic.Security
Imports ESBasic.Helpers
Imports ESBasic.Parallel
Imports ESBasic.Parallel.Threading
Imports ESBasic.Loggor
Imports ESBasic.ObjectManagement
Imports ES.Xl.AddIn
Imports ES.Xl.AddIn.UI
Imports ESPlus.Rt
Imports ESBasic.Db
Imports System.IO
Imports ESPlus.FileSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESBasic.CmnDialog
Imports ESPlus.Security.FingerPrint
Imports ESBasic.Geometry
Imports ESCommon
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports ESCap
Imports ESPlus.Barcode
Imports ESFramework
Imports ESFramework.WebService
Imports ES.Data.Org
Imports ESPlus.Application.Form
Imports ESPlus.Application.Form.WebService
Imports ESPlus.Global
Imports ESPlus.Application.CapitalModel
Imports ESPlus.Application.ListScheme
Imports ESPlus.Application.Basic
Imports ESPosTagging

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' Returns True once every runtime table is copied into _tables. A cross table becomes three
    ''' entries, and every other table becomes one. Any error records the failure under
    ''' "initTables", returns False, and still clears the local reference at L0.
    ''' </summary>
    Friend Function InitTables() As Boolean
        On Error GoTo Err

        ' Must come before the copy loop, because CopyTableDefinition reads FillProp.Caption and
        ' FillProp.Format to decide which tables and fields are required.
        LoadFillProps()
        RtTables = DataLoader.GetRtTablesLocal(Path)
        Dim tabCount As Integer
        Dim idx As Integer
        Dim t As ESRtTable
        Dim tables As ESRtTables = RtTables
        tabCount = tables.Count
        For idx = 0 To tabCount - 1
            t = tables.Item(idx)
            If t.Style <> CESEnum_TabStyle.cross Then
                Dim xTable As New ESClient10.XlTable
                CopyTableDefinition(xTable, t)
                _tables.Add(xTable)
            Else
                '交叉表需要按照行、列分开
                Dim idxStr() As String = Split("1,2,0", ",")
                Dim i As Integer
                ' Runs once per head mark, in the order 1, 2, 0. For table id 7 this appends T7_1
                ' (rows part, byRow), then T7_2 (columns part, byCol), then T7_0 (the body, still
                ' styled cross). The two header parts therefore precede the body in _tables.
                For i = 0 To UBound(idxStr)
                    Dim xTable As New ESClient10.XlTable
                    CopyTableDefinition(xTable, t, CInt(idxStr(i)))
                    _tables.Add(xTable)
                Next i
            End If
        Next idx

        ' Runs only after the loop has covered every table, so the flags passed here describe the
        ' whole table set rather than a single table.
        tables.HasSpecialFld(HasPictures, _hasSpecialFilters, LockLinkCells, _specialCondition, HasCharts, _fieldIdList, FillPromptEnabled)
        LoadAutoIdTriggers(FillProp.Caption)
        LoadTriggerBarcodes(FillProp.Caption)

        InitTables = True
L0:
        tables = Nothing
        Exit Function
' Any failure in the copy loop also lands here. _tables may then hold only the tables added before
' the error.
Err:
        InitTables = False
        ESClient10.ErrorControl.AssignErr([Error], CInt(Err.Number), Err.Description, "initTables")
        Resume L0
    End Function

    ''' <summary>
    ''' A table is required only when its own Required flag is set. With a page limit (Caption not
    ''' "*"), it also needs at least one field whose id appears in the comma-separated Caption list.
    ''' For example, Caption "12,15" makes a table with field ids 3 and 15 required, but not a table
    ''' with ids 3 and 4. A table with no fields under a page limit is never required.
    ''' </summary>
    Private Function IsTableRequired(ByVal t As ESRtTable) As Boolean
        Dim i As Integer
        If t.Required Then
            If CStr(FillProp.Caption) <> "*" Then
                '页面被限定，则只有这些页面上的字段才是必填的
                Dim FldCount As Integer
                FldCount = t.Fields.Count
                For i = 0 To FldCount - 1
                    If ESClient10.PubFunc.ItemExists(CStr(t.Fields.Item(i).Id), FillProp.Caption, ",") Then
                        IsTableRequired = True
                        Exit Function
                    End If
                Next i
                IsTableRequired = False
            Else
                IsTableRequired = True
            End If
        Else
            IsTableRequired = False
        End If
    End Function

    ''' <summary>
    ''' Copies one runtime table into an XlTable and creates one XlField per included field. It also
    ''' computes the bounding range of all included fields. HMark selects a part of a cross table;
    ''' for other tables it keeps its default of -1 and is ignored.
    ''' </summary>
    Private Sub CopyTableDefinition(ByVal b As ESClient10.XlTable, ByVal t As ESRtTable, Optional ByVal HMark As Integer = -1)

        Dim HasHead As Boolean = (t.Style = CESEnum_TabStyle.cross)
        b.TabId = t.Id
        b.TabName = t.Name

        b.SheetId = t.SheetId
        b.Created = t.Created

        b.Required = IsTableRequired(t)
        ' Only cross-table parts get a local name here, built from the table id and head mark, for
        ' example "T7_1". Field local names are always "F" followed by the field id.
        If HasHead Then
            b.LocalName = "T" & t.Id & "_" & HMark
        End If
        ' HMark 0 keeps the cross style, so ExportToLocalDb later handles it in its cross pass.
        ' HMark 1 and 2 turn into byRow and byCol, so they are written in the first pass.
        If (Not HasHead) Or (HMark = 0) Then
            b.Style = t.Style
        Else
            b.Style = IIf(HMark = 1, ESClient10.CESEnum_TabStyle.byRow, ESClient10.CESEnum_TabStyle.byCol)
        End If
        b.IsCross = (t.Style = CESEnum_TabStyle.cross)

        b.ExtRightward = t.ExtRightward
        b.ExtDownward = t.ExtDownward

        ' Zero marks an unset bound. For example, fields spanning rows 3 to 3 and 4 to 10, both
        ' over columns 2 to 5, give r1=3, c1=2, r2=10 and c2=5.
        Dim r1, c1, r2, c2 As Integer
        r1 = 0 : c1 = 0 : r2 = 0 : c2 = 0

        Dim fldNum As Integer
        fldNum = t.Fields.Count

        Dim fldIdxStr As String = ""
        Dim fldCount As Integer
        Dim m_oFld As ESClient10.XlField
        Dim ESrtIdxStr As ESStd2dBarCode
        Dim repo As ESStd2dBarCodeRepo = Nothing
        For fldCount = 0 To fldNum - 1
            Dim f As ESRtField = t.Fields.Item(fldCount)
            ' For cross tables, a field joins a part only when its HeadMark equals that part's
            ' HMark. Every field of a cross table therefore lands in at most one of its three
            ' parts.
            If Not HasHead OrElse (f.HeadMark = HMark) Then
                m_oFld = New ESClient10.XlField
                m_oFld.Parent = b

                m_oFld.fldId = f.Id
                m_oFld.FldName = f.Name
                m_oFld.LocalName = "F" & f.Id
                m_oFld.BaseType = f.BaseType
                m_oFld.headMark = f.HeadMark
                m_oFld.notNull = IsFieldNotNull(t.Fields.Item(fldCount), FillProp.Caption)
                ' The not-null condition spec is copied only for fields that end up required.
                ' Distinct is copied regardless.
                If m_oFld.notNull Then
                    m_oFld.notNullCondSpec = f.NotNullCond.Spec
                End If
                m_oFld.notNullCondDistinct = f.NotNullCond.Distinct
                m_oFld.m_oFldStdList = f.FldStdList
                m_oFld.m_oFldIdBinds = f.FldIdBinds
                m_oFld.notNullPrompt = f.Prompt
                m_oFld.fillPrompt = f.FillPrompt
                m_oFld.m_oFldLinks = f.FldLinks
                m_oFld.OpCondSpecLinkRt = f.OpCondSpecLinkRt

                m_oFld.LinkType = f.LinkType
                ' For these link types, the field's link settings come from the first FldLinks
                ' entry. FldLinks is therefore expected to hold at least one item whenever this
                ' condition is true.
                If (f.LinkType > 0 AndAlso f.LinkType < Enum_LinkType.Enum_LinkType_Element) OrElse f.LinkType = Enum_LinkType.Enum_LinkType_RoleRt Then
                    Dim rtLink As ESRtFldLink = f.FldLinks.Item(0)
                    m_oFld.linkRtId = rtLink.LinkRtId
                    m_oFld.linkRtName = rtLink.LinkRtName
                    m_oFld.linkUrl = rtLink.LinkToUrl
                    m_oFld.linkPara = rtLink.LinkPara
                    m_oFld.linkEditMode = rtLink.LinkEditMode
                    m_oFld.LinkIgnoreFill = rtLink.LinkIgnoreFill
                    m_oFld.LinkCheckAuth = rtLink.CheckAuth
                    m_oFld.LinkCloseOriCase = rtLink.CloseOriCase
                End If

                m_oFld.StdType = f.StdType
                m_oFld.opCondSpec = f.OpCondSpec
                m_oFld.filterNoMatch = f.FilterNoMatch
                m_oFld.TreeSeparateFill = f.TreeSeparateFill

                m_oFld.StdFilter = f.StdFilter
                m_oFld.StdFilterSpec = f.StdFilterSpec
                m_oFld.StdMia = f.StdMia
                m_oFld.ListFill = f.ListFill
                m_oFld.multiSel = f.MultiSel
                m_oFld.listGrpSpec = f.ListGrpSpec
                m_oFld.stdName = f.StdName

                m_oFld.CheckDescendant = f.CheckDescendant

                Dim fldStdList As ESRtFldStds = f.FldStdList
                '20170928：考虑到交互式列表取数时没有任何描述方面的规则，所以目前xl端类似的形态均取第一项。
                If fldStdList.Count > 0 Then
                    m_oFld.treeRtnType = fldStdList.Item(0).TreeRtnType
                    m_oFld.SortByNode = fldStdList.Item(0).SortByNode
                End If

                m_oFld.isUrl = f.IsUrl
                m_oFld.is2dBarcode = f.Is2dBarcode
                m_oFld.isSignature = f.IsSignature
                If f.Is2dBarcode Then
                    ' The barcode repository is created and connected at most once per call, and
                    ' only when the first 2D-barcode field is met. Tables without such fields
                    ' never open that connection.
                    If (repo Is Nothing) Then
                        repo = New ESStd2dBarCodeRepo()
                        repo.Connect(SharedState.ConnectionState, "", "")
                    End If
                    ESrtIdxStr = repo.GetOne(f.StdId)
                    m_oFld.fld2dBarcodeType = ESrtIdxStr.CodeType
                End If

                m_oFld.NoClear = f.NoClear
                m_oFld.isMerge = f.IsMerge
                m_oFld.MergeDependFld = f.MergeDependFld
                m_oFld.FldSpecial = f.FldSpecial

                ' This flag is only ever set to True here. Once any copied field has NoClear, it
                ' stays set for the rest of the instance's life.
                If f.NoClear Then
                    _hasNoClearField = True
                End If

                m_oFld.InputFingerPrint = f.InputFingerPrint
                m_oFld.RtnTypeOnFpMatched = f.RtnTypeOnFpMatched
                m_oFld.RtnOnFpMatched = f.RtnOnFpMatched
                m_oFld.RtnOnFpMatchFail = f.RtnOnFpMatchFail
                m_oFld.ScopeOfFpMatch = f.ScopeOfFpMatch
                m_oFld.RtfIdForFpMatch = f.RtfIdForFpMatch
                m_oFld.FldMeanForFpMatch = f.FldMeanForFpMatch
                m_oFld.FileSizeLimit = f.FileSizeLimit
                m_oFld.FileExt = f.FileExt
                m_oFld.TimeFmt = f.TimeFmt
                m_oFld.AutoCompress = f.AutoCompress

                ' IsReadOnlyMode overrides every other rule, so in read-only mode every field gets
                ' the read-only control type.
                m_oFld.CtlType = ResolveControlType(f.StdType, f.BaseType, IsReadOnlyMode)
                m_oFld.stdObject = Nothing
                m_oFld.FillLevel = f.L
                m_oFld.sheetId = f.SheetId
                m_oFld.locType = f.LocType
                m_oFld.IsMulti = (f.SpecialBaseType = CESEnum_SpecialBaseType.DataList)
                m_oFld.IgnoreChar = f.IgnoreChar

                m_oFld.DateAutoPopup = f.DateAutoPopup

                m_oFld.PropBinds = f.PropBinds

                m_oFld.InitRng(f.Rf, f.Cf, f.Rt, f.Ct)
                ' Checking for zero first makes the first included field seed the top-left corner.
                ' Later fields can then only lower it.
                If r1 = 0 OrElse f.Rf < r1 Then
                    r1 = f.Rf
                End If
                If c1 = 0 OrElse f.Cf < c1 Then
                    c1 = f.Cf
                End If
                If f.Rt > r2 Then
                    r2 = f.Rt
                End If
                If f.Ct > c2 Then
                    c2 = f.Ct
                End If

                b.AddFld(m_oFld)
                ' Builds the table's comma-separated list of field local names in copy order, for
                ' example "F12,F15", and stores it in FldsList.
                ESClient10.PubFunc.AppItemToList(m_oFld.LocalName, fldIdxStr, ",", False)
            End If
        Next fldCount
        b.FldsList = fldIdxStr
        b.InitRng(r1, c1, r2, c2)
    End Sub

    ''' <summary>
    ''' A field is required when it is NotNull and not an identity, not listed in FillProp.Format,
    ''' and, under a page limit, listed in cat. The final rule then forces any non-identity primary
    ''' key to required, whatever the earlier checks decided.
    ''' </summary>
    Private Function IsFieldNotNull(ByRef f As ESRtField, ByVal cat As String) As Boolean
        '如果自身没有必填，则肯定不是必填
        IsFieldNotNull = (f.NotNull And Not f.IsIdentity)
        If IsFieldNotNull Then
            '如果是自动生成或者预置的PK，则不需要用户填写，则也不必填
            If ESClient10.PubFunc.ItemExists(CStr(f.Id), FillProp.Format, ",") Then
                IsFieldNotNull = False
            End If
        End If

        '其次，如果限定了页面属性，则只有该页面上的字段才是必填的
        If IsFieldNotNull Then
            If cat <> "*" Then
                '页面被限定，则只有这些页面上的字段才是必填的
                If Not ESClient10.PubFunc.ItemExists(CStr(f.Id), cat, ",") Then
                    IsFieldNotNull = False
                End If
            End If
        End If

        ' Applied last so it overrides the page limit and Format exclusions. A non-identity key
        ' field listed in Format still comes out required.
        If f.IsPk And Not f.IsIdentity Then
            IsFieldNotNull = True
        End If
    End Function

    ''' <summary>
    ''' Maps a field's standard and base types to a sheet control type. The checks run in order, so
    ''' the first match wins.
    ''' </summary>
    Private Function ResolveControlType(ByVal StdType As CESEnum_StdType, ByVal BaseType As CESEnum_BaseType, ByVal isReadOnly As Boolean) As ESClient10.CESxlEnum_ctlType
        If isReadOnly Then
            ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlReadOnly
        Else
            ' These standard types are returned as their own value, converted to the control-type
            ' enum. They are tested before any base type, so a tree-standard date field gets the
            ' tree control, not the date control.
            If StdType = CESEnum_StdType.eCnst OrElse
            StdType = CESEnum_StdType.eTree OrElse
            StdType = CESEnum_StdType.eTreeRadio OrElse
            StdType = CESEnum_StdType.eUrl Then
                ResolveControlType = StdType
            ElseIf BaseType = CESEnum_BaseType.eDateTime Then
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlDate
            ElseIf BaseType = CESEnum_BaseType.eUrl Then
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlLink
            ElseIf BaseType = CESEnum_BaseType.ePicture AndAlso StdType <> CESEnum_StdType.eSignature AndAlso StdType <> CESEnum_StdType.eOCR Then
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlPic
            ElseIf StdType = CESEnum_StdType.eDrawPic Then
                ResolveControlType = StdType
            ElseIf StdType = CESEnum_StdType.eOCR Then
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlOCR
            ElseIf StdType = CESEnum_StdType.eSignature Then
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlSignature
            Else
                ResolveControlType = ESClient10.CESxlEnum_ctlType.eXlGeneral
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes every enabled table in _tables to the local database. It returns True only when all
    ''' writes succeed, and it always restores the fill-prompt cell styles on exit. ignoreFldSpecial
    ''' skips everything except simple tables. isForceSync is forwarded to the first pass only.
    ''' </summary>
    Friend Function ExportToLocalDb(Optional ByVal ignoreFldSpecial As Boolean = False, Optional ByVal isForceSync As Boolean = False) As Boolean
        On Error GoTo Err

        Dim hasTrans As Boolean
        Dim idx As Integer
        Dim tabCount As Integer
        tabCount = _tables.Count()

        ' With no tables, the function returns False without touching the database, but L0 still
        ' reapplies the fill-prompt styles.
        If tabCount <> 0 Then
            [Operator].ClearStyleOfFillPromptCell_All()

            ' The transaction is owned here only if none was already open. A caller's transaction
            ' is neither committed nor rolled back by this function.
            hasTrans = Dba.inTrans
            If Not hasTrans Then
                Dba.BeginTrans()
            End If

            '先全部填写简单项
            Dim tab As ESClient10.XlTable
            Dim rng As ESClient10.XlRange
            ' _tables is read with 1-based indexes, but InitTables added entries in order starting
            ' from index 0 of the runtime list.
            For idx = 1 To tabCount
                tab = _tables.Item(idx)
                If tab.Status Then
                    If tab.Style <> ESClient10.CESEnum_TabStyle.cross Then
                        If tab.Style = ESClient10.CESEnum_TabStyle.simple Then
                            If Not SaveTableRows(tab, "", isForceSync) Then
                                ' Jumping to Fail rolls back a transaction opened here and passes
                                ' L0 with False.
                                GoTo Fail
                            End If
                        Else
                            If Not ignoreFldSpecial Then
                                ' The table is written only when ShouldSkipTable returns True. A
                                ' False result moves on to the next table.
                                If Not ShouldSkipTable(tab) Then
                                    Continue For
                                End If
                                rng = Nothing
                                If Not WriteTableData(tab, "", False, rng, False, isForceSync) Then '只有读取单元格时出错才会false
                                    GoTo Fail
                                End If
                            End If
                        End If
                    End If
                End If
            Next idx

            ' Cross-style tables (the head-mark 0 parts) are written only when
            ' ExceedsCrossRowLimit returns True, after all their row and column parts from the
            ' first pass.
            If ExceedsCrossRowLimit() Then
                '再填写交叉表
                For idx = 1 To tabCount
                    tab = _tables.Item(idx)
                    If tab.Status Then
                        If Not ignoreFldSpecial Then
                            If tab.Style = ESClient10.CESEnum_TabStyle.cross Then
                                rng = Nothing
                                If Not WriteTableData(tab, "", False, rng, False, False) Then '只有读取单元格时出错才会false
                                    GoTo Fail
                                End If
                            End If
                        End If
                    End If
                Next idx
            End If

            ' Commits only a transaction this call opened, and only if it is still open.
            If Not hasTrans Then
                If Dba.inTrans Then
                    Dba.CommitTrans()
                End If
            End If

            ExportToLocalDb = True
        End If
L0:
        ' Reached on success, failure and error alike, so the styles cleared at the start are
        ' always put back.
        [Operator].SetStyleOfFillPromptCell_All()
        Exit Function
Fail:
        If Not hasTrans Then
            If Dba.inTrans Then
                Dba.RollbackTrans()
            End If
        End If
        GoTo L0
' An unexpected error records the failure under "xl_2_localDb", rolls back an owned transaction,
' and resumes at L0, so the function still returns False.
Err:
        ExportToLocalDb = False
        ESClient10.ErrorControl.AssignErr([Error], CInt(Err.Number), Err.Description, "xl_2_localDb")
        If Not hasTrans Then
            If Dba.inTrans Then
                Dba.RollbackTrans()
            End If
        End If
        Resume L0
    End Function

    ''' <summary>
    ''' Rewrites one table's local rows for the current case. It deletes them, collects the values
    ''' of enabled fields (all fields, or those named in fldList), inserts them, and updates
    ''' B.MaxRn. It returns False only when an exception is caught and recorded in [Error].
    ''' </summary>
    Friend Function WriteTableData(Optional ByRef B As ESClient10.XlTable = Nothing, Optional ByVal fldList As String = "", Optional ByVal isXlRead As Boolean = False, Optional ByRef rng As ESClient10.XlRange = Nothing, Optional ByVal updateRngFlds As Boolean = False, Optional ByVal isForceSync As Boolean = False) As Boolean
        '返回False表示与数据库交互时出错
        Dim flds() As String
        Dim esParams As CLDBCommon.cESParams
        Dim updateAll As Boolean
        Dim idx As Integer
        Dim insFldNum As Integer
        Dim rowNum As Integer
        Dim fldNum As Integer
        Dim m_oFld As ESClient10.XlField
        Dim strSql As String
        Dim xtabName As String
        Dim isDateString As Boolean
        Try
            xtabName = B.LocalName
            esParams = New CLDBCommon.cESParams
            esParams.SetText(0, "kk", _caseKey, False, False, Nothing)
            ' All rows for the current case key are removed first, so each call replaces the
            ' case's data in this table rather than appending to it.
            Dba.DeleteTable(xtabName, esParams, Nothing, Nothing, Nothing)

            flds = Nothing
            If Len(fldList) = 0 Then
                updateAll = True
                fldNum = B.FieldCount
            Else
                updateAll = False
                flds = Split(fldList, ",")
                fldNum = UBound(flds) + 1
            End If

            If fldNum > 0 Then
                ' The arrays are declared with upper bound fldNum and filled from index 1, so slot
                ' 0 is never used.
                Dim fldValues(fldNum) As Object
                Dim fldInfos(fldNum) As Object

                insFldNum = CInt(IIf(B.Style <> ESClient10.CESEnum_TabStyle.cross, 2, 3))

                If updateAll Then
                    ' With no field list, iteration runs over B.FieldNum, while the arrays were
                    ' sized from B.FieldCount.
                    fldNum = B.FieldNum
                End If

                rowNum = 0
                For idx = 1 To fldNum
                    If updateAll Then
                        m_oFld = B.Item(idx)
                    Else
                        m_oFld = B.Item(flds(idx - 1))
                    End If
                    ' A name in fldList that matches no field raises the R28600 message. The Catch
                    ' block then turns it into a False result.
                    If m_oFld Is Nothing Then
                        Err.Raise(-1, , Localizer.LoadText("R28600"))
                    End If

                    ' rowNum counts enabled fields, so each enabled field takes the next value
                    ' slot. Disabled fields leave no gap, and the slots stay aligned with the
                    ' column lists that BatchInsertRows builds.
                    If m_oFld.Status Then '表示该单元格允许导入
                        rowNum = rowNum + 1
                        isDateString = (m_oFld.BaseType = CESEnum_BaseType.eString)
                        FillRangeValues(m_oFld, fldValues, fldInfos, rowNum, isXlRead, rng, B.Style, isDateString, isForceSync)
                    End If
                Next idx

                If B.Style <> ESClient10.CESEnum_TabStyle.cross Then
                    BatchInsertRows(fldValues, fldInfos, B, fldList, isXlRead, rng, updateRngFlds)
                Else
                    ' Cross bodies use only the first value slot and the first field. That slot
                    ' holds a two-dimensional grid of cells.
                    InsertCrossTableCells(xtabName, fldValues(1), B.Item(1), Dba, updateRngFlds)
                End If

                ' ifnull makes MaxRn 0 when the insert left no rows for this case.
                strSql = "select ifnull(max(rn),0) as maxRn from " & xtabName & " where kk=?"
                Using rcd As CLDBCommon.IESRecordset = Dba.ExecQuery(strSql, esParams, Nothing)
                    B.MaxRn = CInt(rcd.fields(0, 0))
                End Using

                ComputeFileBase64(B, fldList)
            End If

            WriteTableData = True
        Catch ex As Exception
            [Error].SetError(ex, -1)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the collected values through a new local accessor in one batch call. When isXlRead
    ''' is set, rng must not be Nothing, and the write starts at the row offset where rng overlaps
    ''' the table.
    ''' </summary>
    Private Sub BatchInsertRows(ByRef fldValues() As Object, ByRef fldInfos() As Object, ByVal B As ESClient10.XlTable, Optional ByVal fldList As String = "", Optional ByVal isXlRead As Boolean = False, Optional ByRef rng As ESClient10.XlRange = Nothing, Optional ByVal updateAll As Boolean = False)
        Dim flds() As String
        Dim updateAllFlds As Boolean
        Dim dbCreator As CoDBCommonLib_x64.cDBAccessorCreator
        Dim rowCount, beginRow, fldNum As Integer
        Dim db As CoDBCommonLib_x64.IDBAccessor
        Dim m_oFld As ESClient10.XlField
        Dim tabRng As ESClient10.XlRange = B.CurrentRange.Clone()
        ' Clips the table range to rng along the table's direction only. For example, table rows 5
        ' to 20 and rng rows 8 to 30 give rows 8 to 20.
        If isXlRead AndAlso rng.sheetIdx = tabRng.sheetIdx Then
            If B.Style = ESClient10.CESEnum_TabStyle.byRow Then
                tabRng.Row1 = CInt(ReportHelpers.MaxOf(rng.Row1, tabRng.Row1))
                tabRng.Row2 = CInt(ReportHelpers.MinOf(rng.Row2, tabRng.Row2))
            ElseIf B.Style = ESClient10.CESEnum_TabStyle.byCol Then
                tabRng.Column1 = CInt(ReportHelpers.MaxOf(rng.Column1, tabRng.Column1))
                tabRng.Column2 = CInt(ReportHelpers.MinOf(rng.Column2, tabRng.Column2))
            End If
        End If

        flds = Nothing
        rowCount = UBound(fldValues, 1)
        If Len(fldList) = 0 Then
            fldNum = B.FieldNum
            updateAllFlds = True
        Else
            flds = Split(fldList, ",")
            fldNum = UBound(flds) + 1
        End If

        If isXlRead Then
            ' The offset is measured from the table's own start. In the example above a byRow
            ' table gets beginRow 8 - 5 = 3. Without isXlRead the batch starts at 0.
            beginRow = CInt(IIf(B.Style = ESClient10.CESEnum_TabStyle.byRow, tabRng.Row1 - B.CurrentRange.Row1, tabRng.Column1 - B.CurrentRange.Column1))
        Else
            beginRow = 0
        End If

        Dim fldNames, fldTypes As String
        Dim idx As Integer
        dbCreator = New CoDBCommonLib_x64.cDBAccessorCreator
        db = dbCreator.CreateAccessor_Local(ConnectionString, "")
        fldNames = ""
        fldTypes = ""
        ' Uses the same field order and Status filter as WriteTableData, so the n-th name and type
        ' belong to fldValues(n).
        For idx = 1 To fldNum
            If updateAllFlds Then
                m_oFld = B.Item(idx)
            Else
                m_oFld = B.Item(flds(idx - 1))
            End If
            If m_oFld Is Nothing Then
                Err.Raise(-1, , Localizer.LoadText("R28600"))
            End If
            If m_oFld.Status Then
                ESClient10.PubFunc.AppItemToList(m_oFld.LocalName, fldNames, ",", True)
                ESClient10.PubFunc.AppItemToList(CStr(CInt(ToDataType(m_oFld.BaseType))), fldTypes, ",", True)
            End If
        Next idx

        ' Column types are passed as the numeric codes of ToDataType, comma-joined. The commit
        ' applies to this new accessor.
        db.BatchInsertForExcel(B.LocalName, B.Style, fldNames, fldTypes, _caseKey, beginRow, fldValues, fldInfos, updateAll)
        db.CommitTrans()
    End Sub

    ''' <summary>
    ''' Turns a cross-table grid into one record per cell, keyed by case key, row number rn and
    ''' column number cn, and inserts them in a single call. fldValues is indexed (row, column) from
    ''' 1.
    ''' </summary>
    Private Sub InsertCrossTableCells(ByVal xtable As String, ByRef fldValues As Object, ByRef FldIdx As ESClient10.XlField,
    ByVal db As CLDBCommon.IDBAccessor, Optional ByVal updateAll As Boolean = False)
        Dim inserted As Boolean
        Dim r As Integer
        Dim dataType As CLDBCommon.ESDataTypes = ToDataType(FldIdx.BaseType)
        Dim rowToImportCount, c, colCount, rowCount As Integer
        Dim esParams As CLDBCommon.cESParams
        Dim objVal As Object

        ' Starts at 1, so recordNum - 1 is the number of records added. For example, a 2-by-3 grid
        ' with four recorded cells ends at 5 and inserts 4.
        Dim recordNum As Integer = 1 ' esParams中记录的条目数
        rowCount = UBound(fldValues, 1)
        colCount = UBound(fldValues, 2)
        esParams = New CLDBCommon.cESParams

        For r = 1 To rowCount
            For c = 1 To colCount
                inserted = True
                objVal = fldValues(r, c)
                NormalizeValue(objVal, FldIdx.BaseType, inserted, False, ESClient10.CESEnum_TimeFmt.DateOrTime, "")
                ' A cell is recorded only when NormalizeValue has cleared the flag. Cells that
                ' leave it True add nothing.
                If Not inserted Then
                    esParams.SetText(0, "kk", _caseKey, False, False, Nothing)
                    esParams.SetInt(1, "rn", r, False, Nothing)
                    esParams.SetInt(2, "cn", c, False, Nothing)
                    DBHelper.SetColObject(esParams, FldIdx.LocalName, objVal, dataType, False, Nothing, False, 3)
                    recordNum = recordNum + 1
                End If
            Next c
        Next r
        ' When no cell was recorded and updateAll is set, a key-only record is added, so the case
        ' still has a row in the cross table.
        If recordNum = 1 Then
            If updateAll Then
                '在交叉表中，如果没有任何行内容，则先插入主键信息
                esParams.SetText(0, "kk", _caseKey, False, False, Nothing)
                recordNum = recordNum + 1
            End If
        End If
        rowToImportCount = recordNum - 1
        If rowToImportCount > 0 Then
            db.InsertTable(xtable, esParams, Nothing, Nothing, Nothing)
            db.CommitTrans()
        End If
    End Sub

    ''' <summary>
    ''' Sends all enabled fields to a remote table named after the login session. If the batch
    ''' insert throws for any reason, it retries row by row in chunks through a separate accessor.
    ''' </summary>
    Private Sub BatchInsertRemote(ByRef fldValues() As Object, ByRef fldInfos() As Object, ByVal B As ESClient10.XlTable)
        Dim flds() As String
        Dim rowCount, fldNum As Integer
        Dim db As CoDBCommonLib_x64.IDBAccessor
        Dim dbCreator As CoDBCommonLib_x64.cDBAccessorCreator
        Dim m_oFld As ESClient10.XlField
        Dim tabRng As ESClient10.XlRange
        Dim remoteTable, fldNames, fldTypes As String
        Dim sessionPrefix As String = "S" & SharedState.ConnectionState.loginInfo.sesId
        ' For example, session id 42 and local name T7 give "S42_T7".
        remoteTable = sessionPrefix & "_" & B.LocalName
        tabRng = B.CurrentRange.Clone()
        flds = Nothing
        rowCount = UBound(fldValues, 1)
        fldNum = B.FieldNum
        fldNames = ""
        fldTypes = ""

        Dim idx As Integer
        Dim fallbackDb As CLDBCommon.IDBAccessor
        For idx = 1 To fldNum
            m_oFld = B.Item(idx)
            If m_oFld Is Nothing Then
                Err.Raise(-1, , Localizer.LoadText("R28600"))
            End If
            If m_oFld.Status Then
                ESClient10.PubFunc.AppItemToList(m_oFld.LocalName, fldNames, ",", True)
                ESClient10.PubFunc.AppItemToList(CStr(CInt(ToDataType(m_oFld.BaseType))), fldTypes, ",", True)
            End If
        Next idx

        dbCreator = New CoDBCommonLib_x64.cDBAccessorCreator
        ' The remote accessor is built from the shared connection state. A nonzero isLocal becomes
        ' True.
        db = dbCreator.CreateAccessor(SharedState.ConnectionState.server, SharedState.ConnectionState.port, SharedState.ConnectionState.db, SharedState.ConnectionState.token, SharedState.ConnectionState.dbmsType, SharedState.ConnectionState.isLocal <> 0, False, SharedState.ConnectionState.loginInfo.sesId, "")
        Try
            db.BatchInsertForExcel(remoteTable, B.Style, fldNames, fldTypes, _caseKey, 0, fldValues, fldInfos, False)
            db.CommitTrans()
        Catch ex As Exception
            fallbackDb = DBHelper.CreateDba(SharedState.ConnectionState, "")
            InsertRowsChunked(remoteTable, fldValues, fldInfos, B, fallbackDb)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one record per table row, holding the case key, the row number and every enabled
    ''' field's value. It flushes to the database whenever the accumulated value count passes 20000.
    ''' </summary>
    Private Sub InsertRowsChunked(ByVal tableName As String, ByRef fldValues() As Object, ByRef fldInfos() As Object, ByRef B As ESClient10.XlTable, ByVal db As CLDBCommon.IDBAccessor)
        Dim inserted As Boolean
        Dim keepRaw As Boolean
        Dim rowIdx As Integer
        Dim baseType As CESEnum_BaseType
        Dim colIdx, valIdx, rowTotal, fldIdx, fldNum As Integer
        Dim esParams As CLDBCommon.cESParams
        Dim m_oFld As ESClient10.XlField
        Dim tabRng As ESClient10.XlRange = B.CurrentRange.Clone()
        valIdx = UBound(fldValues, 1)
        fldNum = B.FieldNum
        ' The row count comes from the table range along its direction. For example, a byCol table
        ' spanning columns 3 to 7 gives 5.
        rowTotal = CInt(IIf(B.Style = ESClient10.CESEnum_TabStyle.byRow, tabRng.Row2 - tabRng.Row1 + 1, tabRng.Column2 - tabRng.Column1 + 1))

        Dim objVal As Object
        Dim recordNum As Integer = 1
        esParams = New CLDBCommon.cESParams
        For rowIdx = 1 To rowTotal
            valIdx = 0
            colIdx = 0
            ' Each row starts with kk at position 0 and rn at position 1, so field values go from
            ' position 2 onward.
            esParams.SetText(0, "kk", _caseKey, False, False, Nothing)
            esParams.SetInt(1, "rn", rowIdx, False, Nothing)
            For fldIdx = 1 To fldNum
                m_oFld = B.Item(fldIdx)
                If m_oFld Is Nothing Then
                    Err.Raise(-1, , Localizer.LoadText("R28600"))
                End If
                If m_oFld.Status Then
                    valIdx = valIdx + 1
                    inserted = True
                    baseType = m_oFld.BaseType
                    ' Each value slot holds that field's own two-dimensional array. byRow tables
                    ' read it as (row, 1), and other styles read it as (1, row).
                    If B.Style = ESClient10.CESEnum_TabStyle.byRow Then
                        objVal = fldValues(valIdx)(rowIdx, 1)
                    Else
                        objVal = fldValues(valIdx)(1, rowIdx)
                    End If
                    NormalizeValue(objVal, baseType, inserted, keepRaw, ESClient10.CESEnum_TimeFmt.DateOrTime, "")
                    DBHelper.SetColObject(esParams, m_oFld.LocalName, objVal, ToDataType(baseType), False, Nothing, False, colIdx + 2)
                    colIdx = colIdx + 1
                    recordNum = recordNum + 1
                End If
            Next fldIdx
            ' recordNum counts values, not rows, and the check runs only between rows, so a row is
            ' never split across flushes. For example, with 10 enabled fields the first flush
            ' comes after row 2000, when recordNum reaches 20001.
            If recordNum > 20000 Then
                db.InsertTable(tableName, esParams, Nothing, Nothing, Nothing)
                db.CommitTrans()
                esParams = New CLDBCommon.cESParams
                recordNum = 1
            End If
        Next rowIdx
        ' Flushes whatever rows remain after the last chunk. If no rows were added, no insert is
        ' made.
        If recordNum > 1 Then
            db.InsertTable(tableName, esParams, Nothing, Nothing, Nothing)
            db.CommitTrans()
        End If
    End Sub

End Class
