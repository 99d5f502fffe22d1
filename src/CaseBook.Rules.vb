Partial Friend Class CaseBook
    Inherits SheetExporterBase

    ''' <summary>
    ''' 执行待执行的取数规则，并把结果铺到表上
    ''' </summary>
    ''' <param name="ruleNames">要执行的规则名（逗号分隔）；为空则执行规则代理中等待的规则</param>
    ''' <param name="startChecked">开始条件已在排定时判断过（定时规则）</param>
    ''' <param name="isBizTable">目标是否业务表</param>
    ''' <param name="limitToRange">只写 range 范围内的记录</param>
    ''' <param name="raiseOnError">规则出错时抛出；否则记入 Error，继续下一条</param>
    ''' <remarks>
    ''' Each rule runs once per call, in AppOrder. Its start condition is asked first, then the
    ''' sheet values its Spec reads are saved to the local database, the rule agent writes the
    ''' destination table, and ApplyRuleFill shows that table on the sheet. Rules that the filled
    ''' fields trigger wait in the agent and run in the same call; the auto-ids and barcodes they
    ''' trigger are added to the maps and name lists given.
    ''' </remarks>
    Friend Sub ApplyTriggerRules(ByVal ruleNames As String, ByVal startChecked As Boolean, ByVal isBizTable As Boolean,
                                 ByVal limitToRange As Boolean, ByVal range As XlRange,
                                 ByRef autoIds As Dictionary(Of String, String), ByRef autoIdTables As String,
                                 ByRef barcodes As Dictionary(Of String, String), ByRef barcodeTables As String,
                                 ByVal raiseOnError As Boolean)
        Dim clearedFields As New Dictionary(Of String, Integer)
        Dim done As New HashSet(Of Integer)
        Dim nextRule As cRuleBase
        Dim rule As cRuleQry
        Dim rowCount As Integer
        Dim eventsOff As Boolean

        If autoIds Is Nothing Then autoIds = New Dictionary(Of String, String)
        If barcodes Is Nothing Then barcodes = New Dictionary(Of String, String)
        For Each name As String In Split(ruleNames, ",")
            rule = QueryRules.Find(Function(q) q.RuleName = name)
            If rule IsNot Nothing Then _ruleAgent.AppendRuleObj(rule, True)
        Next

        eventsOff = DisableEvents()
        Try
            nextRule = _ruleAgent.NextRule()
            Do While nextRule IsNot Nothing
                rule = TryCast(nextRule, cRuleQry)
                ' A rule that a fill triggers again is not run a second time in this call.
                If rule IsNot Nothing AndAlso done.Add(rule.RuleId) AndAlso (startChecked OrElse CheckStartCondition(rule)) Then
                    Try
                        LoadFillConfig(_ruleAgent.getRepVar(rule.Spec), 0, False, Nothing, True)
                        If _ruleAgent.ApplyRule(rule) < 0 Then
                            Throw New ESCustomedException(_ruleAgent.ErrDescription, _ruleAgent.ErrNumber)
                        End If
                        ' The fill writes the records from the first one on.
                        rowCount = 1
                        ApplyRuleFill(rule, True, isBizTable, "", clearedFields, limitToRange, range, rowCount, autoIds, autoIdTables, barcodes, barcodeTables)
                    Catch ex As Exception When Not raiseOnError
                        [Error].SetError(ex, -1)
                    End Try
                End If
                nextRule = _ruleAgent.NextRule()
            Loop
        Finally
            If eventsOff Then EnableEvents()
        End Try
    End Sub

    ''' <summary>
    ''' 字段（"F"&amp;字段ID）是否在待刷新的二维码绑定字段中
    ''' </summary>
    Private Function ContainsPendingFld(ByVal fieldKey As String) As Boolean
        If CachedValues Is Nothing Then Return False
        For Each fieldList As String In CachedValues.Values
            If PubFunc.ItemExists(fieldKey, fieldList, ",") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' 按执行顺序（AppOrder）比较两条规则
    ''' </summary>
    Private Function CompareAppOrder(ByVal x As cRuleBase, ByVal y As cRuleBase) As Integer
        Return x.AppOrder.CompareTo(y.AppOrder)
    End Function
End Class
