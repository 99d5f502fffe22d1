' Records structural and value edits made to a case workbook and replays them on another instance,
' and inserts rows or columns into its tables. When _collectItems is set, InsertRowsOrCols queues
' each successful insert as a CellItem in Snapshots. SerializeUpdateStack turns that list into
' JSON. ApplyUpdateStack deserializes such JSON and applies value, picture, link, insert and
' delete items, at most once per update id, under a lock shared by all instances. Each mutating
' routine first turns off events, screen refresh and workbook protection, and in Finally restores
' only what it turned off. RelocateCaseFiles moves the picture and link records of the current
' case key to a new key.
Imports ESCore3.Public
Imports ESCore3.Public.PublicFunc
Imports ESFpCore
Imports MyGeneral.Public
Imports CLDBCommon
Imports CLDBCommon.NetServiceUtility
Imports System.Xml
Imports System.Threading
Imports System.Collections.Specialized
Imports ESClient10.ESTblTypes
Imports ESClient10.ESDm.Public
Imports System.Runtime.InteropServices
Imports General.Public
Imports Newtonsoft.Json

Partial Friend Class CaseBook
    Inherits SheetExporterBase

    Private Const OneValue As Integer = 1
    Private Const TwoValue As Integer = 2
    Private Const ErrorCodeStub As Integer = -4147
    Private Const TwoValueAlt As Integer = 2
    Private Const TwoValueAltB As Integer = 2
    Private Const ZeroValue As Integer = 0
    Private Const FourValue As Integer = 4
    Private Const FourteenValue As Integer = 14

    Private FillProp As BlockSettings
    Private UserName As String
    Private PrintSeq As Integer
    Private SessionKey As String
    Private PrintUser As String
    Private _isDirty As Boolean
    Private ProtectedSheets As String
    Private _tempTag As String
    Private IsReadOnlyMode As Boolean
    Private AppendPicFlag As Boolean
    Private _isValidated As Boolean
    Private _isLocked As Boolean = False
    Private _isHiddenCase As Boolean = False
    Private QueryOnly As Boolean = False
    Private IsPreview As Boolean = False
    Private _isAutoCalc As Boolean = True
    Private _ddStartRow As Integer
    Private _ddStartCol As Integer
    Private _ddRangeIndex As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Table and field model of the workbook. ApplyUpdateStack looks fields up in it by id, and the
    ''' Tables property exposes it.
    ''' </summary>
    Private _tables As New XlTables

    Private QueryRules As cRuleQrys '查询表达式
    Private OpGroups As List(Of cTmpOpGroup) '模板操作组
    Private InsertRules As cRuleInsDTs  '插入对象

    Private ReportRules As cRules
    Private BaseRules As cRules
    Private UpdPrintRules As cRules
    Private UpdExportRules As cRules
    Private _template As cTmp    '模板主体信息
    Private _templateRepo As New cTmpRepo    '模板存储库

    Private BookProtectedFlag As Boolean
    Private ProtectedSheets2 As String = ""
    Private _isReady As Boolean
    Private _isBusy As Boolean

    Private _activeTable As XlTable
    Private _activeField As XlField  'current xl field
    Private _currentValue As Object

    Private HasPictures As Boolean
    Private _hasSpecialFilters As Boolean
    Private HasCharts As Boolean
    Private _fieldIdList As String
    Private LockLinkCells As Boolean
    Private _specialCondition As String
    Private _hasNoClearField As Boolean
    Private FillPromptEnabled As Boolean
    Private _canPrint As Boolean
    Private _canExport As Boolean
    Private _canDeleteDetail As Boolean
    Private _isDefaultSaved As Boolean
    Private _cachedTemplate As XmlElement
    Private Dirty As Boolean
    Private _canCreate As Boolean
    Private _canSaveLocal As Boolean
    Private _sourceUrl As String
    Private _targetUrl As String
    Private _isLoadedFlag As Boolean
    Public Payload As Object
    Private _currentIndex As Integer
    Private HiddenFields As String
    Private ScheduledRules As New SortedList
    Private TimingSaveTime As DateTime = Nothing
    Private CachedValues As Dictionary(Of String, String)
    Private CachedNames As String = ""
    Private _isClosing As Boolean
    Private _isPicLocked As Boolean
    Private _isLinkLocked As Boolean
    Private _isTableLocked As Boolean
    Private _isUndoable As Boolean
    Private _signInfos As ESSignRcInfos
    Private TempFiles As New List(Of String)
    Private _orderedValues As OrderedDictionary
    Private _customData As Dictionary(Of String, Object)

    Private Const Base64CodeKey As String = "Base64Code"
    Private Const Base64NeedComputeKey As String = "Base64Code_NeedCompute"
    ''' <summary>
    ''' When True, InsertRowsOrCols adds each successful insert to Snapshots, except replayed
    ''' inserts and noTail inserts.
    ''' </summary>
    Public _collectItems As Boolean = False
    Public _stampTime As DateTime

    ''' <summary>
    ''' Queued updates, in the order they happened. SerializeUpdateStack writes them out and
    ''' ClearUpdateStack empties them.
    ''' </summary>
    Private Snapshots As New List(Of CellItem)
    ''' <summary>
    ''' Ids of update stacks already replayed. ApplyUpdateStack returns at once for an id found
    ''' here, so delivering the same stack twice changes the sheet only once.
    ''' </summary>
    Private _appliedUpdates As New HashSet(Of Integer)
    ''' <summary>
    ''' Together with _linkNames, this decides whether HasPendingValues and TryGetCachedSysId see
    ''' content. Nothing and "" both count as empty.
    ''' </summary>
    Private _pendingValue As String = ""
    Private _linkNames As String = ""
    ''' <summary>
    ''' Zero means no id has been fetched yet. TryGetCachedSysId fills it on first use, and
    ''' ClearUpdateStack resets it.
    ''' </summary>
    Private _cachedSysId As Integer = 0
    Public IgnoreCellLocks As Boolean = False

#Region " Dll for copy pic opretion "
    Private Declare Function OpenClipboard Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function EmptyClipboard Lib "user32" () As Integer
    Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CloseClipboard Lib "user32" () As Integer
    Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
    Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal imageType As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal flags As Integer) As Integer
    Private Declare Function CopyEnhMetaFileA Lib "gdi32" (ByVal hemfSrc As Integer, ByVal lpszFile As String) As Integer
#End Region

    ''' <summary>
    ''' Declared Shared, so only one ApplyUpdateStack runs at a time across every CaseBook in the
    ''' process.
    ''' </summary>
    Private Shared _updateLock As Object = New Object

    ''' <summary>
    ''' Resets all update-stack state, including the cached id, so the next TryGetCachedSysId call
    ''' requests a fresh id from the database.
    ''' </summary>
    Public Sub ClearUpdateStack()
        Snapshots.Clear()
        _appliedUpdates.Clear()
        _pendingValue = ""
        _linkNames = ""
        _cachedSysId = 0
    End Sub

    ''' <summary>
    ''' Returns False and leaves sysId unchanged when there are no snapshots, no pending value and
    ''' no link names. Otherwise it asks DBHelper.GetSysId for an UpdStack id the first time and
    ''' returns that cached id afterwards. If GetSysId yields 0, the id is requested again on the
    ''' next call.
    ''' </summary>
    Public Function TryGetCachedSysId(ByRef sysId As Integer) As Boolean
        If Snapshots.Count = 0 AndAlso String.IsNullOrEmpty(_pendingValue) AndAlso String.IsNullOrEmpty(_linkNames) Then
            Return False
        End If
        If _cachedSysId = 0 Then
            _cachedSysId = DBHelper.GetSysId(SharedState.ConnectionState, CESEnum_SysId.UpdStack, 1, "")
        End If
        sysId = _cachedSysId
        Return True
    End Function

    ''' <summary>
    ''' Checks only the two strings. Queued Snapshots do not count here, unlike in
    ''' TryGetCachedSysId.
    ''' </summary>
    Public Function HasPendingValues() As Boolean
        If String.IsNullOrEmpty(_pendingValue) AndAlso String.IsNullOrEmpty(_linkNames) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns "" rather than an empty JSON array when nothing is queued, so callers can test for
    ''' an empty string.
    ''' </summary>
    Public Function SerializeUpdateStack() As String
        If Snapshots.Count > 0 Then
            Return JsonConvert.SerializeObject(Snapshots)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Replays a JSON list of CellItem, in the form SerializeUpdateStack produces. A failure before
    ''' or after the item loop is logged, and the id is then left unrecorded, so a later call with
    ''' the same id tries the whole stack again.
    ''' </summary>
    Public Sub ApplyUpdateStack(ByVal updateId As Integer, ByVal json As String)
        If _appliedUpdates.Contains(updateId) Then
            Return
        End If
        Dim eventsWereOn As Boolean = False
        Dim wasProtected As Boolean = False
        Dim refreshWasOn As Boolean = False
        Try
            ' Taken inside the Try so that the Finally block always releases it.
            Monitor.Enter(_updateLock)
            ' Polls once a second until the operator leaves edit mode. There is no timeout, and
            ' the lock stays held while waiting.
            Do While SharedState.[Operator].InEditMode()
                Thread.Sleep(1000)
            Loop
            ' Each of these calls reports whether the setting was on, which the Finally block uses
            ' to switch back only what this call turned off.
            eventsWereOn = DisableEvents()
            refreshWasOn = DisableScreenRefresh()
            wasProtected = UnprotectWorkbook(False)
            ' If the text is Nothing or not valid JSON, Deserialize throws, and a literal "null"
            ' gives Nothing, which fails in the loop below. Both cases end in the outer Catch.
            Dim items As List(Of CellItem) = JsonConvert.DeserializeObject(Of List(Of CellItem))(json)
            Dim fld As XlField
            Dim table As XlTable
            For Each item As CellItem In items
                ' A failing item is logged and skipped, and the remaining items are still applied.
                Try
                    Select Case item.UpdateOp
                        Case UpdateKind.UpdVal
                            ' For simple-style tables, a value item is redirected to the field's
                            ' current cells, because inserts may have moved the field since the
                            ' item was recorded. For example, an item recorded at row 5 for a
                            ' field now at row 7 is rewritten to rows and columns of the field's
                            ' current range. Only Row1 and Column1 are compared, but all four
                            ' bounds are copied.
                            If item.FieldId <> 0 Then
                                fld = _tables.GetFld(item.FieldId)
                                If fld IsNot Nothing Then
                                    table = CType(fld.Parent, XlTable)
                                    If table.Style = CESEnum_TabStyle.simple Then
                                        If item.Range.Row1 <> fld.CurrentRange.Row1 OrElse item.Range.Column1 <> fld.CurrentRange.Column1 Then
                                            item.Range.Row1 = fld.CurrentRange.Row1
                                            item.Range.Column1 = fld.CurrentRange.Column1
                                            item.Range.Row2 = fld.CurrentRange.Row2
                                            item.Range.Column2 = fld.CurrentRange.Column2
                                        End If
                                    End If
                                End If
                            End If
                            ' Picture and link items carry an identifier in Val(0,0) and are
                            ' handled separately. Plain values go through the multi-row or
                            ' single-cell path depending on the first dimension of the 2-D Val
                            ' array.
                            If item.BaseType = CESEnum_BaseType.tpPic Then
                                ApplyPicUpdate(item)
                            ElseIf item.BaseType = CESEnum_BaseType.tpLink Then
                                ApplyLinkUpdate(item)
                            ElseIf item.Val.GetLength(0) > 1 Then
                                [Operator].SetTableValsCache(item.Val)
                                [Operator].SetRngVal_n_(item.Range.sheetIdx, item.Range.Row1, item.Range.Column1, item.Range.Row2, item.Range.Column2, item.Val.GetLength(0) - 1, item.TabStyle, item.BaseType, item.TabStyle = CESEnum_TabStyle.cross, 0, False, False, item.Lock, If(item.TabStyle = CESEnum_TabStyle.cross, item.Val(0, 0), 1), If(item.TabStyle = CESEnum_TabStyle.cross, item.Val(1, 0), 1), True, False, Not item.Lock, False)
                            Else
                                ' Single-cell update: only Val(0,0) is written. The cell is left
                                ' unlocked when item.Lock is False.
                                [Operator].SetRangeValue(item.Val(0, 0), item.Range.sheetIdx, item.Range.Row1, item.Range.Column1, item.BaseType, False, False, item.Lock, False, Not item.Lock)
                            End If
                        Case UpdateKind.InsertRC
                            ' Position is Row1 for byRow tables and Column1 otherwise.
                            ' fromReplay=True keeps the replayed insert from being queued again
                            ' into Snapshots.
                            InsertRowsOrCols(item.TabStyle, item.Range.sheetIdx, CInt(IIf(item.TabStyle = CESEnum_TabStyle.byRow, item.Range.Row1, item.Range.Column1)), item.NofInsOrDel, Nothing, 0, False, False, False, True)
                        Case UpdateKind.DeleteRC
                            ' Uses the same position rule as the insert, with NofInsOrDel rows or
                            ' columns removed.
                            DeleteRange(item.TabStyle, CInt(IIf(item.TabStyle = CESEnum_TabStyle.byRow, item.Range.Row1, item.Range.Column1)), item.NofInsOrDel, Nothing, item.Range.sheetIdx, False, True)
                    End Select
                Catch ex As Exception
                    CesDebug.UnitTest_DEBUG("ApplyUpdStack item error: " & ex.Message, "ces_cax_log.txt", True, "")
                End Try
            Next
            ' The id is recorded only after every item has been attempted, including items that
            ' failed and were skipped.
            CurrentValue = [Operator].value2
            _appliedUpdates.Add(updateId)
            Return
        Catch ex As Exception
            CesDebug.UnitTest_DEBUG("ApplyUpdStack error: " & ex.Message, "ces_cax_log.txt", True, "")
            Return
        Finally
            ' Errors while restoring are swallowed so that Monitor.Exit is always reached.
            Try
                If eventsWereOn Then
                    EnableEvents()
                End If
                If wasProtected Then
                    ProtectWorkbook(0)
                End If
                If refreshWasOn Then
                    EnableScreenRefresh()
                End If
            Catch ex As Exception
            End Try
            Monitor.Exit(_updateLock)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the target range first, so an item with an empty picture number leaves the cell
    ''' cleared. Otherwise it copies the picture from the database to local storage under _caseKey
    ''' and the PicFolder value, reloads pictures, and applies item.Lock to the top-left cell only.
    ''' </summary>
    Private Sub ApplyPicUpdate(ByVal item As CellItem)
        Dim casePic As ESCasePic
        Dim picNo As String
        ClearRuleRange(Enum_RuleFillOp.None, item.Range, False, True, True, False, False, False)
        picNo = CStr(item.Val(0, 0))
        If String.IsNullOrEmpty(picNo) Then
            Return
        End If
        casePic = New ESCasePic()
        casePic.Connect(SharedState.ConnectionState, "", "")
        casePic.Db2Local_(CESEnum_PicOrLink.EPic, _caseKey, UserName, "", picNo, True, False, True, False)
        ReloadPictures(False, False, False, False, False)
        SharedState.[Operator].SetRngLocked(item.Range.sheetIdx, item.Range.Row1, item.Range.Row1, item.Range.Column1, item.Range.Column1, item.Lock, True, CESEnum_SetPromptStyleType.ByLockChange)
    End Sub

    ''' <summary>
    ''' Same flow as ApplyPicUpdate, for links: it clears the range (with the fourth ClearRuleRange
    ''' flag set), fetches the ELink entry, reapplies links, then sets the top-left cell's lock.
    ''' </summary>
    Private Sub ApplyLinkUpdate(ByVal item As CellItem)
        Dim casePic As ESCasePic
        Dim linkNo As String
        ClearRuleRange(Enum_RuleFillOp.None, item.Range, False, True, True, True, False, False)
        linkNo = CStr(item.Val(0, 0))
        If String.IsNullOrEmpty(linkNo) Then
            Return
        End If
        casePic = New ESCasePic()
        casePic.Connect(SharedState.ConnectionState, "", "")
        casePic.Db2Local_(CESEnum_PicOrLink.ELink, _caseKey, UserName, "", linkNo, True, False, True, False)
        ApplyLinks(False, False)
        SharedState.[Operator].SetRngLocked(item.Range.sheetIdx, item.Range.Row1, item.Range.Row1, item.Range.Column1, item.Range.Column1, item.Lock, True, CESEnum_SetPromptStyleType.ByLockChange)
    End Sub

    Public Property CustomData() As Dictionary(Of String, Object)
        Get
            Return _customData
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            _customData = value
        End Set
    End Property

    Public Property IsAutoCalcOn() As Boolean
        Get
            Return _isAutoCalc
        End Get
        Set(ByVal Value As Boolean)
            _isAutoCalc = Value
        End Set
    End Property

    Public Property CurrentIndex() As Integer
        Get
            Return _currentIndex
        End Get
        Set(ByVal value As Integer)
            _currentIndex = value
        End Set
    End Property

    Friend Property IsLoadedFlagSet() As Boolean
        Get
            Return _isLoadedFlag
        End Get
        Set(ByVal value As Boolean)
            _isLoadedFlag = value
        End Set
    End Property

    Friend ReadOnly Property TmpProperties() As cTmpProp
        Get
            Return _formulaSettings
        End Get
    End Property

    Friend ReadOnly Property TmpData() As cTmp
        Get
            Return _template
        End Get
    End Property

    ''' <summary>
    ''' Calls LoadSheetProps on every read; the result is not cached.
    ''' </summary>
    Friend ReadOnly Property XmlRoot() As XmlElement
        Get
            Return LoadSheetProps()
        End Get
    End Property

    Friend ReadOnly Property IsNewCase() As Boolean
        Get
            Return _canSaveLocal
        End Get
    End Property

    Friend ReadOnly Property HasChanges() As Boolean
        Get
            Return _canCreate
        End Get
    End Property

    Friend Property SourceUrl() As String
        Get
            Return _sourceUrl
        End Get
        Set(ByVal value As String)
            _sourceUrl = value
        End Set
    End Property

    Friend Property TargetUrl() As String
        Get
            Return _targetUrl
        End Get
        Set(ByVal value As String)
            _targetUrl = value
        End Set
    End Property

    Friend ReadOnly Property IsCaseOpened() As Boolean
        Get
            Return _canPrint
        End Get
    End Property

    Friend ReadOnly Property IsMultiSheet() As Boolean
        Get
            Return QueryOnly
        End Get
    End Property

    Friend ReadOnly Property IsImportMode() As Boolean
        Get
            Return _canExport
        End Get
    End Property

    Friend ReadOnly Property IsExportMode() As Boolean
        Get
            Return _canDeleteDetail
        End Get
    End Property

    Friend Property IsPicLocked() As Boolean
        Get
            Return _isPicLocked
        End Get
        Set(ByVal value As Boolean)
            _isPicLocked = value
        End Set
    End Property

    Friend Property IsLinkLocked() As Boolean
        Get
            Return _isLinkLocked
        End Get
        Set(ByVal value As Boolean)
            _isLinkLocked = value
        End Set
    End Property

    Friend Property IsTableLocked() As Boolean
        Get
            Return _isTableLocked
        End Get
        Set(ByVal value As Boolean)
            _isTableLocked = value
        End Set
    End Property

    Friend Property ActiveTable() As XlTable
        Get
            If _activeTable IsNot Nothing Then
                Return _activeTable
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As XlTable)
            If value IsNot Nothing Then
                _activeTable = value
            Else
                _activeTable = Nothing
            End If
        End Set
    End Property

    Friend Property ActiveField() As XlField
        Get
            If _activeField IsNot Nothing Then
                Return _activeField
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As XlField)
            If value IsNot Nothing Then
                _activeField = value
            Else
                _activeField = Nothing
            End If
        End Set
    End Property

    Friend Property CurrentValue() As Object
        Get
            Return _currentValue
        End Get
        Set(ByVal value As Object)
            _currentValue = value
        End Set
    End Property

    Friend ReadOnly Property RuleQueries() As cRuleQrys
        Get
            Return QueryRules
        End Get
    End Property

    Friend ReadOnly Property OpGroups2() As List(Of cTmpOpGroup)
        Get
            Return OpGroups
        End Get
    End Property

    Friend ReadOnly Property MainRules() As cRules
        Get
            Return _rules
        End Get
    End Property

    Friend ReadOnly Property AltRules() As cRules
        Get
            Return ReportRules
        End Get
    End Property

    Friend ReadOnly Property IsRuleReady() As Boolean
        Get
            Return _hasNoClearField
        End Get
    End Property

    Friend ReadOnly Property RuleAgent() As cRuleAgent
        Get
            Return _ruleAgent
        End Get
    End Property

    Public Property IsReadOnlyCase() As Boolean
        Get
            Return IsReadOnlyMode
        End Get
        Set(ByVal value As Boolean)
            IsReadOnlyMode = value
        End Set
    End Property

    Public Property IsModified() As Boolean
        Get
            Return AppendPicFlag
        End Get
        Set(ByVal value As Boolean)
            AppendPicFlag = value
        End Set
    End Property

    Public Property IsValidated() As Boolean
        Get
            Return _isValidated
        End Get
        Set(ByVal value As Boolean)
            _isValidated = value
        End Set
    End Property

    Public Property IsLocked2() As Boolean
        Get
            Return _isLocked
        End Get
        Set(ByVal value As Boolean)
            _isLocked = value
        End Set
    End Property

    Public Property IsHiddenCase() As Boolean
        Get
            Return _isHiddenCase
        End Get
        Set(ByVal value As Boolean)
            _isHiddenCase = value
        End Set
    End Property

    Public Property TempTag() As String
        Get
            Return _tempTag
        End Get
        Set(ByVal value As String)
            _tempTag = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by UserName, which ApplyPicUpdate and ApplyLinkUpdate pass to Db2Local_.
    ''' </summary>
    Public Property PicFolder() As String
        Get
            Return UserName
        End Get
        Set(ByVal value As String)
            UserName = value
        End Set
    End Property

    Public Property RowLimit() As Integer
        Get
            Return PrintSeq
        End Get
        Set(ByVal value As Integer)
            PrintSeq = value
        End Set
    End Property

    Public Property UserName2() As String
        Get
            Return SessionKey
        End Get
        Set(ByVal value As String)
            SessionKey = value
        End Set
    End Property

    Public Property OwnerName() As String
        Get
            Return PrintUser
        End Get
        Set(ByVal value As String)
            PrintUser = value
        End Set
    End Property

    Friend Property SheetTag() As String
        Get
            Return ProtectedSheets
        End Get
        Set(ByVal value As String)
            ProtectedSheets = value
        End Set
    End Property

    Public ReadOnly Property Tables() As XlTables
        Get
            Return _tables
        End Get
    End Property

    Public Property CaseKey() As String
        Get
            Return _caseKey
        End Get
        Set(ByVal value As String)
            _caseKey = value
        End Set
    End Property

    ''' <summary>
    ''' Needs _ruleAgent to be assigned before reading; it is True when the agent reports it is not
    ''' empty.
    ''' </summary>
    Public ReadOnly Property HasRules() As Boolean
        Get
            Return Not _ruleAgent.IsEmpty
        End Get
    End Property

    Public Property IsCompact() As Boolean
        Get
            Return IsPreview
        End Get
        Set(ByVal value As Boolean)
            IsPreview = value
        End Set
    End Property

    Friend Property IsUndoable() As Boolean
        Get
            Return _isUndoable
        End Get
        Set(ByVal value As Boolean)
            _isUndoable = value
        End Set
    End Property

    ''' <summary>
    ''' Marks the book as ready and default-saved, but binds no workbook, operator, RtTables or
    ''' Path.
    ''' </summary>
    Public Sub New()
        MyBase.New(CESEnum_BookType.BkCase)
        _isReady = True
        _isDefaultSaved = True
    End Sub

    ''' <summary>
    ''' Binds the book name and operator through the base class before assigning RtTables and Path.
    ''' _isReady stays False here, unlike with the parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal bookName As String, ByVal xlOper As xlOperator, ByVal filePath As String, ByVal rtTableSet As ESRtTables)
        MyBase.New(CESEnum_BookType.BkCase)
        MyBase.BindCcVvCell(bookName, xlOper)
        RtTables = rtTableSet
        Path = filePath
        _isDefaultSaved = True
    End Sub

    ''' <summary>
    ''' Handles case_link and case_pic the same way. Row paths are rebuilt first, then each row's no
    ''' is moved into fromNo and cleared, and finally kk is moved to newKey. Paths must be fixed
    ''' first, because the per-row update selects rows by no, and no is nulled afterwards.
    ''' </summary>
    Public Sub RelocateCaseFiles(ByVal newKey As String)
        Dim setParams As New cESParams
        Dim whereParams As New cESParams
        Dim rs As IESRecordset
        Dim fileNo As String, filePath As String
        For Each tableName As String In New String() {"case_link", "case_pic"}
            whereParams.Clear()
            whereParams.SetText(0, "kk", _caseKey, False, False, Nothing)
            rs = Dba.ExecQuery("select no,path from " & tableName & " where no<>'' and kk=?", whereParams, Nothing)
            Do While Not rs.eof
                fileNo = rs.fieldsText("no", Nothing)
                filePath = rs.fieldsText("path", Nothing)
                ' A path that is not empty and does not contain the current key is kept. An empty
                ' path, or one containing the key, is rebuilt through picToLocal, with kind 2 for
                ' links and 1 for pictures.
                If filePath <> "" AndAlso Not filePath.Contains(_caseKey) Then
                    rs.MoveNext()
                Else
                    filePath = SharedState.ServerManager.picToLocal(fileNo, CInt(IIf(tableName = "case_link", 2, 1)))
                    whereParams.Clear()
                    whereParams.SetText(0, "path", filePath, False, False, Nothing)
                    whereParams.SetText(1, "no", fileNo, False, False, Nothing)
                    Dba.ExecSql("update " & tableName & " set path=? where no=?", whereParams, Nothing, False, Nothing)
                    rs.MoveNext()
                End If
            Loop
            whereParams.Clear()
            whereParams.SetText(0, "kk", _caseKey, False, False, Nothing)
            ' whereParams still holds the old key after this call, and UpdateTable reuses it as
            ' its WHERE clause, so exactly these rows get newKey.
            Dba.ExecSql("update " & tableName & " set fromNo=no,no=null where kk=?", whereParams, Nothing, False, Nothing)
            setParams.Clear()
            setParams.SetText(0, "kk", newKey, False, False, Nothing)
            Dba.UpdateTable(tableName, setParams, whereParams, Nothing, Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Inserts count rows or columns into a table and keeps the table model, locks, merges, links
    ''' and form controls in step. A sheetId or pos of 0 means the active sheet, row or column. It
    ''' returns False when the operator refuses the insert or when an error occurs; errors are
    ''' echoed, not rethrown. Error 28612 is raised when no table is found, and 28622 when pos lies
    ''' outside the table bounds.
    ''' </summary>
    Public Function InsertRowsOrCols(Optional ByVal tabStyle As CESEnum_TabStyle = CESEnum_TabStyle.byRow, Optional ByVal sheetId As Integer = 0, Optional ByVal pos As Integer = 0, Optional ByVal count As Integer = 1, Optional ByVal table As XlTable = Nothing, Optional ByVal insertFlag As Integer = 0, Optional ByVal noTail As Boolean = False, Optional ByVal keepMerge As Boolean = False, Optional ByVal lockNew As Boolean = False, Optional ByVal fromReplay As Boolean = False) As Boolean
        Dim startPos As Integer, endPos As Integer
        If sheetId = 0 Then
            sheetId = [Operator].activeSheetId
        End If
        If pos = 0 Then
            pos = CInt(IIf(tabStyle = CESEnum_TabStyle.byRow, [Operator].activeRow, [Operator].activeColumn))
        End If
        Dim excelWasOn As Boolean = False
        Dim eventsWereOn As Boolean = False
        Dim wasProtected As Boolean = False
        Dim refreshWasOn As Boolean = False
        Dim unmerged As Boolean = False
        Dim queuedItem As CellItem = Nothing
        Try
            If table Is Nothing Then
                table = FindTableAt(sheetId, tabStyle, pos)
            End If
            If table Is Nothing Then
                ErrorControl.RaiseError(28612, "")
            End If
            ' Returns the previous state, so Finally re-enables Excel only if it was on before.
            excelWasOn = [Operator].EnableExcel(False)
            eventsWereOn = DisableEvents()
            ' The queued item is built before any adjustment, so it carries the requested pos, and
            ' is queued only once the sheet insert succeeds. Replay passes fromReplay=True and goes through the same header shift
            ' below, so the position ends up the same on both sides. Replayed and noTail inserts
            ' are never queued.
            If _collectItems AndAlso Not noTail AndAlso Not fromReplay Then
                ' The recorded range takes pos on the insert axis and the table's first row or
                ' column on the other axis.
                Dim rng As XlRange = New XlRange With {.sheetIdx = sheetId, .Row1 = CInt(IIf(tabStyle = CESEnum_TabStyle.byRow, pos, table.CurrentRange.Row1)), .Column1 = CInt(IIf(tabStyle = CESEnum_TabStyle.byRow, table.CurrentRange.Column1, pos))}
                queuedItem = New CellItem With {.UpdateOp = UpdateKind.InsertRC, .Range = rng, .TabStyle = tabStyle, .NofInsOrDel = count}
            End If
            refreshWasOn = DisableScreenRefresh()
            wasProtected = UnprotectWorkbook(False)
            ' Fills startPos and endPos by reference with the bounds that pos must fall within.
            GetTableBounds(tabStyle, table.SheetId, pos, startPos, endPos)
            If Not (pos >= startPos And pos <= endPos) Then
                ErrorControl.RaiseError(28622, "")
            End If
            ' VB gives And priority over Or, so this reads as (byRow and pos at first row) or
            ' (byCol and pos at first column). For example, with a table starting at row 3, a
            ' byRow insert at 3 moves to 4.
            If tabStyle = CESEnum_TabStyle.byRow And pos = table.CurrentRange.Row1 Or tabStyle = CESEnum_TabStyle.byCol And pos = table.CurrentRange.Column1 Then
                pos = pos + 1
            End If
            Dim atEnd As Boolean = False
            ' atEnd is True only when the adjusted pos is the table's last row or column. noTail
            ' forces it to False.
            If Not noTail Then
                If tabStyle = CESEnum_TabStyle.byRow Then
                    atEnd = (pos = table.CurrentRange.Row2)
                ElseIf tabStyle = CESEnum_TabStyle.byCol Then
                    atEnd = (pos = table.CurrentRange.Column2)
                End If
            End If
            If Not keepMerge Then
                ' Merged fields are split before the insert and merged again in Finally, even if
                ' the insert fails.
                unmerged = UnmergeMergedFields(table)
            End If
            ' On failure, nothing has been queued or shifted yet, and Finally still restores
            ' state.
            If Not [Operator].InsertRC(tabStyle, sheetId, pos, count, atEnd, insertFlag, keepMerge) Then
                Return False
            End If
            If queuedItem IsNot Nothing Then
                Snapshots.Add(queuedItem)
            End If
            ' Moves the table and field models on this sheet to match the rows or columns just
            ' inserted.
            ShiftTablesOnSheet(tabStyle, sheetId, pos, count, noTail)
            ' Range of new rows or columns. With pos 10 and count 3, it is 10..12 when not at the
            ' end, and 11..13 at the end.
            Dim firstPos As Integer = pos
            If atEnd Then
                firstPos = firstPos + 1
            End If
            Dim lastPos As Integer = pos + count
            If Not atEnd Then
                lastPos = lastPos - 1
            End If
            If lockNew Then
                ApplyLockRange(table, tabStyle, firstPos, lastPos)
            End If
            If Not noTail AndAlso Not keepMerge Then
                ' Links are reapplied over the whole table span on its own axis, taken from
                ' table.Style rather than tabStyle. For example, a byRow table on rows 5..9 passes
                ' start 5 and length 5.
                ApplyLinksToSheet(tabStyle, sheetId, CInt(IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row1, table.CurrentRange.Column1)), CInt(IIf(table.Style = CESEnum_TabStyle.byRow, table.CurrentRange.Row2 - table.CurrentRange.Row1 + 1, table.CurrentRange.Column2 - table.CurrentRange.Column1 + 1)))
                ' When inserting at the end with insertFlag 0, one extra row or column is included
                ' in the refresh.
                RefreshFormControls(tabStyle, sheetId, pos, CInt(count + IIf(atEnd AndAlso insertFlag = 0, 1, 0)))
            End If
            Return True
        Catch ex As COMException
            ErrorControl.EchoError(ex, ex.ErrorCode, "InsertRow", AppInstance.ExcelAppHwnd)
        Catch ex As Exception
            ErrorControl.EchoError(ex, -595, "InsertRow", AppInstance.ExcelAppHwnd)
        Finally
            ' A failure while re-merging is swallowed so that protection, refresh, events and
            ' Excel are still restored.
            Try
                If unmerged Then
                    RestoreMerges(table)
                End If
            Catch ex As Exception
            End Try
            If wasProtected Then
                ProtectWorkbook(0)
            End If
            If refreshWasOn Then
                EnableScreenRefresh()
            End If
            If eventsWereOn Then
                EnableEvents()
            End If
            If excelWasOn Then
                [Operator].EnableExcel(True)
            End If
        End Try
        ' Reached only after an error was caught and echoed.
        Return False
    End Function

    ''' <summary>
    ''' Unlocks the new rows or columns, firstPos..lastPos, field by field, taking the other axis
    ''' from each field's current range. Fields marked isLock or lockeFormulaDone are skipped.
    ''' isSingle is True when exactly one row or column was inserted.
    ''' </summary>
    Private Sub ApplyLockRange(ByVal table As XlTable, ByVal tabStyle As CESEnum_TabStyle, ByVal firstPos As Integer, ByVal lastPos As Integer)
        Dim col1 As Integer, col2 As Integer, row1 As Integer, row2 As Integer
        Dim isSingle As Boolean = (firstPos = lastPos)
        If tabStyle = CESEnum_TabStyle.byRow Then
            row1 = firstPos
            row2 = lastPos
        Else
            col1 = firstPos
            col2 = lastPos
        End If
        For i As Integer = 1 To table.FieldNum
            With table(i)
                If Not .isLock Then
                    If Not .lockeFormulaDone Then
                        ' OrElse binds loosest, so every field of a non-cross table qualifies. In
                        ' a cross table, headMark 0 is skipped, headMark 1 qualifies only for row
                        ' inserts, headMark 2 only for column inserts, and other marks always
                        ' qualify.
                        If table.Style <> CESEnum_TabStyle.cross OrElse .headMark <> 0 AndAlso (.headMark <> 1 OrElse tabStyle = CESEnum_TabStyle.byRow) AndAlso (.headMark <> 2 OrElse tabStyle = CESEnum_TabStyle.byCol) Then
                            If tabStyle = CESEnum_TabStyle.byRow Then
                                col1 = .CurrentRange.Column1
                                col2 = .CurrentRange.Column2
                            Else
                                row1 = .CurrentRange.Row1
                                row2 = .CurrentRange.Row2
                            End If
                            [Operator].SetRngLocked(.sheetId, row1, row2, col1, col2, False, isSingle, CESEnum_SetPromptStyleType.ByLockChange)
                        End If
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Unmerges every active merged field, meaning Status and isMerge are both set. It returns True
    ''' if at least one was found, which tells InsertRowsOrCols that RestoreMerges must run.
    ''' </summary>
    Private Function UnmergeMergedFields(ByVal table As XlTable) As Boolean
        Dim found As Boolean
        Dim fld As XlField = Nothing
        found = False
        For i As Integer = 1 To table.FieldNum
            fld = table(i)
            With fld
                If .Status AndAlso .isMerge Then
                    found = True
                    UnmergeMergedFields(table.Style, fld)
                End If
            End With
        Next
        Return found
    End Function

    ''' <summary>
    ''' The last argument flags picture fields to the operator's unmerge.
    ''' </summary>
    Private Sub UnmergeMergedFields(ByVal tabStyle As CESEnum_TabStyle, ByVal fld As XlField)
        [Operator].UnMerge(tabStyle, fld.sheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2, fld.BaseType = CESEnum_BaseType.tpPic)
    End Sub

    ''' <summary>
    ''' Uses the same Status and isMerge test as UnmergeMergedFields to pick the fields to merge
    ''' again.
    ''' </summary>
    Private Sub RestoreMerges(ByVal table As XlTable)
        Dim fld As XlField = Nothing
        For i As Integer = 1 To table.FieldNum
            fld = table(i)
            If fld.Status AndAlso fld.isMerge Then
                RestoreMerges(fld)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Re-merges one field, passing the current range of the field it depends on. The dependency is
    ''' looked up by key, so MergeDependFld 7 becomes "F7". When there is no dependency or the
    ''' lookup yields Nothing, the source coordinates stay 0. Linked fields get their link reapplied
    ''' afterwards.
    ''' </summary>
    Private Sub RestoreMerges(ByVal fld As XlField)
        Dim srcCol1 As Integer, srcCol2 As Integer
        Dim srcFld As XlField
        Dim table As XlTable = CType(fld.Parent, XlTable)
        srcFld = Nothing
        If fld.MergeDependFld > 0 Then
            srcFld = table("F" & CStr(fld.MergeDependFld))
        End If
        Dim srcRow1 As Integer, srcRow2 As Integer
        If srcFld IsNot Nothing Then
            srcRow1 = srcFld.CurrentRange.Row1
            srcRow2 = srcFld.CurrentRange.Row2
            srcCol1 = srcFld.CurrentRange.Column1
            srcCol2 = srcFld.CurrentRange.Column2
        End If
        [Operator].setMerge(table.Style, table.SheetId, fld.CurrentRange.Row1, fld.CurrentRange.Column1, fld.CurrentRange.Row2, fld.CurrentRange.Column2, Not (fld.LinkType = Enum_LinkType.None), srcRow1, srcCol1, srcRow2, srcCol2, fld.BaseType = CESEnum_BaseType.tpPic)
        If fld.Status AndAlso fld.LinkType <> Enum_LinkType.None Then
            ApplyLinkToField(fld, 0, 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as the source field of any active merged field has a formula in its
    ''' top-left cell. Sources are matched by fldId here, not by the "F" key used in RestoreMerges.
    ''' A source without a formula ends the inner search for that field only. Any exception gives
    ''' False.
    ''' </summary>
    Private Function MergeSourceHasFormula(ByVal table As XlTable) As Boolean
        Dim hasFormula As Boolean
        Dim fld As XlField, srcFld As XlField
        Try
            fld = Nothing
            srcFld = Nothing
            hasFormula = False
            For i As Integer = 1 To table.FieldNum
                fld = table(i)
                With fld
                    If .Status AndAlso .isMerge AndAlso .MergeDependFld > 0 Then
                        For j As Integer = 1 To table.FieldNum
                            srcFld = table(j)
                            If srcFld.fldId = .MergeDependFld Then
                                hasFormula = [Operator].CellHasFormula(srcFld.sheetId, srcFld.CurrentRange.Row1, srcFld.CurrentRange.Column1)
                                If Not hasFormula Then
                                    Exit For
                                End If
                                Return True
                            End If
                        Next
                    End If
                End With
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

End Class
