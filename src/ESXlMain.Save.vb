Imports System.IO
Imports System.Threading

''' <summary>
''' Saving cases and templates, and the timers of timed queries and timed saves.
''' </summary>
Partial Public Class ESXlMain
    ''' <summary>
    ''' Saving a case exports its sheets to the local database, writes formats, pictures and the
    ''' workbook, then stores the case data and the workbook on the server through CaseStore, with
    ''' share-editing begin, end and cancel notices around it. m_newCases holds keys of cases still
    ''' treated as new; the first non-temporary save removes the key and may offer to fill the next
    ''' case. Save-as re-keys the local tables, moves the workbook to the new key's folder,
    ''' re-registers it in m_books and then runs a normal save. Timed queries and timed saves keep
    ''' one threading timer per key in m_timers and hand their work to the interface thread.
    ''' </summary>
    Private m_newCases As New HashSet(Of String)
    ''' <summary>
    ''' Keys are "q|" or "s|" plus a workbook's full path; every access in this file holds a lock on
    ''' the dictionary itself.
    ''' </summary>
    Private m_timers As New Dictionary(Of String, Timer)

#Region "保存案件"
    ''' <summary>
    ''' 保存当前案件: CaseBook把工作表写回本地库, 案件的数据和工作簿再存入服务器
    ''' </summary>
    ''' <param name="beforeClose">因关闭而保存</param>
    ''' <param name="noForm">不显示对话框, 出错只返回errMsg</param>
    ''' <param name="askFillNext">新案件首次保存后询问是否继续填写下一张</param>
    ''' <param name="tempSave">暂存: 存入服务器以便再打开, 但不通知共享编辑的其他人, 新案件也仍按新案件对待</param>
    ''' <param name="resave">重新保存已保存的案件</param>
    Public Function SaveCase(ByVal beforeClose As Boolean, ByVal noForm As Boolean, ByVal askFillNext As Boolean, ByVal tempSave As Boolean, ByRef errMsg As String, ByVal resave As Boolean) As Boolean
        Dim book As CaseBook = ActiveCase()
        ' No case or a read-only case returns False without setting errMsg.
        If book Is Nothing OrElse book.IsReadOnlyCase Then Return False
        Dim cs As CESTypeConnState = SharedState.ConnectionState
        Dim kk As String = book.CaseKey
        ' Because of AndAlso, OnCaseSaveBegin is never called for a temporary save; its result
        ' decides whether this save ends or cancels a shared save.
        Dim isShared As Boolean = Not tempSave AndAlso SharedState.ShareDocs.OnCaseSaveBegin(kk)
        Try
            ' The steps run in this order, and the first failure throws, skipping the rest,
            ' including the share end notice.
            If Not book.ExportToLocalDb(False, False) Then Throw BookError(book)
            book.SaveCaseFormats()
            book.SaveCasePictures()
            Dim fullName As String = book.GetFullPath()
            Dim fileName As String = ""
            If Not [Operator].saveBook(Path.GetDirectoryName(fullName), fullName, fileName, "", True) Then Throw New ESCustomedException(fullName, -1)
            CaseStore.SaveCaseDb(cs, kk, book.GetPath())
            CaseStore.SaveBook(cs, "case", kk, fullName)
            If isShared Then
                Dim updId As Integer
                ' The update stack is sent only when a cached sys id exists, but in a shared save
                ' it is cleared either way.
                If book.TryGetCachedSysId(updId) Then SharedState.ShareDocs.AsynOnCaseSaveEnd(kk, updId, book.SerializeUpdateStack())
                book.ClearUpdateStack()
            End If
        Catch ex As Exception
            ' On any failure a shared save that was begun is cancelled, errMsg gets the message,
            ' and a dialog shows it unless noForm.
            If isShared Then SharedState.ShareDocs.OnCaseSaveCancel(kk)
            errMsg = ex.Message
            If Not noForm Then ShowError(ex, "SaveCase")
            Return False
        End Try
        ' HashSet.Remove is True only when the key was there, so the fill-next question comes at
        ' most once per new case; a temporary save never removes it, so the case stays new.
        Dim wasNew As Boolean = Not tempSave AndAlso m_newCases.Remove(kk)
        ' The question needs all of: a first save, askFillNext, dialogs allowed, not closing and
        ' not a resave.
        If wasNew AndAlso askFillNext AndAlso Not noForm AndAlso Not beforeClose AndAlso Not resave Then
            If [Operator].EchoQuestion("已保存。是否继续填写下一张？", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ' The next case uses the same template path and label as the one just saved.
                NewCase(book.GetPath(), book.GetLabel(), True, kk, False, False, "", Nothing, -1, True, Nothing)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Excel的保存: 本插件的工作簿由引擎保存, Excel自己的保存取消
    ''' </summary>
    Public Sub OnSave(ByVal fullName As String, ByRef cancel As Boolean)
        Dim book As SheetExporterBase = FindBook(fullName)
        If book Is Nothing Then Exit Sub
        ' Excel's save is cancelled for any workbook tracked here, even when the engine's save
        ' then fails.
        cancel = True
        [Operator].setActivateWorkBook(book.GetFileName())
        If TypeOf book Is CaseBook Then
            Dim errMsg As String = ""
            SaveCase(False, False, False, False, errMsg, False)
        Else
            ' Any tracked workbook that is not a CaseBook is treated as a template; saveAs is
            ' False, so a registered template is saved in place.
            SaveTmp(CType(book, TempSheetTable), False)
        End If
    End Sub

    ''' <summary>
    ''' 当前工作簿另存一份到本地: path为文件或目录, 空时为"我的文档"
    ''' </summary>
    Public Sub SaveLocal(ByVal path As String)
        Dim name As String = [Operator].ActiveWorkbookName
        If String.IsNullOrEmpty(path) Then path = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        ' An empty path means My Documents; an existing folder gets the workbook name appended,
        ' and any other path is used as the file name, e.g. folder D gives D plus the workbook's
        ' name.
        If Directory.Exists(path) Then path = IO.Path.Combine(path, name)
        [Operator].ActiveWorkbook.SaveCopyAs(path)
    End Sub

    ''' <summary>
    ''' 当前案件另存为新案件: 其数据改用新的kk后保存; filePath非空时另存一份工作簿. 返回新案件的kk
    ''' </summary>
    Public Function CaseSaveAs(ByVal filePath As String, ByVal rtId As String, ByVal rtName As String, ByRef nextWfts As String) As String
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Return ""
        Dim oldKey As String = book.CaseKey
        ' The new key is taken before the export; if the export fails, the method returns "" and
        ' the key is left unused.
        Dim newKey As String = CaseStore.NewCaseKey(SharedState.ConnectionState, book.GetPath())
        If Not book.ExportToLocalDb(False, False) Then
            ShowError(BookError(book), "CaseSaveAs")
            Return ""
        End If
        book.RelocateCaseFiles(newKey)
        Dim dba As CLDBCommon.IDBAccessor = DBHelper.CreateDba2Local(SharedState.ConnectionState.db, "")
        Dim keys As New CLDBCommon.cESParams
        ' The first placeholder is the new key and the second the old one, matching the order in
        ' the update statement.
        keys.SetText(0, "kk", newKey)
        keys.SetText(1, "kk", oldKey)
        ' done makes sure that tables sharing one local table update it only once.
        Dim done As New HashSet(Of String)
        For Each t As XlTable In book.Tables
            If done.Add(t.LocalName) Then dba.ExecSql("update " & t.LocalName & " set kk=? where kk=?", keys)
        Next
        book.CaseKey = newKey
        ' The case's workbook is saved as the new key's, in its folder, as OpenCaseBook names a case's workbook.
        Dim dir As String = DBHelper.GetKKWkDir(SharedState.ConnectionState, newKey)
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, newKey & Path.GetExtension(book.GetFullPath())), fileName As String = ""
        If Not [Operator].saveBook(dir, file, fileName, "", True) Then Return ""
        ' m_books is re-keyed from the old full path to the new file, so FindBook finds the
        ' workbook under its new name.
        m_books.Remove(book.GetFullPath())
        book.SetFullPath(file)
        book.PicFolder = dir
        m_books.Add(book, file)
        Dim errMsg As String = ""
        ' resave is True, so this save never asks to fill the next case; it saves the active case,
        ' which is this book.
        If Not SaveCase(False, False, False, False, errMsg, True) Then Return ""
        If Not String.IsNullOrEmpty(filePath) Then [Operator].ActiveWorkbook.SaveCopyAs(filePath)
        ' nextWfts is set to "" only on success; every earlier return leaves it as the caller
        ' passed it.
        nextWfts = ""
        Return newKey
    End Function

    ''' <summary>
    ''' 案件rcId另存为报表文件(fileType格式), 文件全名由caseName返回; 未打开的案件先打开, 存后关闭
    ''' </summary>
    Public Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer, ByRef caseName As String, ByVal fileType As CESEnum_ExportFileType, ByVal quiet As Boolean, ByVal waterMarkXml As String)
        Dim opened As Boolean
        Dim book As CaseBook = CaseForJob(rcId, opened)
        If book Is Nothing Then Exit Sub
        ' An empty caseName defaults to rcId plus "_num" when num > 0: rcId "R1" with num 2 gives
        ' "R1_2", with num 0 just "R1".
        Dim name As String = If(String.IsNullOrEmpty(caseName), rcId & If(num > 0, "_" & num, ""), caseName)
        ' The session's folder keeps the file: a case's own folder goes when the case is closed.
        caseName = Path.Combine(DBHelper.GetKKWkDir(SharedState.ConnectionState, ""), name & If(fileType = CESEnum_ExportFileType.xls, ".xls", ".xlsx"))
        [Operator].setActivateWorkBook(book.GetFileName())
        ' SaveCopyAs writes a copy, so the case workbook keeps its own path.
        [Operator].ActiveWorkbook.SaveCopyAs(caseName)
        If opened Then CloseTrackedBook(book.GetFullPath())
    End Sub
#End Region

#Region "保存模板"
    ''' <summary>
    ''' 保存模板: 检查字段区域重叠和表名, 新模板先登记, 工作簿和页面设置存入服务器
    ''' </summary>
    Private Function SaveTmp(ByVal book As TempSheetTable, ByVal saveAs As Boolean) As Boolean
        Dim message As String = ""
        Try
            ' The field-overlap check comes first, then each table's name; the first invalid name
            ' stops the save with a warning.
            If Not RtOverlapValidator.ConfirmFieldOverlap(book.GetRtTables()) Then Return False
            For i As Integer = 0 To book.GetRtTables().Count - 1
                If Not ValidationHelper.ValidateTableName(book.GetRtTables().Item(i).Name, message) Then
                    [Operator].EchoMsg(message, MessageBoxIcon.Exclamation)
                    Return False
                End If
            Next
            ' An unregistered template (empty path) or a save-as asks for a name, proposing the
            ' file name without its extension; an empty answer returns False without saving.
            If book.GetPath() = "" OrElse saveAs Then
                Dim name As String = [Operator].InputBox(ResourceExternal.LoadResString("R72", "请输入"), "", Path.GetFileNameWithoutExtension(book.GetFileName()))
                If String.IsNullOrEmpty(name) Then Return False
                If Not ValidationHelper.ValidateName(name, message) Then
                    [Operator].EchoMsg(message, MessageBoxIcon.Exclamation)
                    Return False
                End If
                Dim repo As New cTmpRepo
                repo.Connect(SharedState.ConnectionState, "", "")
                Dim tmp As New cTmp With {.Name = name, .RtName = name, .ClassId = book.GetIndex(), .DesignerId = SharedState.User.Id}
                If Not repo.Add(tmp) Then Throw New ESCustomedException(repo.ErrDescription, repo.ErrNumber)
                ' The path becomes the repository's RtId, so later saves skip registration and
                ' store under that id.
                book.SetPath(tmp.RtId)
                book.SetLabel(name)
            End If
            [Operator].setActivateWorkBook(book.GetFileName())
            ' The workbook keeps the names of the template's table and field ranges, by which cases find their fields.
            If Not book.RefreshTables() Then Throw BookError(book)
            Dim fullName As String = book.GetFullPath()
            Dim fileName As String = ""
            If Not [Operator].saveBook(Path.GetDirectoryName(fullName), fullName, fileName, "", True) Then Throw New ESCustomedException(fullName, -1)
            ' Stored under "tmp" by template id, where cases use "case" and their key.
            CaseStore.SaveBook(SharedState.ConnectionState, "tmp", book.GetPath(), fullName)
            book.SavePageSetup()
            Return True
        Catch ex As Exception
            ShowError(ex, "TmpSave")
            Return False
        End Try
    End Function
#End Region

#Region "定时查询和定时保存"
    ''' <summary>
    ''' 到时在界面线程上执行工作簿fullPath的定时查询
    ''' </summary>
    Public Sub RaiseOnTime(ByVal due As Date, ByVal fullPath As String)
        ' The "q|" and "s|" prefixes keep a workbook's query timer and save timer apart, so
        ' setting one never replaces the other.
        StartTimer("q|" & fullPath, due, Sub()
                                             Dim book As CaseBook = TryCast(FindBook(fullPath), CaseBook)
                                             ' The workbook is looked up when the timer fires; if
                                             ' it is no longer tracked or is not a case, nothing
                                             ' runs.
                                             If book IsNot Nothing Then book.ExecuteTimedQueries(Now)
                                         End Sub)
    End Sub

    ''' <summary>
    ''' 到时在界面线程上定时保存工作簿fullPath(CaseBook.SaveOnClose保存后再定下一次)
    ''' </summary>
    Public Sub RaiseOnTimingSave(ByVal due As Date, ByVal fullPath As String)
        StartTimer("s|" & fullPath, due, Sub()
                                             Dim book As CaseBook = TryCast(FindBook(fullPath), CaseBook)
                                             If book Is Nothing Then Exit Sub
                                             [Operator].setActivateWorkBook(book.GetFileName())
                                             book.SaveOnClose(Now)
                                         End Sub)
    End Sub

    ''' <summary>
    ''' 每个工作簿每种定时只有一个定时器, 再次设定时取代原来的
    ''' </summary>
    Private Sub StartTimer(ByVal key As String, ByVal due As Date, ByVal action As Action)
        SyncLock m_timers
            ' An earlier timer with the same key is disposed before the new one is stored, so
            ' setting it again reschedules it.
            If m_timers.ContainsKey(key) Then m_timers(key).Dispose()
            ' A due time already past gives 0 and fires at once; due 1.5 s ahead gives 1500.
            ' Timeout.Infinite as the period makes each timer fire once.
            Dim wait As Long = CLng(Math.Max(0, (due - Now).TotalMilliseconds))
            m_timers(key) = New Timer(Sub(state)
                                          SyncLock m_timers
                                              ' The callback removes its own entry before running
                                              ' the action, so an action that sets the next timer
                                              ' adds a fresh entry.
                                              If m_timers.ContainsKey(key) Then
                                                  m_timers(key).Dispose()
                                                  m_timers.Remove(key)
                                              End If
                                          End SyncLock
                                          Invoke(Sub() action(), Nothing, True)
                                      End Sub, Nothing, wait, Timeout.Infinite)
        End SyncLock
    End Sub

    ''' <summary>
    ''' 停止工作簿fullPath的定时器(不指定时停止全部)
    ''' </summary>
    Private Sub StopTimers(Optional ByVal fullPath As String = Nothing)
        SyncLock m_timers
            For Each key As String In m_timers.Keys.ToList()
                ' Substring(2) drops the two-character prefix, so both timers of a workbook stop;
                ' Nothing stops all. ToList copies the keys so entries can be removed during the
                ' loop.
                If fullPath Is Nothing OrElse key.Substring(2) = fullPath Then
                    m_timers(key).Dispose()
                    m_timers.Remove(key)
                End If
            Next
        End SyncLock
    End Sub
#End Region
End Class
