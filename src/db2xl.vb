' Moves large table data from the open case workbook into per-session database tables and reads
' case values back, as part of CaseBook, and defines the XlField record that describes one
' workbook field. SaveTables first has the runtime repository create a big table for each
' qualifying cross, by-row or by-column table, collecting their ids. It then hands each matching
' workbook table to SaveTableData, which gathers enabled field values, inserts them and records
' the highest row number stored for the case. Each query built in these methods binds the shared
' _caseKey as its kk parameter. RemoveBigTables drops the big tables for the same table styles,
' and the rule helpers resolve and dispatch rules by id through _rules, _ruleProcedures and
' _ruleAgent.
Imports CLDBCommon

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' Case key bound as the kk parameter in the queries here, so rows and row counts are read for
    ''' the current case only.
    ''' </summary>
    Private _caseKey As String
    Private _ruleAgent As cRuleAgent
    Private _rules As cRules
    Private _ruleProcedures As cRuleProcedures
    ''' <summary>
    ''' When True, ShouldSkipTable skips every by-row and by-column table, so SaveTables creates and
    ''' saves no big detail tables.
    ''' </summary>
    Private HasUpdateRules As Boolean
    ''' <summary>
    ''' Supplies AutoSaveFillRtfIds, the comma list of table.field id pairs read by
    ''' GetAutoSaveValues.
    ''' </summary>
    Private _formulaSettings As cTmpProp

    ''' <summary>
    ''' Returns False on the first table whose big table cannot be created or whose data cannot be
    ''' saved, after showing the error; returns True when there are no runtime tables or every step
    ''' succeeds. bForPreview is only passed through to SaveTableData.
    ''' </summary>
    Private Function SaveTables(Optional ByVal bForPreview As Boolean = False) As Boolean
        Dim i As Integer
        Dim nTables As Integer
        nTables = RtTables.Count()
        If nTables = 0 Then Return True
        ' Prompt-cell styling is cleared before the save and restored before the function returns.
        [Operator].ClearStyleOfFillPromptCell_All()

        Dim oTable As ESRtTable
        Dim oTblBigTxt2DB As ESClient10.XlTable
        ' Comma list of runtime table ids whose big table was created; the second loop saves data
        ' only for workbook tables whose TabId appears in it.
        Dim strTableIdOfBigData As String = ""
        Dim rtRepo As ESRtTableRepo
        rtRepo = New ESRtTableRepo
        rtRepo.Connect(SharedState.ConnectionState, "", "")
        For i = 0 To nTables - 1
            oTable = RtTables.Item(i)
            If oTable.Style = CESEnum_TabStyle.cross Then
                ' ExceedsCrossRowLimit checks all cross tables, not only oTable, so its answer is
                ' the same for every cross table in this loop; when it returns True every cross
                ' table is left out.
                If ExceedsCrossRowLimit() Then Continue For

                If rtRepo.CreateBigCrossTable(oTable) = False Then
                    ESClient10.ErrorControl.EchoError(ESClient10.AppInstance.ExcelAppHwnd, rtRepo.ErrNumber, rtRepo.ErrDescription, "Xl_2_Db", True, False)
                    ' Restores the prompt-cell styling cleared above, so an early return does not
                    ' leave the workbook unstyled; the same restore precedes every return after
                    ' the clear.
                    [Operator].SetStyleOfFillPromptCell_All()
                    Return False
                End If

                ESClient10.PubFunc.AppItemToList(CStr(oTable.Id), strTableIdOfBigData, ",", False)
            ElseIf oTable.Style = CESEnum_TabStyle.byRow OrElse oTable.Style = CESEnum_TabStyle.byCol Then
                If ShouldSkipTable(Tables.ItemById(oTable.Id)) Then Continue For

                If rtRepo.CreateBigDetailTable(oTable) = False Then
                    ESClient10.ErrorControl.EchoError(ESClient10.AppInstance.ExcelAppHwnd, rtRepo.ErrNumber, rtRepo.ErrDescription, "Xl_2_Db", True, False)
                    [Operator].SetStyleOfFillPromptCell_All()
                    Return False
                End If

                ESClient10.PubFunc.AppItemToList(CStr(oTable.Id), strTableIdOfBigData, ",", False)
            End If
        Next i

        nTables = _tables.Count()
        ' RtTables is indexed from 0, while _tables is indexed from 1.
        For i = 1 To nTables
            oTblBigTxt2DB = _tables.Item(i)
            If ESClient10.PubFunc.ItemExists(CStr(oTblBigTxt2DB.TabId), strTableIdOfBigData, ",") Then
                If Not Me.SaveTableData(oTblBigTxt2DB, bForPreview) Then
                    ESClient10.ErrorControl.EchoError(ESClient10.AppInstance.ExcelAppHwnd, [Error].ErrNumber, [Error].ErrDescription, "Xl_2_Db", True, False)
                    [Operator].SetStyleOfFillPromptCell_All()
                    Return False
                End If
            End If
        Next i
        [Operator].SetStyleOfFillPromptCell_All()
        Return True
    End Function

    ''' <summary>
    ''' Builds one insert row from the enabled fields of tblToFill, writes it to the session table,
    ''' then stores the table's highest rn for the case in tblToFill.MaxRn. Returns True at once
    ''' when the table has no fields; on any exception the error is recorded in [Error] and the
    ''' function returns False, its default value, which SaveTables then reports.
    ''' </summary>
    Private Function SaveTableData(ByVal tblToFill As ESClient10.XlTable, Optional ByVal bForPreview As Boolean = False) As Boolean
        Dim i As Integer
        Dim oFld As ESClient10.XlField
        Dim nFldCount As Integer
        Dim strSubKk As String
        Dim Rngs() As String
        Dim Values(,) As Object
        Dim nAvailableFldNum As Integer 'fld valid in one row
        Dim finalRow() As Object  'insert to db
        Dim ValOfLinkFlds() As Object
        Dim bIsBigText As Boolean
        Dim strRecordNum As String
        Dim sesTable As String
        Dim strBigDataTableName As String
        Dim oDba As IDBAccessor

        Try
            sesTable = "S" & SharedState.ConnectionState.loginInfo.sesId
            ' Session-scoped target name, e.g. sesId 42 and LocalName Orders give S42_Orders.
            strBigDataTableName = sesTable & "_" & tblToFill.LocalName

            strRecordNum = "" ' record number each time

            nFldCount = tblToFill.FieldNum

            If nFldCount <= 0 Then
                Return True
            End If

            Rngs = Nothing
            Values = Nothing

            ' Sized nFldCount + 1 so positions 1 to nFldCount are usable; index 0 is not filled
            ' here.
            ReDim finalRow(0 To nFldCount)
            ReDim ValOfLinkFlds(0 To nFldCount)
            nAvailableFldNum = 0

            For i = 1 To nFldCount
                oFld = tblToFill.Item(i)
                ' A missing field raises inside the Try, so it is reported through the Catch like
                ' any other failure.
                If oFld Is Nothing Then Err.Raise(-1, , Localizer.GetChnMsg("R28600"))

                If oFld.Status Then
                    ' Counted only over enabled fields, so disabled fields leave no gaps: with
                    ' fields 1 and 3 enabled and field 2 disabled, field 3 fills position 2.
                    nAvailableFldNum = nAvailableFldNum + 1
                    bIsBigText = (oFld.BaseType = 1)

                    Call Me.FillRangeValues(oFld, finalRow, ValOfLinkFlds, nAvailableFldNum, False, Nothing, tblToFill.Style, bIsBigText, bForPreview)

                End If
            Next i

            oDba = DBHelper.CreateDba(SharedState.ConnectionState, "")

            If tblToFill.Style = ESClient10.CESEnum_TabStyle.cross Then
                ' Cross tables write only position 1, together with the table's first field.
                Call Me.InsertCrossTableCells(strBigDataTableName, finalRow(1), tblToFill.Item(1), oDba, False)
            Else
                Me.BatchInsertRemote(finalRow, ValOfLinkFlds, tblToFill)
            End If

            'Get Rn
            strSubKk = "select isnull(max(rn),0) as maxRn from " & strBigDataTableName & " where kk=?"

            ' PostgreSQL has no isnull, so COALESCE is used there; in both forms a case with no
            ' rows yields 0.
            If oDba.DBMSType = DBMSTypes.dbmsPostgreSql Then
                strSubKk = strSubKk.Replace("isnull", "COALESCE")
            End If

            Dim cTmpPar As cESParams
            cTmpPar = New cESParams
            cTmpPar.SetText(0, "kk", _caseKey, False, False, Nothing)
            Dim rs As IESRecordset
            rs = oDba.ExecQuery(strSubKk, cTmpPar, Nothing)
            Using rs
                ' Only the first column of the first row is read.
                tblToFill.MaxRn = CInt(rs.fields(0, 0))
            End Using

            Return True

        Catch ex As Exception
            [Error].SetError(ex, -1)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the table should not get a big detail table: update rules are present, the
    ''' table is missing or disabled, it is simple or cross, or it holds fewer than 400000 cells.
    ''' Example: 1000 records by 300 fields is 300000 cells and is skipped; 2000 by 300 is 600000
    ''' and is kept.
    ''' </summary>
    Private Function ShouldSkipTable(ByVal tImptTab As ESClient10.XlTable) As Boolean
        If HasUpdateRules Then Return True

        If tImptTab Is Nothing Then Return True
        If tImptTab.Status = False Then Return True
        If tImptTab.Style = ESClient10.CESEnum_TabStyle.simple OrElse tImptTab.Style = ESClient10.CESEnum_TabStyle.cross Then Return True
        If tImptTab.IsCross Then Return True
        If tImptTab.RecNum * tImptTab.FieldCount < 400000 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' For each cross table, multiplies the highest rn in its _1 table by the highest rn in its _2
    ''' table for the case, treating an empty table as 1, and keeps the largest product. Returns
    ''' True when that product is below 65535, e.g. 200 by 300 gives 60000; otherwise, e.g. 300 by
    ''' 300 gives 90000, it returns iReturn, which is never assigned and so is False.
    ''' </summary>
    Private Function ExceedsCrossRowLimit() As Boolean
        Dim oSubCtlTemp As cESParams
        Dim iReturn As Boolean
        Dim iTotal As Integer = 0
        oSubCtlTemp = New cESParams
        oSubCtlTemp.SetText(0, "kk", _caseKey, False, False, Nothing)
        ' Both placeholders take the same case key, one for each subquery.
        oSubCtlTemp.SetText(1, "kk", _caseKey, False, False, Nothing)

        For i As Integer = 0 To RtTables.Count - 1

            Dim oRs As IESRecordset
            Dim strSubKk As String
            Dim oT As ESRtTable

            oT = RtTables.Item(i)

            If oT.Style = CESEnum_TabStyle.cross Then
                strSubKk = "select t1.c * t2.r as cnt from "
                ' Table names come from the runtime table id, e.g. id 7 reads T7_1 and T7_2.
                strSubKk = strSubKk & "(select ifnull(max(rn),1) as c from T" & oT.Id & "_1 where kk=?) t1,"
                strSubKk = strSubKk & "(select ifnull(max(rn),1) as r from T" & oT.Id & "_2 where kk=?) t2"

                oRs = Dba.ExecQuery(strSubKk, oSubCtlTemp, Nothing)

                Using oRs
                    If oRs.fields(0, 0) > iTotal Then
                        iTotal = CInt(oRs.fields(0, 0))
                    End If
                End Using
            End If
        Next

        If iTotal < 65535 Then
            Return True
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Drops the big table of every cross, by-row or by-column runtime table without the skip
    ''' checks used by SaveTables; the repository calls' results are not inspected.
    ''' </summary>
    Public Sub RemoveBigTables()

        Dim nTables As Integer

        nTables = RtTables.Count()
        If nTables = 0 Then Exit Sub

        Dim i As Integer
        Dim oTable As ESRtTable
        Dim rtRepo As ESRtTableRepo
        rtRepo = New ESRtTableRepo
        rtRepo.Connect(SharedState.ConnectionState, "", "")
        For i = 0 To nTables - 1
            oTable = RtTables.Item(i)
            If oTable.Style = CESEnum_TabStyle.cross Then
                rtRepo.RemoveBigCrossTable(oTable)

            ElseIf oTable.Style = CESEnum_TabStyle.byRow OrElse oTable.Style = CESEnum_TabStyle.byCol Then
                rtRepo.RemoveBigDetailTable(oTable)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Adds a picture only when the clipboard paste succeeds, using the file path, row, column and
    ''' picture index from the operator, and the active field's size limit and compression setting.
    ''' </summary>
    Public Sub PastePicture()
        Dim PicIndex As Integer
        Dim ColNum As Integer
        Dim RowNum As Integer
        Dim filePath As String = ""
        If [Operator].PastePicFromClipboard(filePath, RowNum, ColNum, PicIndex) Then
            Me.AddPic(filePath, PicIndex, RowNum, ColNum, ActiveField.FileSizeLimit, ActiveField.AutoCompress)
        End If
    End Sub

    Friend Sub SetFormControlValue(ByVal nCount As Integer, ByVal sBufferNew As String)
        [Operator].FormControlValue2Excel(nCount, sBufferNew)
    End Sub


    ''' <summary>
    ''' Returns a map from column name to value for the case's first row across the tables named in
    ''' AutoSaveFillRtfIds, or an empty map when that setting is empty, no listed field exists or no
    ''' row matches. Columns named in sPropLinkSpec are present with Nothing as their value.
    ''' </summary>
    Public Function GetAutoSaveValues(ByVal sPropLinkSpec As String) As Dictionary(Of String, Object)

        Dim propInfo As New Dictionary(Of String, Object)

        Dim tabIds As String
        Dim fldIds As String
        If String.IsNullOrEmpty(Me._formulaSettings.AutoSaveFillRtfIds) Then
            Return propInfo
        End If

        Dim excludeFldIds As String = ""
        Dim oneLinkSpec As String
        If Not String.IsNullOrEmpty(sPropLinkSpec) Then

            ' Each ';'-separated spec is split on ':' and its second part joins the exclusion
            ' list; a spec with no colon throws when indexing that part.
            For Each oneLinkSpec In sPropLinkSpec.Split(";"c)

                ESClient10.PubFunc.AppItemToList(oneLinkSpec.Split(":"c)(1), excludeFldIds, ",", False)

            Next

        End If

        Dim ss() As String = Me._formulaSettings.AutoSaveFillRtfIds.Split(","c)
        Dim zz() As String
        Dim oFld As ESClient10.XlField
        Dim zId, fId As Integer
        For Each aValue As String In ss
            ' Each entry is table.field, e.g. 3.10 is table 3, field 10; entries whose field is
            ' unknown to _tables are skipped, and a non-numeric part throws in CInt.
            zz = aValue.Split("."c)
            zId = CInt(zz(0))
            fId = CInt(zz(1))
            oFld = _tables.GetFld(fId)
            If oFld Is Nothing Then Continue For

            ESClient10.PubFunc.AppItemToList("T" & zId, tabIds, ",", False)
            ESClient10.PubFunc.AppItemToList("F" & fId, fldIds, ",", False)
        Next
        If String.IsNullOrEmpty(fldIds) OrElse String.IsNullOrEmpty(tabIds) Then Return propInfo

        ' Example: "3.10,3.11,4.7" gives "select F10,F11,F7 from T3,T4 where T3.kk=? and T4.kk=T3.kk";
        ' several tables are joined on kk.
        Dim tabList() As String = tabIds.Split(","c)
        Dim kkCond As String = tabList(0) & ".kk=?"
        For j As Integer = 1 To tabList.Length - 1
            kkCond = kkCond & " and " & tabList(j) & ".kk=" & tabList(0) & ".kk"
        Next
        Dim Sql As String = String.Format("select {0} from {1} where {2}", fldIds, tabIds, kkCond)

        Dim cTmpPar As cESParams
        cTmpPar = New cESParams
        cTmpPar.SetText(0, "kk", _caseKey, False, False, Nothing)
        Dim oRs As IESRecordset
        oRs = Dba.ExecQuery(Sql, cTmpPar, Nothing)
        Using oRs
            ' Only the first matching row is read.
            If oRs.EOF Then Return propInfo
            Dim i As Integer
            For i = 0 To oRs.fieldCount - 1
                If ESClient10.PubFunc.ItemExists(oRs.fieldName(i), excludeFldIds, ",") Then
                    ' Add throws if two selected columns share the same name.
                    propInfo.Add(oRs.fieldName(i), Nothing)
                Else
                    propInfo.Add(oRs.fieldName(i), oRs.fields(i))
                End If
            Next
        End Using

        Return propInfo
    End Function

    ''' <summary>
    ''' Fills the ByRef outputs from the procedure stored under the rule's id in _ruleProcedures
    ''' when the rule is a procedure, otherwise from the query rule itself.
    ''' </summary>
    Private Sub GetRuleInfo(ByVal RuleQry As cRuleQry, ByRef strOrientPartn As String, ByRef oFillOp As Enum_RuleFillOp, ByRef strFillContent As String, ByRef strSubOp As String, ByRef bOverwriteSpace As Boolean, ByRef bBackFromStr As Boolean, ByRef strOpCondSpec As String, ByRef strActionDef As String)
        If RuleQry.RuleType = Enum_RuleType.procedure Then
            Dim oClProcedure As cRuleProcedure
            oClProcedure = Me._ruleProcedures.Item(RuleQry.RuleId)
            Call oClProcedure.GetInfo(strOrientPartn, oFillOp, strFillContent, strSubOp, bOverwriteSpace, bBackFromStr, strOpCondSpec, strActionDef)
        Else
            Call RuleQry.GetInfo(strOrientPartn, oFillOp, strFillContent, strSubOp, bOverwriteSpace, bBackFromStr, strOpCondSpec, strActionDef)
        End If
    End Sub

    ''' <summary>
    ''' Looks up each comma-separated rule id in _rules, skipping unknown ids. Query rules whose Op
    ''' list contains 8 are scheduled directly; rules whose Op list contains 1 or 5 are gathered and
    ''' passed to _ruleAgent in one AppendRules call, and a rule can meet both tests.
    ''' ScheduleNextTimer runs for every non-empty list, even when no rule matched.
    ''' </summary>
    Private Sub ApplyRules(ByVal nIndex As Integer, ByVal ruleIsds As String)
        If String.IsNullOrEmpty(ruleIsds) Then Exit Sub
        Dim fdInfos() As String
        Dim cRule As cRuleBase
        Dim strRuleIds As String = ""
        fdInfos = ruleIsds.Split(","c)
        For Each fdinfo As String In fdInfos
            If Not _rules.ContainsKey(fdinfo) Then Continue For
            cRule = _rules.Item(fdinfo)
            If TypeOf cRule Is cRuleQry AndAlso ESClient10.PubFunc.ItemExists(CStr(8), cRule.Op, ",") Then
                Me.ScheduleRule(CType(cRule, cRuleQry), True)
            End If
            If ESClient10.PubFunc.ItemExists(CStr(1), cRule.Op, ",") OrElse ESClient10.PubFunc.ItemExists(CStr(5), cRule.Op, ",") Then
                ESClient10.PubFunc.AppItemToList(fdinfo, strRuleIds, ",", False)
            End If
        Next
        If Not String.IsNullOrEmpty(strRuleIds) Then
            _ruleAgent.AppendRules(strRuleIds, False, False, 0, True)
        End If
        ScheduleNextTimer()

    End Sub

    Friend Sub SetRuleXml(ByVal b As System.Xml.XmlElement)
        RootElement = b
    End Sub

    <Serializable()> _
    Public Class CellItem
        ''' <summary>
        ''' One pending cell change; Val holds a two-dimensional block of values for Range and
        ''' UpdateOp picks one of the UpdateKind actions.
        ''' </summary>
        Public Range As ESClient10.XlRange
        Public Val(,) As Object
        Public UpdateOp As CaseBook.UpdateKind
        Public NofInsOrDel As Integer
        Public BaseType As CESEnum_BaseType
        Public TabStyle As ESClient10.CESEnum_TabStyle
        Public FieldId As Integer
        Public Lock As Boolean
    End Class

    ''' <summary>
    ''' Fixed integer values, so a stored or serialized UpdateOp depends on these staying 0, 1 and
    ''' 2.
    ''' </summary>
    Public Enum UpdateKind As Integer
        UpdVal = 0
        InsertRC = 1
        DeleteRC = 2
    End Enum

    Private Structure BlockSettings
        Public FieldName As String
        Public Caption As String
        Public DataType As String
        Public DefaultValue As String
        Public Format As String
        Public Hint As String
        Public Length As Integer
        Public Tag As String
    End Structure
End Class

'/////////////////////////////////////////////////////////////////////
'///////XlField///////////////////////////////////////////////////////
'/////////////////////////////////////////////////////////////////////
<Serializable()> _
Public Class XlField

    ''' <summary>
    ''' Describes one workbook field: identity, fill, lock and link settings, barcode, signature and
    ''' fingerprint options, and its base and current cell ranges.
    ''' </summary>
    Public fldId As Integer
    Public FldName As String
    Public LocalName As String
    Public sheetId As Integer
    Public headMark As Integer
    <NonSerialized()> Public CtlType As CESxlEnum_ctlType ' Control Type   TextBox ComboBox  ListBox  CheckBox  OptionButton(RadioButton)   For Excel View Row Col And Writing Cell
    Public stdName As String
    Public notNull As Boolean
    Public notNullCondSpec As String
    Public notNullCondDistinct As Boolean
    Public notNullPrompt As String
    Public fillPrompt As String
    Public FillLevel As Integer
    Public isLock As Boolean
    Public lockeFormulaDone As Boolean
    Public isHidden As Boolean
    Public linkRtId As String
    Public linkRtName As String
    Public linkUrl As String
    Public linkPara As String
    Public linkEditMode As Integer
    Public LinkIgnoreFill As Boolean
    Public LinkCheckAuth As Boolean
    Public LinkCloseOriCase As Boolean
    Public triggerRule As String
    Public linkRtSql As String
    Public linkRtAciU As Integer
    Public linkRtAciC As Integer
    Public stdObject As Object
    Public TreeSeparateFill As Boolean
    Public StdFilter As String
    Public StdFilterSpec As String
    Public StdMia As Boolean
    Public ListFill As String
    Public NoClear As Boolean
    Public isMerge As Boolean
    Public MergeDependFld As Integer
    Public multiSel As Boolean
    Public Parent As Object
    Public FldSpecial As Boolean
    Public listGrpSpec As String
    Public filterNoMatch As Boolean
    Public treeRtnType As Integer
    Public isUrl As Boolean
    Public CheckDescendant As Boolean
    Public SortByNode As Boolean
    Public opCondSpec As String
    Private m_oRng0 As New XlRange ' initial left-top Row/Col of field
    ''' <summary>
    ''' Current range of the field; InitRng sets it to the same rectangle as BaseRange.
    ''' </summary>
    Private m_oRng As New XlRange
    ''' <summary>
    ''' Fields start enabled; SaveTableData counts and fills only fields whose Status is True.
    ''' </summary>
    Private m_bStatus As Boolean = True
    Public triggerAutoId As String
    Public triggerBarcode As String
    Public is2dBarcode As Boolean
    Public fld2dBarcodeType As Integer
    Public triggerSign As String
    Public isSignature As Boolean
    Public InputFingerPrint As Boolean
    Public RtnOnFpMatched As String
    Public RtnOnFpMatchFail As String
    Public RtfIdForFpMatch As Integer
    Public fpTmpSource As Long
    Public fpTmpTable As Long
    Public fpTmpFld As Long
    Public ShowFld As Long
    Public OpCondSpecLinkRt As String
    Public FileSizeLimit As String
    Public FileExt As String
    Public TimeFmt As CESEnum_TimeFmt
    Public AutoCompress As Boolean
    Public BaseType As CESEnum_BaseType
    Public ShowFillDate As Boolean
    Public HasDD As Boolean
    Public IsMulti As Boolean

    ''' <summary>
    ''' The class is Serializable, so members marked NonSerialized come back with their type
    ''' defaults after a serialization round trip.
    ''' </summary>
    <NonSerialized()> Public LinkType As Enum_LinkType
    <NonSerialized()> Public StdType As CESEnum_StdType

    <NonSerialized()> Public m_oFldStdList As ESRtFldStds
    <NonSerialized()> Public m_oFldIdBinds As ESRtFldStdBindList
    <NonSerialized()> Public RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
    <NonSerialized()> Public ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
    <NonSerialized()> Public FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
    <NonSerialized()> Public m_oFldLinks As ESRtFldLinks
    <NonSerialized()> Public locType As CESEnum_LocType
    <NonSerialized()> Public PropBinds As ESRtFldPropBinds
    Public IgnoreChar As String
    Public DateAutoPopup As Boolean
    Public Property BaseRange() As XlRange
        Get
            Return m_oRng0
        End Get
        Set(ByVal Value As XlRange)
            m_oRng0 = Value
        End Set
    End Property

    Public Property CurrentRange() As XlRange
        Get
            Return m_oRng
        End Get
        Set(ByVal Value As XlRange)
            m_oRng = Value
        End Set
    End Property

    Public Property Status() As Boolean
        Get
            Return m_bStatus
        End Get
        Set(ByVal Value As Boolean)
            m_bStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets both ranges to the same rectangle on sheetId, so sheetId must be assigned before
    ''' calling; the two ranges remain separate objects.
    ''' </summary>
    Public Sub InitRng(ByVal r1_ As Integer, ByVal c1_ As Integer, ByVal r2_ As Integer, ByVal c2_ As Integer)
        m_oRng0.SetRng(r1_, c1_, r2_, c2_, Me.sheetId)
        m_oRng.SetRng(r1_, c1_, r2_, c2_, Me.sheetId)
    End Sub

    ''' <summary>
    ''' ShowFillDate defaults to True; other members keep their type defaults apart from the ranges
    ''' and Status initialised in their declarations.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.ShowFillDate = True
        Me.HasDD = False
    End Sub

End Class
