Imports System.IO
Imports ESClient10
Imports ESIntefaces
Imports Xunit

<Collection("Excel host")>
Public Class DataLoaderTests

    Private Shared Sub UseStore(ByVal ParamArray rows() As String)
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        DBHelper.StorePath = Path.Combine(dir, "es.db")
        Using store = DBHelper.CreateDba(Nothing)
            For Each stmt In rows
                store.ExecSql(stmt, Nothing)
            Next
        End Using
        SharedState.ConnectionState = New CESTypeConnState
    End Sub

    <Fact>
    Public Sub ADepartmentPutInComesBackThroughItsLoader()
        UseStore("insert into ESDept(Id,Name,IsOuter) values(7,'Sales',1)")
        Dim name As String = "", isOuter As Boolean
        Assert.Equal(7, DataLoader.GetDeptIdByName("Sales", name, isOuter))
        Assert.Equal("Sales", name)
        Assert.True(isOuter)
    End Sub

    <Fact>
    Public Sub AMissingDepartmentRaisesTheRepositorysError()
        UseStore()
        Dim e = Assert.Throws(Of Exception)(Sub() DataLoader.GetDeptName(99))
        Assert.Equal("ESDept: 99 not found", e.Message)
    End Sub
End Class
