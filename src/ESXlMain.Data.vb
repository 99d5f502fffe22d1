Imports CLDBCommon

''' <summary>
''' Rules of the active case, and the server's stored procedures and functions.
''' </summary>
Partial Public Class ESXlMain

#Region "规则"
    ''' <summary>
    ''' 执行当前案件的查询规则(名称以分号或逗号分隔)
    ''' </summary>
    Public Sub ExecQuery(ByVal qryList As String)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing Then Exit Sub
        ' Semicolons are turned into commas so that either separator reaches the rule engine as
        ' one comma-separated list; for example, "a;b,c" becomes "a,b,c".
        RunQueryRules(book, qryList.Replace(";", ","))
    End Sub

    ''' <summary>
    ''' ExecQuery, RuleCutApply, OpGrpApply and RunTmpAction all end here. Any exception from the
    ''' rule engine is shown through ShowError and is not passed back to the caller.
    ''' </summary>
    Private Shared Sub RunQueryRules(ByVal book As CaseBook, ByVal ruleNames As String)
        Try
            book.ApplyTriggerRules(ruleNames, False, False, False, Nothing, Nothing, "", Nothing, "", True)
        Catch ex As Exception
            ShowError(ex, "ExecQuery")
        End Try
    End Sub

    ''' <summary>
    ''' 执行当前案件的更新规则(名称以逗号分隔): 先把工作表写回本地库, 规则按其Spec写库(@kk为案件号)
    ''' </summary>
    Public Function ExecUpdate(ByVal ruleNames As String) As Boolean
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse String.IsNullOrEmpty(ruleNames) Then Return False
        Try
            ' Rules write to the database through their Spec, so the sheets are written back to
            ' the local database first. If that export fails, no rule runs and the book's own
            ' error is raised.
            If Not book.ExportToLocalDb() Then Throw BookError(book)
            Dim repo As New cRuleBaseRepo
            repo.Connect(SharedState.ConnectionState, "", "")
            ' Only rules of the case's template path whose names are in the given list are loaded.
            Dim rules As cRules = repo.GetAll(New CESType_FilterRule With {.rtIds = book.GetPath(), .Names = ruleNames})
            ' Nothing from GetAll means the repository call itself failed, so its error number and
            ' description are raised.
            If rules Is Nothing Then Throw New ESCustomedException(repo.ErrDescription, repo.ErrNumber)
            ' When no rule matches, the result is False without any error message, the same as
            ' when no case is active.
            If rules.Count = 0 Then Return False
            For Each rule As cRuleBase In rules
                ' Each Spec runs with the template path and the case key. The returned object is
                ' closed at once, so only the writes to the database remain. Rules run in the
                ' order GetAll returns them.
                book.RuleAgent.ApplySimple(rule.Spec, 0, 0, "", "", book.GetPath(), book.CaseKey, Nothing).Close()
            Next
            Return True
        Catch ex As Exception
            ShowError(ex, "ExecUpdate")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 规则快捷方式: 执行当前案件的一条查询规则
    ''' </summary>
    Public Sub RuleCutApply(ByVal ruleId As String, ByVal label As String, ByVal ruleType As String)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.RuleQueries Is Nothing Then Exit Sub
        ' RuleId is compared as text, and the first match is used. An id with no match does
        ' nothing.
        Dim rule As cRuleQry = book.RuleQueries.Find(Function(q) CStr(q.RuleId) = ruleId)
        If rule IsNot Nothing Then RunQueryRules(book, rule.RuleName)
    End Sub

    ''' <summary>
    ''' 操作组: 依次执行组中的规则(Ops为规则名, 逗号分隔)
    ''' </summary>
    Public Sub OpGrpApply(ByVal grpId As String)
        Dim book As CaseBook = ActiveCase()
        If book Is Nothing OrElse book.OpGroups2 Is Nothing Then Exit Sub
        ' The group id is matched as text, and the first group found is used. Its Ops names go to
        ' the rule engine as one list, so they run in the order written.
        Dim group As cTmpOpGroup = book.OpGroups2.Find(Function(g) CStr(g.Id) = grpId)
        If group IsNot Nothing Then RunQueryRules(book, group.Ops)
    End Sub

    ''' <summary>
    ''' 查看当前模板的规则(登录程序的设计窗口)
    ''' </summary>
    Public Sub ShowRules()
        Dim book As SheetExporterBase = ActiveBook()
        If book Is Nothing Then Exit Sub
        m_connectBase.ShowRules(book.GetPath(), book.GetFullPath())
    End Sub

    ''' <summary>
    ''' 当前工作簿的模板动作, 以图形名为键: 模板的每个操作组是一个动作
    ''' </summary>
    Friend Function LoadTmpActions() As Dictionary(Of Object, ClESEng.TmpAction)
        Dim actions As New Dictionary(Of Object, ClESEng.TmpAction)
        Dim book As SheetExporterBase = ActiveBook()
        ' A book with an empty template path returns an empty dictionary.
        If book IsNot Nothing AndAlso book.GetPath() <> "" Then
            For Each group As cTmpOpGroup In DataLoader.GetTmpOpGroups(book.GetPath())
                ' Each entry is keyed by the group name, which shape names are matched against. If
                ' two groups have the same name, the later one replaces the earlier.
                actions(group.Name) = New ClESEng.TmpAction With {.Name = group.Name, .Ops = group.Ops}
            Next
        End If
        Return actions
    End Function

    ''' <summary>
    ''' Runs the action's Ops as query rules on the active case. If the active book is not a case,
    ''' nothing happens.
    ''' </summary>
    Private Sub RunTmpAction(ByVal action As ClESEng.TmpAction)
        Dim book As CaseBook = ActiveCase()
        If book IsNot Nothing Then RunQueryRules(book, action.Ops)
    End Sub
#End Region

#Region "存储过程和数据库函数"
    ''' <summary>
    ''' 执行服务器的存储过程(es_proc中的SQL, 参数依次代入?): flag为1时查询结果由r返回
    ''' </summary>
    Public Function ExecProcedure(ByVal procName As String, ByRef r As Object, ByRef errMsg As String, ByVal flag As Integer, ByVal args() As Object) As Boolean
        Try
            Dim dba As IDBAccessor = DBHelper.CreateDba(SharedState.ConnectionState, "")
            Dim sql As String = ProcedureText(dba, procName)
            ' If args is Nothing, it becomes an empty array. The values bind to the ? placeholders
            ' in the SQL in order.
            Dim params As cESParams = SqliteAccessor.Params(If(args, New Object() {}))
            ' Only flag 1 returns a recordset in r. Any other value runs the statement without a
            ' result, and r is not touched.
            If flag = 1 Then
                r = dba.ExecQuery(sql, params)
            Else
                dba.ExecSql(sql, params)
            End If
            Return True
        Catch ex As Exception
            ' Any failure, including an unknown procedure name, becomes the message in errMsg with
            ' a False result.
            errMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 执行服务器的数据库函数: r为结果的第一个值
    ''' </summary>
    Public Function GetByDBFunction(ByVal funcName As String, ByRef r As Object, ByRef errMsg As String, ByVal args() As Object) As Boolean
        Try
            Dim dba As IDBAccessor = DBHelper.CreateDba(SharedState.ConnectionState, "")
            Using rs As IESRecordset = dba.ExecQuery(ProcedureText(dba, funcName), SqliteAccessor.Params(If(args, New Object() {})))
                ' Only the first field of the first record is kept. The recordset is disposed when
                ' the Using block ends.
                r = rs.fields(0, Nothing)
            End Using
            Return True
        Catch ex As Exception
            errMsg = ex.Message
            Return False
        End Try
    End Function

    Private Shared Function ProcedureText(ByVal dba As IDBAccessor, ByVal name As String) As String
        Using rs As IESRecordset = dba.ExecQuery("select sql from es_proc where name=?", SqliteAccessor.Params(name))
            ' If the name has no row in es_proc, an error with number -1 is raised. Callers turn
            ' it into errMsg.
            If rs.eof Then Throw New ESCustomedException(name & ": no such procedure", -1)
            Return CStr(rs.fields(0))
        End Using
    End Function
#End Region
End Class
