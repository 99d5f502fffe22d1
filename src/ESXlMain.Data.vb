Partial Public Class ESXlMain

    Public Sub ExecQuery(ByVal qryList As String)
    End Sub

    Public Function ExecUpdate(ByVal ruleNames As String) As Boolean
    End Function

    Public Sub RuleCutApply(ByVal ruleId As String, ByVal label As String, ByVal ruleType As String)
    End Sub

    Public Sub OpGrpApply(ByVal grpId As String)
    End Sub

    Public Sub ShowRules()
    End Sub

    Friend Function LoadTmpActions() As Dictionary(Of Object, ClESEng.TmpAction)
        Return New Dictionary(Of Object, ClESEng.TmpAction)
    End Function

    Public Function ExecProcedure(ByVal procName As String, ByRef r As Object, ByRef errMsg As String, ByVal flag As Integer, ByVal args() As Object) As Boolean
    End Function

    Public Function GetByDBFunction(ByVal funcName As String, ByRef r As Object, ByRef errMsg As String, ByVal args() As Object) As Boolean
    End Function
End Class
