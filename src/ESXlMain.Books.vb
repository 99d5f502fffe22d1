Imports System.IO

''' <summary>
''' The open books: a CaseBook for each case and a TempSheetTable for each template, kept in one
''' BookHandlerList by workbook full name.
''' </summary>
Partial Public Class ESXlMain
    ''' <summary>
    ''' Every book the add-in tracks, keyed by its workbook full path: OpenCaseBook and OpenTmpBook
    ''' add to it, AfterClose removes from it, and every lookup below scans or indexes it.
    ''' </summary>
    Private m_books As New BookHandlerList

#Region "工作簿清单"
    ''' <summary>
    ''' 按全名(或文件名)找本插件的工作簿
    ''' </summary>
    Friend Function FindBook(ByVal fullName As String) As SheetExporterBase
        ' An empty or missing name returns Nothing before any lookup.
        If String.IsNullOrEmpty(fullName) Then Return Nothing
        ' The exact full-name key is tried first.
        If m_books.Contains(fullName) Then Return m_books.GetItem(fullName)
        ' If no key matches, each book's file name is compared without regard to case, so a bare
        ' name such as "K1.xlsx" finds a book keyed by its full path. The first match in list
        ' order wins.
        For Each book As SheetExporterBase In m_books
            If String.Equals(book.GetFileName(), fullName, StringComparison.OrdinalIgnoreCase) Then Return book
        Next
        Return Nothing
    End Function

    Friend Function ActiveBook() As SheetExporterBase
        ' The Operator's active workbook is resolved through FindBook, so an untracked workbook
        ' gives Nothing.
        Return FindBook([Operator].ActiveWorkbookFullName)
    End Function

    Friend Function ActiveCase() As CaseBook
        ' This gives Nothing both when no tracked book is active and when the active book is a
        ' template.
        Return TryCast(ActiveBook(), CaseBook)
    End Function

    Friend Function FindCaseByKey(ByVal kk As String) As CaseBook
        ' Template books are skipped by the type test. The first case whose CaseKey equals kk is
        ' returned.
        For Each book As SheetExporterBase In m_books
            If TypeOf book Is CaseBook AndAlso CType(book, CaseBook).CaseKey = kk Then Return CType(book, CaseBook)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 案件rcId: 已打开的, 否则在后台只读打开(opened为True, 用完由调用者关闭)
    ''' </summary>
    Private Function CaseForJob(ByVal rcId As String, ByRef opened As Boolean) As CaseBook
        ' opened tells the caller that it must close the case afterwards; it stays True even if
        ' the open below fails.
        Dim book As CaseBook = FindCaseByKey(rcId)
        opened = book Is Nothing
        If opened Then
            ' The case opens read-only, hidden and without activation. OpenCase reports its own
            ' errors and does not rethrow them, so the second lookup can still return Nothing.
            OpenCase(rcId, True, "", "", False, False, Nothing, True, False, -1, True, "", False, False, False, False, False, False)
            book = FindCaseByKey(rcId)
        End If
        Return book
    End Function

    Private Function FindBookByRtId(ByVal rtId As String, ByVal bookType As CESEnum_BookType) As SheetExporterBase
        For Each book As SheetExporterBase In m_books
            ' Both the path and the book type must match, so a template and a case that share rtId
            ' stay apart.
            If book.GetPath() = rtId AndAlso book.GetBookType() = bookType Then Return book
        Next
        Return Nothing
    End Function

    Private Function BookNames() As List(Of String)
        Dim names As New List(Of String)
        For Each book As SheetExporterBase In m_books
            ' Full paths are listed in the list's own order.
            names.Add(book.GetFullPath())
        Next
        Return names
    End Function

    Private Shared Sub ShowError(ByVal ex As Exception, ByVal source As String)
        ' Only ESCustomedException carries a number; any other exception is reported with -1.
        Dim number As Integer = If(TypeOf ex Is ESCustomedException, CType(ex, ESCustomedException).Number, -1)
        ErrorControl.EchoError(number, ex.Message, source)
    End Sub

    Private Shared Function BookError(ByVal book As SheetExporterBase) As Exception
        ' The book's last error text and number become an exception, so a failed step inside
        ' OpenCaseBook's Try unwinds into its cleanup.
        Return New ESCustomedException(book.GetErrDescription(), book.GetErrNumber())
    End Function
#End Region

#Region "新建和打开案件"
    ''' <summary>
    ''' 由菜单(最近模板或快捷方式)新建案件
    ''' </summary>
    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal bShortCut As Boolean)
        ' The menu path always creates a fresh case: no rcId is passed, so CreateCase generates a
        ' key. recent is the inverse of bShortCut.
        NewCase(rtId, rtName, False, "", False, False, "", Nothing, -1, Not bShortCut, Nothing)
    End Sub

    ''' <summary>
    ''' 按模板新建案件: 模板工作簿打开后由CaseBook按案件数据(及AddInitData的初值)填写; rcId非空时作为新案件的kk.
    ''' 填下一张(isNextOne)时关闭上一张案件keyOfLastbook
    ''' </summary>
    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal isNextOne As Boolean, ByVal keyOfLastbook As String, ByVal isCaxForm As Boolean, ByVal needRestoreWorkBench As Boolean, ByVal rcId As String, ByVal caller As Object, ByVal bannerId As Integer, ByVal recent As Boolean, ByVal srcBook As Object)
        Try
            ' Template lookup uses key kind 1. An empty rcId lets CreateCase generate the key.
            CreateCase(GetTemplate(rtId, 1), rcId, Nothing)
            ' The previous case is looked up and closed without saving, and only after the new
            ' case has opened; a failure above skips the close.
            Dim last As CaseBook = If(isNextOne, FindCaseByKey(keyOfLastbook), Nothing)
            If last IsNot Nothing Then CloseTrackedBook(last.GetFullPath())
        Catch ex As Exception
            ShowError(ex, "NewCase")
        End Try
    End Sub

    ''' <summary>
    ''' 按模板名称(keyType 2)或编号(3)新建案件; closePre时随后关闭原来的当前案件
    ''' </summary>
    Public Function NewReport(ByVal rtKey As String, ByVal closePre As Boolean, ByVal keyType As Integer) As Boolean
        Try
            ' The current book is captured first, because opening the new case makes it the active
            ' book.
            Dim previous As SheetExporterBase = ActiveBook()
            ' keyType 2 looks the template up by kind 2; any other value, 3 included, falls to
            ' kind 1.
            CreateCase(GetTemplate(rtKey, If(keyType = 2, 2, 1)), "", Nothing)
            If closePre AndAlso previous IsNot Nothing Then CloseTrackedBook(previous.GetFullPath())
            ' True is returned once the new case exists, whether or not a previous book was
            ' closed.
            Return True
        Catch ex As Exception
            ShowError(ex, "NewReport")
            Return False
        End Try
    End Function

    Private Function GetTemplate(ByVal rtKey As String, ByVal keyName As Integer) As cTmp
        Dim repo As New cTmpRepo
        ' Connects with the shared connection state and empty extra arguments.
        repo.Connect(SharedState.ConnectionState, "", "")
        Dim tmp As cTmp = repo.GetOne(rtKey, keyName, False, False)
        ' GetOne returning Nothing is turned into an exception that carries the repository's own
        ' error text and number.
        If tmp Is Nothing Then Throw New ESCustomedException(repo.ErrDescription, repo.ErrNumber)
        Return tmp
    End Function

    Private Function CreateCase(ByVal tmp As cTmp, ByVal kk As String, ByVal copyFrom As CaseBook) As CaseBook
        ' A missing key gets a new one from CaseStore for this template's RtId.
        If String.IsNullOrEmpty(kk) Then kk = CaseStore.NewCaseKey(SharedState.ConnectionState, tmp.RtId)
        Dim book As CaseBook = OpenCaseBook(tmp, kk, True, False, "", "", "", False, False, copyFrom)
        ' The key is recorded in m_newCases only after OpenCaseBook returns; a throw there leaves
        ' it unrecorded.
        m_newCases.Add(kk)
        Return book
    End Function

    ''' <summary>
    ''' 打开案件rcId(已打开时激活它)
    ''' </summary>
    Public Sub OpenCase(ByVal rcId As String, ByVal isReadonly As Boolean, ByVal wiId As String, ByVal hideSpec As String, ByVal isCaxForm As Boolean, ByVal recent As Boolean, ByVal caller As Object, ByVal noCheckAuth As Boolean, ByVal isPreview As Boolean, ByVal bannerId As Integer, ByVal isHidden As Boolean, ByVal externalRules As String, ByVal activate As Boolean, ByVal canUpd As Boolean, ByVal canRedo As Boolean, ByVal showWi As Boolean, ByVal forceRefresh As Boolean, ByVal isAudit As Boolean)
        Try
            Dim book As CaseBook = FindCaseByKey(rcId)
            ' An already open case is only activated. The remaining arguments, read-only included,
            ' have no effect on it.
            If book IsNot Nothing Then
                [Operator].setActivateWorkBook(book.GetFileName())
                Exit Sub
            End If
            ' The case's template is found through the RtId that the store holds for rcId.
            Dim tmp As cTmp = GetTemplate(CaseStore.GetCaseRtId(SharedState.ConnectionState, rcId), 1)
            book = OpenCaseBook(tmp, rcId, False, isReadonly, wiId, hideSpec, externalRules, isPreview, forceRefresh, Nothing)
            ' These flags are set after OpenCaseBook has already run OnWorkbookActivate once.
            book.IsHiddenCase = isHidden
            ' A case the caller may restore shows Redo.
            book.IsUndoable = canRedo
            ' A second activation is needed because ApplyCaseMenuState reads IsUndoable for the
            ' Redo item, and the first activation ran before it was set.
            If canRedo Then OnWorkbookActivate(book.GetFullPath(), book.GetFileName())
        Catch ex As Exception
            ShowError(ex, "OpenCase")
        End Try
    End Sub

    ''' <summary>
    ''' 打开案件工作簿并由CaseBook填写: 新案件先在本地库中建立其简单表的记录, 已有案件先把其数据读入本地库
    ''' </summary>
    ''' <remarks>
    ''' The case's saved workbook is opened when its template keeps it (SaveFile) and the store has one, else
    ''' the template's, on which the case places its data, pictures and links. A failure closes the workbook again.
    ''' </remarks>
    Private Function OpenCaseBook(ByVal tmp As cTmp, ByVal kk As String, ByVal isNew As Boolean, ByVal isReadonly As Boolean, ByVal wiId As String, ByVal hideSpec As String, ByVal externalRules As String, ByVal isPreview As Boolean, ByVal forceRefresh As Boolean, ByVal copyFrom As CaseBook) As CaseBook
        Dim cs As CESTypeConnState = SharedState.ConnectionState
        ' The case's local database is opened before anything else, because the simple rows and
        ' the CaseBook both use it.
        Dim db As String = CaseStore.OpenCaseDb(cs, kk, tmp.RtId)
        Dim rtTables As ESRtTables = DataLoader.GetRtTables(tmp.RtId)
        ' Only a new case gets its one-row-per-simple-table records created.
        If isNew Then AddSimpleRows(db, kk, rtTables)
        Dim dir As String = DBHelper.GetKKWkDir(cs, kk)
        ' CreateDirectory does nothing when the folder already exists, so reopening a case reuses
        ' its folder.
        Directory.CreateDirectory(dir)
        Dim file As String = ""
        ' The saved case workbook is used only for an existing case whose template has SaveFile
        ' set.
        If Not isNew AndAlso tmp.Prop.SaveFile Then file = CaseStore.BookToLocal(cs, "case", kk, dir)
        ' An empty result from the first attempt, or a new case, falls back to the template's
        ' workbook.
        If file = "" Then file = CaseStore.BookToLocal(cs, "tmp", tmp.RtId, dir)
        If file = "" Then Throw New ESCustomedException(tmp.Name & ": no workbook in the store", -1)
        ' Excel keeps one book of a name open: a case's workbook is named by its key.
        Dim caseFile As String = Path.Combine(dir, kk & Path.GetExtension(file))
        If file <> caseFile Then
            ' The copy overwrites any earlier file of that name, and the fetched file is deleted,
            ' so one workbook per case remains in the folder.
            IO.File.Copy(file, caseFile, True)
            IO.File.Delete(file)
            file = caseFile
        End If
        ' Runs for new cases only, before the workbook opens.
        If isNew Then ExportInitSource()
        If Not [Operator].openBook(dir, file, CESEnum_BookType.BkCase) Then Throw New ESCustomedException(file, -1)
        Dim book As New CaseBook(db, [Operator], tmp.RtId, rtTables)
        ' The full path is read from the active workbook, which relies on openBook leaving the
        ' just-opened book active.
        book.SetFullPath([Operator].ActiveWorkbookFullName)
        Try
            book.CaseKey = kk
            book.PicFolder = dir
            book.UserName2 = cs.loginInfo.sesId
            book.OwnerName = ""
            ' TempTag holds the work item id; ReturnWi_VBA and the untread menu item read it.
            book.TempTag = wiId
            book.IsReadOnlyCase = isReadonly
            book.IsCompact = isPreview
            book.SetIsReadOnly(isReadonly)
            book.SetLabel(tmp.Name)
            ' The book is tracked before the load steps, so lookups by full path work during them;
            ' the Catch below takes it out again.
            m_books.Add(book, book.GetFullPath())
            book.LoadTemplateProperties()
            ' Tables must load before permissions, rules, operation groups and field ranges. Any
            ' failure throws the book's own error.
            If Not book.InitTables() Then Throw BookError(book)
            book.LoadUserPermissions()
            book.LoadRules()
            book.LoadOpGroups()
            book.RefreshFieldRanges()
            ' A saved case's tables may have grown: their extents come from its workbook too.
            If Not isNew Then book.RefreshFieldRanges(False)
            ' A copy source fills the new case's tables before the initial data is saved.
            If copyFrom IsNot Nothing AndAlso Not book.CopyCaseTables(copyFrom, "") Then Throw BookError(book)
            If isNew Then SaveInitData(book)
            ' Shared-document updates for kk are delivered to ApplyShareDocUpdate from here on;
            ' the Catch undoes this with OnCaseClose.
            book._collectItems = SharedState.ShareDocs.OnCaseOpen(kk, AddressOf ApplyShareDocUpdate)
            ' The case fills itself last, after all of the above is loaded.
            If Not book.OpenCase("", hideSpec, externalRules, False, forceRefresh) Then Throw BookError(book)
            SharedState.ShareDocs.OnCaseOpenEnd(kk)
            ' A reopened case shows what the store holds: nothing to save until it is edited.
            If Not isNew Then ExcelHost.ExcelApplication.ActiveWorkbook.Saved = True
        Catch ex As Exception
            ' Cleanup undoes the tracking and the share registration, then closes the workbook
            ' without saving.
            m_books.Remove(book.GetFullPath())
            SharedState.ShareDocs.OnCaseClose(kk)
            Try
                ' Errors while closing are swallowed, so the bare Throw rethrows the original
                ' failure.
                [Operator].CloseBook(True, False, book.GetFileName())
            Catch closeError As Exception
            End Try
            Throw
        End Try
        ' The menus are set only once the case has fully opened.
        OnWorkbookActivate(book.GetFullPath(), book.GetFileName())
        Return book
    End Function

    ''' <summary>
    ''' 简单表每个案件一条记录, 保存时只更新它: 新案件先建立这条记录
    ''' </summary>
    Private Shared Sub AddSimpleRows(ByVal db As String, ByVal kk As String, ByVal rtTables As ESRtTables)
        ' The accessor works on the case's local database, not on the server.
        Dim dba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(db, "")
        For i As Integer = 0 To rtTables.Count - 1
            ' Tables of other styles get no row here.
            If rtTables.Item(i).Style = CESEnum_TabStyle.simple Then
                Dim values As New CLDBCommon.cESParams
                values.SetText(0, "kk", kk)
                ' The table name is "T" plus the table Id, e.g. Id 12 gives "T12". Its only column
                ' set is kk.
                dba.InsertTable("T" & rtTables.Item(i).Id, values)
            End If
        Next
    End Sub

    ''' <summary>
    ''' 协同编辑服务器转来其他用户的修改, 在界面线程上重放到案件
    ''' </summary>
    Private Sub ApplyShareDocUpdate(ByVal rcId As String, ByVal updId As Integer, ByVal updStack As String)
        ' The update arrives off the UI thread. The case is looked up again on the UI thread, so
        ' an update for a case closed in the meantime does nothing.
        Invoke(Sub()
                   Dim book As CaseBook = FindCaseByKey(rcId)
                   If book IsNot Nothing Then book.ApplyUpdateStack(updId, updStack)
               End Sub, Nothing, True)
    End Sub

    ''' <summary>
    ''' 当前案件复制为同一模板的新案件(复制其不清除的字段)
    ''' </summary>
    Public Sub CaseCopyNew(ByVal fromActive As Boolean)
        Try
            Dim source As CaseBook = ActiveCase()
            ' Nothing happens unless the active book is a case.
            If source Is Nothing Then Exit Sub
            ' The source's current sheet values go to its local database first, so the copy reads
            ' what is shown on screen.
            source.ExportToLocalDb()
            ' The new case uses the source's template through GetPath and gets a fresh key.
            CreateCase(GetTemplate(source.GetPath(), 1), "", source)
        Catch ex As Exception
            ShowError(ex, "CaseCopyNew")
        End Try
    End Sub

    ''' <summary>
    ''' 重新保存案件rcId: 未打开时打开, 保存后再关闭
    ''' </summary>
    Public Sub ResaveCase(ByVal rcId As String, ByRef succeed As Boolean)
        Dim book As CaseBook = FindCaseByKey(rcId)
        Dim opened As Boolean = book Is Nothing
        If opened Then
            ' An unopened case opens editable and hidden. If that fails, succeed is left as the
            ' caller passed it.
            OpenCase(rcId, False, "", "", False, False, Nothing, True, False, -1, True, "", False, True, False, False, False, False)
            book = FindCaseByKey(rcId)
            If book Is Nothing Then Exit Sub
        Else
            ' SaveCase works on the active book, so an already open case is activated before
            ' saving.
            [Operator].setActivateWorkBook(book.GetFileName())
        End If
        Dim errMsg As String = ""
        ' The save's error text is discarded; only the result is returned through succeed.
        succeed = SaveCase(False, True, False, False, errMsg, True)
        ' Only a case opened here is closed, without a further save.
        If opened Then CloseTrackedBook(book.GetFullPath())
    End Sub

    ''' <summary>
    ''' 打开工作事项所在的案件
    ''' </summary>
    Public Sub OpenWi(ByVal rcId As String, ByVal wiId As String, ByVal redo As Boolean)
        ' Opens for editing and activates the case, with Redo shown when redo is True.
        OpenCase(rcId, False, wiId, "", False, True, Nothing, True, False, -1, False, "", True, True, redo, True, False, False)
    End Sub

    ''' <summary>
    ''' 处理工作事项: 打开其案件供填写
    ''' </summary>
    Public Sub DealWi(ByVal rcId As String, ByVal wiId As String, ByVal bannerId As Integer)
        ' Like OpenWi, but it passes bannerId and never shows Redo.
        OpenCase(rcId, False, wiId, "", False, True, Nothing, True, False, bannerId, False, "", True, True, False, True, False, False)
    End Sub

    ''' <summary>
    ''' 完成当前案件的工作事项: 保存案件后由登录程序提交
    ''' </summary>
    Public Function ReturnWi_VBA(ByRef errMsg As String) As Boolean
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Return False
        ' The work item is returned only after the save succeeds; a failed save returns False with
        ' errMsg set by SaveCase.
        If Not SaveCase(False, True, False, False, errMsg, False) Then Return False
        ' TempTag is the wiId the case was opened with.
        Return CBool(m_connectBase.ReturnWorkItem(book.CaseKey, book.TempTag, errMsg))
    End Function
#End Region

#Region "模板"
    ''' <summary>
    ''' 打开模板供设计(已打开时激活它)
    ''' </summary>
    Public Sub OpenTmp(ByVal rtId As String, ByVal rtName As String)
        Try
            Dim open As SheetExporterBase = FindBookByRtId(rtId, CESEnum_BookType.BkTmp)
            ' An already open template is only activated.
            If open IsNot Nothing Then
                [Operator].setActivateWorkBook(open.GetFileName())
                Exit Sub
            End If
            Dim tmp As cTmp = GetTemplate(rtId, 1)
            ' The template's working folder is keyed by "tmp" plus its RtId, so it differs from
            ' any case folder.
            Dim dir As String = DBHelper.GetKKWkDir(SharedState.ConnectionState, "tmp" & tmp.RtId)
            Directory.CreateDirectory(dir)
            Dim file As String = CaseStore.BookToLocal(SharedState.ConnectionState, "tmp", tmp.RtId, dir)
            OpenTmpBook(dir, file, tmp.RtId, tmp.Name)
        Catch ex As Exception
            ShowError(ex, "OpenTmp")
        End Try
    End Sub

    ''' <summary>
    ''' 新建模板: 新工作簿, 保存时登记为类别classId的模板
    ''' </summary>
    Public Sub TmpNew(ByVal classId As Integer)
        Try
            ' A new template gets a fresh folder named by a GUID in "N" form, 32 hex digits
            ' without hyphens.
            Dim dir As String = DBHelper.GetKKWkDir(SharedState.ConnectionState, "tmp" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            ' A new template passes an empty path and label. classId goes to SetIndex on the
            ' returned book.
            OpenTmpBook(dir, "", "", "").SetIndex(classId)
        Catch ex As Exception
            ShowError(ex, "TmpNew")
        End Try
    End Sub

    Private Function OpenTmpBook(ByVal dir As String, ByVal file As String, ByVal rtId As String, ByVal name As String) As TempSheetTable
        ' A failed open throws, with the file name as the message.
        If Not [Operator].openBook(dir, file, CESEnum_BookType.BkTmp) Then Throw New ESCustomedException(file, -1)
        Dim book As New TempSheetTable
        book.SetPath(rtId)
        book.SetLabel(name)
        book.SetFullPath([Operator].ActiveWorkbookFullName)
        ' The book is bound to the shared database connection and the Operator before it is
        ' tracked.
        book.BindCcVvCell(SharedState.ConnectionState.db, [Operator])
        m_books.Add(book, book.GetFullPath())
        ' Only a stored template refreshes its tables. A failure is reported, but the book stays
        ' open and tracked.
        If rtId <> "" AndAlso Not book.RefreshTables() Then ShowError(BookError(book), "OpenTmp")
        ' A template opened from the store shows what the store holds: nothing to save until it is edited.
        If rtId <> "" Then ExcelHost.ExcelApplication.ActiveWorkbook.Saved = True
        OnWorkbookActivate(book.GetFullPath(), book.GetFileName())
        Return book
    End Function

    ''' <summary>
    ''' 模板rtId打开时返回其工作簿全名, 否则为空
    ''' </summary>
    Public Function TmpIsOpen(ByVal rtId As String) As String
        Dim book As SheetExporterBase = FindBookByRtId(rtId, CESEnum_BookType.BkTmp)
        ' An empty string means the template is not open.
        Return If(book Is Nothing, "", book.GetFullPath())
    End Function

    Public Sub SetActivateBookByRtId(ByVal rtId As String)
        Dim book As SheetExporterBase = FindBookByRtId(rtId, CESEnum_BookType.BkTmp)
        ' When a template and a case share rtId, the template is preferred.
        If book Is Nothing Then book = FindBookByRtId(rtId, CESEnum_BookType.BkCase)
        If book IsNot Nothing Then [Operator].setActivateWorkBook(book.GetFileName())
    End Sub
#End Region

#Region "状态"
    Public Function CheckBookOpen() As Boolean
        ' True when any tracked book, case or template, is open.
        Return m_books.GetCount() > 0
    End Function

    Public ReadOnly Property EsBookCount As Integer
        Get
            Return m_books.GetCount()
        End Get
    End Property

    ''' <summary>
    ''' 插件是否正显示模式对话框
    ''' </summary>
    Public ReadOnly Property HasShowDialog As Boolean
        Get
            ' True when any open Windows Forms form in the process is shown modally.
            For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                If f.Modal Then Return True
            Next
            Return False
        End Get
    End Property

    Public Function FileInBooks(ByVal fullName As String) As Boolean
        ' Only an exact full-name key matches, unlike FindBook's file-name fallback.
        Return m_books.Contains(fullName)
    End Function

    Public Function IsNotCaseBook(ByVal fullName As String) As Boolean
        ' An empty name tests the active book. An untracked workbook counts as not a case, giving
        ' True.
        Return Not TypeOf If(String.IsNullOrEmpty(fullName), ActiveBook(), FindBook(fullName)) Is CaseBook
    End Function

    ''' <summary>
    ''' 当前工作簿的类型(CESEnum_BookType)及是否只读; 不是本插件的工作簿时返回False
    ''' </summary>
    Public Function GetState(ByRef bookType As Integer, ByRef isReadOnly As Boolean) As Boolean
        Dim book As SheetExporterBase = ActiveBook()
        If book Is Nothing Then
            ' isReadOnly is left untouched when no tracked book is active.
            bookType = CESEnum_BookType.BkGeneral
            Return False
        End If
        bookType = book.GetBookType()
        isReadOnly = book.GetIsReadOnly()
        Return True
    End Function

    Public Function GetLockState() As Boolean
        Dim book As SheetExporterBase = ActiveBook()
        ' An untracked active book reports unlocked.
        Return book IsNot Nothing AndAlso book.GetIsLocked()
    End Function
#End Region

#Region "激活和关闭"
    ''' <summary>
    ''' 工作簿激活: 按其类型设置菜单状态(CustomUIState的工作簿类型、粘贴方式, 案件的菜单项和规则、操作组快捷方式)
    ''' </summary>
    Public Sub OnWorkbookActivate(ByVal fullName As String, ByVal name As String)
        ' Save as and copy as new case follow the active book: ApplyCaseMenuState shows them for a case.
        CustomUIState.Visible(CESEnum_MenuPara.CaseSaveAs) = False
        ' Both items are hidden first; ApplyCaseMenuState shows them again only for an editable
        ' case.
        CustomUIState.Visible(CESEnum_MenuPara.CaseCopyNew) = False
        Dim book As SheetExporterBase = FindBook(fullName)
        ' For an untracked workbook the general book state is set, both shortcut lists are
        ' emptied, and the method returns before RefreshMenuState.
        If book Is Nothing Then
            [Operator].bookProp(CESEnum_BookType.BkGeneral, True, False, False, False)
            [Operator].activeBook(CESEnum_BookType.BkGeneral)
            [Operator].createRuleCut("")
            [Operator].createGrpCut("")
            Exit Sub
        End If
        Dim caseBook As CaseBook = TryCast(book, CaseBook)
        If caseBook Is Nothing Then
            ' Templates get template state and no rule or group shortcuts.
            [Operator].bookProp(CESEnum_BookType.BkTmp, True, False, False, True)
            [Operator].activeBook(CESEnum_BookType.BkTmp)
            [Operator].createRuleCut("")
            [Operator].createGrpCut("")
        Else
            ' A case opened for preview counts as not editable, the same as a read-only case.
            Dim editable As Boolean = Not caseBook.IsReadOnlyCase AndAlso Not caseBook.IsCompact
            [Operator].bookProp(CESEnum_BookType.BkCase, editable, m_security, caseBook.TmpProperties.LockFormula, False)
            CustomUIState.Security = m_security
            [Operator].activeBook(CESEnum_BookType.BkCase)
            ApplyCaseMenuState(caseBook, editable)
        End If
        ' The menus are refreshed once, after every change for a tracked book.
        [Operator].RefreshMenuState()
    End Sub

    Private Sub ApplyCaseMenuState(ByVal book As CaseBook, ByVal editable As Boolean)
        Dim hasRows As Boolean = False, hasCols As Boolean = False
        ' One pass over the tables finds whether any table is by row and any is by column.
        For Each t As XlTable In book.Tables
            If t.Style = CESEnum_TabStyle.byRow Then hasRows = True
            If t.Style = CESEnum_TabStyle.byCol Then hasCols = True
        Next
        ' Every item in this list follows editability alone.
        For Each para As CESEnum_MenuPara In {CESEnum_MenuPara.CaseSave, CESEnum_MenuPara.FillTempSave, CESEnum_MenuPara.ApplyRule, CESEnum_MenuPara.ClearAllData,
                                             CESEnum_MenuPara.FillMerge, CESEnum_MenuPara.FillUnMerge, CESEnum_MenuPara.FillLink, CESEnum_MenuPara.FillLinkSaveAs,
                                             CESEnum_MenuPara.FillPicture, CESEnum_MenuPara.ShowPic, CESEnum_MenuPara.DeletePic, CESEnum_MenuPara.FillDate,
                                             CESEnum_MenuPara.FillPopup, CESEnum_MenuPara.Unprotect, CESEnum_MenuPara.CaseSaveAs, CESEnum_MenuPara.CaseCopyNew}
            CustomUIState.Visible(para) = editable
        Next
        ' Row insert and delete need an editable case with at least one by-row table; columns need
        ' a by-column table in the same way.
        CustomUIState.Visible(CESEnum_MenuPara.FillInsRow) = editable AndAlso hasRows
        CustomUIState.Visible(CESEnum_MenuPara.FillDelRow) = editable AndAlso hasRows
        CustomUIState.Visible(CESEnum_MenuPara.FillInsColumn) = editable AndAlso hasCols
        CustomUIState.Visible(CESEnum_MenuPara.FillDelColumn) = editable AndAlso hasCols
        ' Edit is offered only while the case is read-only.
        CustomUIState.Visible(CESEnum_MenuPara.CaseEdit) = book.IsReadOnlyCase
        CustomUIState.Visible(CESEnum_MenuPara.FillPrint) = book.IsCaseOpened
        ' The untread item appears only for a case opened for a work item.
        CustomUIState.Visible(CESEnum_MenuPara.FillUntreadWI) = book.TempTag <> ""
        CustomUIState.Visible(CESEnum_MenuPara.CaseRedo) = book.IsUndoable
        ' Page stepping needs more than one sheet.
        CustomUIState.Visible(CESEnum_MenuPara.FillPrevPage) = [Operator].sheetCount > 1
        CustomUIState.Visible(CESEnum_MenuPara.FillNextPage) = [Operator].sheetCount > 1
        CustomUIState.Visible(CESEnum_MenuPara.FillRelatedDocs) = True
        CustomUIState.Visible(CESEnum_MenuPara.GatherFingerprint) = editable AndAlso SharedState.Home.UseFingerPrint
        CustomUIState.Visible(CESEnum_MenuPara.BkGrpAdd_t) = m_isDesigner
        ' Shortcut lists are rebuilt from this case's rules and groups.
        [Operator].createRuleCut(RuleCutList(book))
        [Operator].createGrpCut(GroupCutList(book))
    End Sub

    ''' <summary>
    ''' 案件可直接执行的查询规则: "ids|labels|types"
    ''' </summary>
    Private Shared Function RuleCutList(ByVal book As CaseBook) As String
        ' No rules gives an empty list.
        If book.RuleQueries Is Nothing OrElse book.RuleQueries.Count = 0 Then Return ""
        Dim rules() As cRuleQry = book.RuleQueries.ToArray()
        ' The three lists stay aligned by position, so commas in names become spaces. Example: ids
        ' 5 and 9, named "A,B" and "C", of types 1 and 2, give "5,9|A B,C|1,2".
        Return String.Join(",", rules.Select(Function(r) CStr(r.RuleId))) & "|" & String.Join(",", rules.Select(Function(r) r.RuleName.Replace(",", " "))) & "|" & String.Join(",", rules.Select(Function(r) CStr(CInt(r.RuleType))))
    End Function

    ''' <summary>
    ''' 案件的操作组: "ids|labels"
    ''' </summary>
    Private Shared Function GroupCutList(ByVal book As CaseBook) As String
        ' No groups gives an empty list.
        If book.OpGroups2 Is Nothing OrElse book.OpGroups2.Count = 0 Then Return ""
        ' Same layout without types: group 3 named "X" gives "3|X".
        Return String.Join(",", book.OpGroups2.Select(Function(g) CStr(g.Id))) & "|" & String.Join(",", book.OpGroups2.Select(Function(g) g.Name.Replace(",", " ")))
    End Function

    ''' <summary>
    ''' 切换工作表时清除当前字段
    ''' </summary>
    Public Sub OnSheetActivate(ByVal sheetId As Integer)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        ' The field and table chosen on the previous sheet no longer apply after a sheet change.
        book.ActiveField = Nothing
        book.ActiveTable = Nothing
    End Sub

    ''' <summary>
    ''' 关闭有修改的工作簿: 询问是否保存, 取消则保留工作簿
    ''' </summary>
    Public Sub OnClose(ByVal fullName As String)
        Dim book As SheetExporterBase = FindBook(fullName)
        If book Is Nothing Then Exit Sub
        ' The book is activated first, because SaveCase saves the active book.
        [Operator].setActivateWorkBook(book.GetFileName())
        Dim answer As DialogResult = DialogResult.No
        ' A read-only book is not asked about; its answer stays No, and it closes without saving.
        If Not book.GetIsReadOnly() Then
            answer = [Operator].EchoQuestion(Localizer.FormatText("是否保存对 @ 的修改？", book.GetFileName()), MessageBoxButtons.YesNoCancel, MessageBoxDefaultButton.Button1)
        End If
        ' Cancel keeps the book open and tracked.
        If answer = DialogResult.Cancel Then Exit Sub
        If answer = DialogResult.Yes Then
            Dim errMsg As String = ""
            If TypeOf book Is CaseBook Then
                ' A failed save keeps the book open, so no edits are lost.
                If Not SaveCase(True, False, False, False, errMsg, False) Then Exit Sub
            ElseIf Not SaveTmp(CType(book, TempSheetTable), False) Then
                Exit Sub
            End If
        End If
        ' Reached after No, or after a successful save.
        CloseTrackedBook(fullName)
    End Sub

    ''' <summary>
    ''' 工作簿已由操作器关闭后, 清除其案件数据并不再跟踪
    ''' </summary>
    Public Sub AfterClose(ByVal fullName As String)
        Dim book As SheetExporterBase = FindBook(fullName)
        If book Is Nothing Then Exit Sub
        ' The book is untracked first, so a repeated call for the same name finds nothing and
        ' returns.
        m_books.Remove(fullName)
        StopTimers(fullName)
        If TypeOf book Is CaseBook Then
            SharedState.ShareDocs.OnCaseClose(CType(book, CaseBook).CaseKey)
            ' Only cases end their share registration and clean up their workbook; every book then
            ' drops its Operator.
            CType(book, CaseBook).CleanupWorkbook()
        End If
        book.ClearOperator()
    End Sub

    ''' <summary>
    ''' 不保存关闭本插件的工作簿
    ''' </summary>
    Private Sub CloseTrackedBook(ByVal fullName As String)
        ' Untracked names are ignored.
        If Not m_books.Contains(fullName) Then Exit Sub
        Try
            ' Errors from closing are swallowed so that AfterClose still runs and tracking state
            ' is cleared.
            [Operator].CloseBook(True, False, FindBook(fullName).GetFileName())
        Catch ex As Exception
        End Try
        AfterClose(fullName)
    End Sub

    ''' <summary>
    ''' 关闭模板或普通工作簿时关闭登录程序为其打开的非模式窗口(设计对话框)
    ''' </summary>
    Public Sub CloseNonModalWnd(ByVal fullName As String)
        Try
            ' Errors from closing the design windows are ignored.
            m_connectBase.CloseDesignWindows(fullName)
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class

''' <summary>
''' Adding to the engine's list of open books.
''' </summary>
Partial Friend Class BookHandlerList
    ''' <summary>
    ''' 加入一个, 以key(工作簿全名)为键
    ''' </summary>
    Public Sub Add(ByVal item As SheetExporterBase, ByVal key As String)
        ' The key must be the workbook full path, because FindBook, Contains and Remove all look
        ' books up by it.
        p_Col.Add(item, key)
    End Sub
End Class
