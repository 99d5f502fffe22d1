Imports System.IO
Imports ESClient10
Imports ESIntefaces
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Case K1 of template RT1, opened as the engine opens a case, on the Excel stand-in and a store the
''' test fills. T1 (simple): Qty A1, Total B1, Photo C1 (picture), Remark A6. T2 (by row, rows 3-4,
''' grows down): Item A, Amount B.
''' </summary>
Friend Class OpenedCase
    ''' <summary>
    ''' Builds one opened case per test on globals the engine reads: a fresh store file through
    ''' DBHelper.StorePath, a connection state, home, picture source and operator put into
    ''' SharedState, and a new Excel in ExcelHost. The constructor keeps a fixed order: store rows,
    ''' case database, shared state, the caller's SQL on the case database, the sheet's field names,
    ''' then CaseBook's loading steps ending in OpenCase, so the case is read from rows that already
    ''' exist. Tests then change cells or rows, call one CaseBook operation such as ApplyCellRule,
    ''' ExportToLocalDb, AddPic or SaveCasePictures, and check the sheet with Cell and the case
    ''' database with Query.
    ''' </summary>
    Friend ReadOnly Book As CaseBook
    ''' <summary>
    ''' The first worksheet of the workbook the constructor adds; its _ESF names tie cells to field
    ''' ids.
    ''' </summary>
    Friend ReadOnly Sheet As Excel.Worksheet
    ''' <summary>
    ''' An accessor on the case's own database file (cs.db): the caller's rows run on it and Query
    ''' reads it.
    ''' </summary>
    Friend ReadOnly Db As CLDBCommon.SqliteAccessor

    ''' <param name="rows">SQL run on the case's local database (the store attached as es) before it opens.</param>
    Friend Sub New(ByVal ParamArray rows() As String)
        ' GetRandomFileName gives each case a folder of its own for the store file and the case's
        ' work folder.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' StorePath is shared by every DBHelper.CreateDba call, so it is set before the store is
        ' created and stays pointed here until the next test sets it.
        DBHelper.StorePath = Path.Combine(dir, "es.db")
        Using store = DBHelper.CreateDba(Nothing)
            ' ESRtField's row and column numbers match the cells the names below give each field:
            ' field 4's Rf 3, Cf 1, Rt 4, Ct 1 is A3:A4, and table 2 covers rows 3 to 4 of columns
            ' 1 to 2 with ExtDownward set.
            For Each stmt In {"insert into cTmp(RtId,Name,RtName) values('RT1','Order','Order')",
                              "insert into cTmpProp(RtId,ProtectPwd,ProtectType) values('RT1','',0)",
                              "insert into cUserTmpAcl values(1,'RT1',1,1,1,1,1)",
                              "insert into ESRtTable(Id,RtId,Name,Style,SheetId,Rf,Cf,Rt,Ct,ExtDownward) values(1,'RT1','Head',1,1,1,1,6,3,0),(2,'RT1','Lines',2,1,3,1,4,2,1)",
                              "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(1,1,'Qty',2,1,1,1,1,1),(2,1,'Total',2,1,1,2,1,2)," &
                                  "(3,1,'Photo',4,1,1,3,1,3),(6,1,'Remark',1,1,6,1,6,1),(4,2,'Item',1,1,3,1,4,1),(5,2,'Amount',2,1,3,2,4,2)"}
                store.ExecSql(stmt, Nothing)
            Next
        End Using
        Dim cs As New CESTypeConnState
        cs.loginInfo.workDir = dir : cs.loginInfo.sesId = "S1" : cs.loginInfo.userId = 1
        ' The case database for K1 of RT1 is opened into the state before SharedState gets it; Db
        ' and the CaseBook below both use that database.
        cs.db = CaseStore.OpenCaseDb(cs, "K1", "RT1")
        SharedState.ConnectionState = cs
        ' Home and the picture source are loaded from the same state, after it is shared.
        SharedState.Home = New ESHome : SharedState.Home.Load(cs)
        SharedState.ServerManager = New PictureSource : SharedState.ServerManager.Connect(cs)
        ' The caller's SQL runs here, after the case database exists and before OpenCase, so rows
        ' for T1 and T2 are what the case opens with, and statements prefixed es. reach the
        ' attached store.
        Db = DBHelper.CreateDba2Local(cs.db)
        For Each stmt In rows
            Db.ExecSql(stmt, Nothing)
        Next

        ExcelHost.ExcelApplication = New Excel.Application
        Sheet = CType(ExcelHost.ExcelApplication.Workbooks.Add().Worksheets(1), Excel.Worksheet)
        ' Each entry is a field id and an address: "4 A3:A4" names A3:A4 _ESF4.
        For Each fld In {"1 A1", "2 B1", "3 C1", "6 A6", "4 A3:A4", "5 B3:B4"}
            Sheet.Names.Add("_ESF" & fld.Split(" "c)(0), Sheet.Range(fld.Split(" "c)(1)))
        Next
        SharedState.Operator = New xlOperator
        ' The book is built on the operator just put into SharedState; the loading calls that
        ' follow keep this order, with OpenCase last once tables, rules and field ranges are
        ' loaded.
        Book = New CaseBook(cs.db, SharedState.Operator, "RT1", Nothing)
        Book.CaseKey = "K1"
        Book.LoadTemplateProperties()
        ' InitTables and OpenCase report failure by returning False, and GetErrDescription gives
        ' the text that becomes the assertion's message.
        Assert.True(Book.InitTables(), Book.GetErrDescription())
        Book.LoadUserPermissions()
        Book.LoadRules()
        Book.RefreshFieldRanges()
        Assert.True(Book.OpenCase("", "", ""), Book.GetErrDescription())
    End Sub

    ''' <summary>SQL that puts query rule id, run when Qty (F1) changes, into the store.</summary>
    Friend Shared Function QtyRule(ByVal id As Integer, ByVal spec As String, ByVal dest As String, ByVal fields As String, Optional ByVal startCond As String = "") As String
        ' Two statements joined by a semicolon: the rule row, whose AppOrder equals its id, and
        ' its link in es.ES_RuleRel_Rtfs to field 1. The spec's quotes are doubled so a literal
        ' inside it survives the SQL string, e.g. x='a' is written as 'x=''a'''; QtyRule(2, ...)
        ' makes a rule named R2.
        Return "insert into es.cRule(RuleId,RuleName,RuleKind,RtId,SuperRuleType,Op,AppOrder,Spec,DestTabLocalName,OrientPartn,StartCondSpec) values(" &
            id & ",'R" & id & "','qry','RT1',1,'1,6'," & id & ",'" & spec.Replace("'", "''") & "','" & dest & "','" & fields & "','" & startCond & "');" &
            "insert into es.ES_RuleRel_Rtfs values(" & id & ",1)"
    End Function

    Friend Function Cell(ByVal address As String) As String
        ' Value2 of an empty cell comes back as Nothing (tests assert Null), and a number as its
        ' text, so 3 reads "3".
        Return CStr(Sheet.Range(address).Value2)
    End Function

    Friend Function Query(ByVal sql As String) As Object
        Using rs = Db.ExecQuery(sql, Nothing)
            ' First column of the first row, or Nothing when the query gives no rows; a count
            ' comes back as a Long, hence 3L in the tests.
            Return If(rs.eof, Nothing, rs.fields(0))
        End Using
    End Function
End Class

''' <summary>
''' xUnit runs the tests of one collection one after another; EngineTests uses this collection name
''' too, which keeps the global store path, SharedState and ExcelHost from being set by two tests at
''' once.
''' </summary>
<Collection("Excel host")>
Public Class CaseBookTests

    <Fact>
    Public Sub CaseRowsRenderIntoTheTemplateRanges()
        ' The rn column places each T2 record: rn 1 to 3 land on rows 3 to 5.
        Dim c As New OpenedCase("insert into T1(kk,F1,F6) values('K1',3,'kept')",
                                "insert into T2(kk,rn,F4,F5) values('K1',1,'a',1),('K1',2,'b',2),('K1',3,'c',3)")
        Assert.Equal("3", c.Cell("A1"))
        ' Three records in a two-row table: a row is added and the remark below moves down with it.
        Assert.Equal({"a", "b", "c", "3"}, {c.Cell("A3"), c.Cell("A4"), c.Cell("A5"), c.Cell("B5")})
        Assert.Equal("kept", c.Cell("A7"))
    End Sub

    <Fact>
    Public Sub ARuleFillsADetailTableWithItsRows()
        ' Goods is made in the case database; the rule's spec multiplies each price by T1.F1 and
        ' writes F4 and F5 into T2.
        Dim c As New OpenedCase("insert into T1(kk,F6) values('K1','kept')", "create table Goods(name,price)",
                                "insert into Goods values('a',1),('b',2),('c',3)",
                                OpenedCase.QtyRule(2, "select name as F4, price*T1.F1 as F5 from Goods, T1 where T1.kk=@kk order by name", "T2", "F4,F5"))
        ' Qty is typed as 2 while T1 holds none, so c's price 3 times 2 showing as 6 in B5 shows
        ' the rule reads the sheet's value.
        c.Sheet.Range("A1").Value2 = 2
        ' Each call here passes 1, then the first row and column and the last row and column of
        ' the edited cells: 1,1,1,1,1 for A1, 1,3,1,4,1 for A3:A4.
        c.Book.ApplyCellRule(1, 1, 1, 1, 1, False)
        Assert.Equal({"a", "b", "c", "6"}, {c.Cell("A3"), c.Cell("A4"), c.Cell("A5"), c.Cell("B5")})
        Assert.Equal("kept", c.Cell("A7"))
        ' The rule's three rows are written to T2 in the case database as well as to the sheet.
        Assert.Equal(3L, c.Query("select count(*) from T2 where kk='K1'"))
    End Sub

    <Fact>
    Public Sub ARuleRunsOnlyWhenItsStartConditionHolds()
        ' T1 holds Qty 1, and the start condition asks for Qty above 4.
        Dim c As New OpenedCase("insert into T1(kk,F1) values('K1',1)",
                                OpenedCase.QtyRule(1, "select T1.F1*2 as F2 from T1 where T1.kk=@kk", "T1", "F2", "select T1.F1>4 from T1 where T1.kk=@kk"))
        c.Sheet.Range("A1").Value2 = 3
        ' With 3 typed the condition is false, so Total stays empty although the spec would give
        ' 6.
        c.Book.ApplyCellRule(1, 1, 1, 1, 1, False)
        Assert.Null(c.Cell("B1"))
        c.Sheet.Range("A1").Value2 = 5
        ' With 5 typed the condition holds and Total becomes 5 times 2.
        c.Book.ApplyCellRule(1, 1, 1, 1, 1, False)
        Assert.Equal("10", c.Cell("B1"))
    End Sub

    <Fact>
    Public Sub AFailingRuleRaisesItsError()
        ' The spec reads a table the case database does not have.
        Dim c As New OpenedCase("insert into T1(kk,F1) values('K1',1)", OpenedCase.QtyRule(1, "select x as F2 from Missing", "T1", "F2"))
        c.Sheet.Range("A1").Value2 = 3
        ' The rule's failure comes out of ApplyCellRule as ESCustomedException, and its message
        ' names the missing table.
        Dim e = Assert.Throws(Of ESCustomedException)(Sub() c.Book.ApplyCellRule(1, 1, 1, 1, 1, False))
        Assert.Contains("Missing", e.Message)
    End Sub

    <Fact>
    Public Sub ExportToLocalDbWritesTheSheetsValues()
        ' T1 holds Qty 3 and the sheet is changed to 7 before the export, so the stored 7 comes
        ' from the sheet.
        Dim c As New OpenedCase("insert into T1(kk,F1) values('K1',3)")
        c.Sheet.Range("A1").Value2 = 7
        c.Sheet.Range("A3").Value2 = "x"
        c.Sheet.Range("B4").Value2 = 4
        Assert.True(c.Book.ExportToLocalDb(False, False), c.Book.GetErrDescription())
        Assert.Equal(7.0, CDbl(c.Query("select F1 from T1 where kk='K1'")))
        ' Row 1's Item holds x and row 2's is empty: ifnull turns its null into '' and
        ' group_concat joins "x" and "" with '|' into "x|".
        Assert.Equal("x|", c.Query("select group_concat(ifnull(F4,''),'|') from (select F4 from T2 where kk='K1' order by rn)"))
        ' B4 is the second row of Lines, so its 4 lands in the record with rn 2.
        Assert.Equal(4.0, CDbl(c.Query("select F5 from T2 where kk='K1' and rn=2")))
    End Sub

    <Fact>
    Public Sub APictureAddedToAFieldIsRecordedAndShown()
        Dim c As New OpenedCase("insert into T1(kk) values('K1')")
        ' The picture is written beside the store, in the test's own folder.
        Dim file = Path.Combine(Path.GetDirectoryName(DBHelper.StorePath), "p.png")
        Using bmp As New Drawing.Bitmap(4, 4)
            bmp.Save(file)
        End Using
        ' Passed as sheet 1, row 1, column 3, which is C1, the photo field 3; the record keeps
        ' those numbers with the path, and one shape is placed.
        c.Book.AddPic(file, 1, 1, 3)
        Assert.Equal("3|1|1|3|" & file, c.Query("select rtfId||'|'||sh||'|'||r||'|'||c||'|'||path from case_pic where kk='K1'"))
        Assert.Equal(1, c.Sheet.Shapes.Count)
    End Sub

    <Fact>
    Public Sub APictureFileWithoutExtensionIsRecordedWithNoType()
        Dim c As New OpenedCase("insert into T1(kk) values('K1')")
        ' The folder's name has a dot, the file's has none.
        Dim file = Path.Combine(Path.GetDirectoryName(DBHelper.StorePath), "scan")
        Using bmp As New Drawing.Bitmap(4, 4)
            bmp.Save(file)
        End Using
        ' DialogAnswer closes whatever form AddPic opens for this file, reading nothing from it.
        DialogAnswer.Run(Sub() c.Book.AddPic(file, 1, 1, 3), Sub(f) Return)
        Assert.Equal("3|", c.Query("select rtfId||'|'||type from case_pic where kk='K1'"))
    End Sub

    <Fact>
    Public Sub APictureMovedToAnotherCellKeepsItsRecordOnSave()
        Dim c As New OpenedCase("insert into T1(kk) values('K1')")
        Dim file = Path.Combine(Path.GetDirectoryName(DBHelper.StorePath), "p.png")
        Using bmp As New Drawing.Bitmap(4, 4)
            bmp.Save(file)
        End Using
        c.Book.AddPic(file, 1, 1, 3)
        Dim shape = c.Sheet.Shapes.Item(1)
        ' The shape is moved to D2's corner, row 2, column 4.
        shape.Top = CSng(c.Sheet.Range("D2").Top) : shape.Left = CSng(c.Sheet.Range("D2").Left)
        ' SaveCasePictures reads where each shape now sits, so the record's r and c follow the
        ' move while the path stays.
        Assert.True(c.Book.SaveCasePictures(), c.Book.GetErrDescription())
        Assert.Equal("2|4|" & file, c.Query("select r||'|'||c||'|'||path from case_pic where kk='K1'"))
    End Sub

    <Fact>
    Public Sub IgnoredCharsAreStrippedPastAnEmptyCell()
        ' IgnoreChar on field 4 (Item, A3:A4); A3 is left empty.
        Dim c As New OpenedCase("update es.ESRtField set IgnoreChar='-' where Id=4")
        c.Sheet.Range("A4").Value2 = "a-b"
        ' The whole field's range A3:A4 is passed, so the empty A3 comes first and A4's "a-b" must
        ' still lose its dash.
        c.Book.ApplyCellRule(1, 3, 1, 4, 1, False)
        Assert.Equal("ab", c.Cell("A4"))
    End Sub

    <Fact>
    Public Sub AValueTypedIntoACascadeSelectIsPutBack()
        ' StdType 4 on the remark field, whose T1 value is North.
        Dim c As New OpenedCase("update es.ESRtField set StdType=4 where Id=6", "insert into T1(kk,F6) values('K1','North')")
        ' CurrentValue is set to the cell's value before the edit, and that is what replaces the
        ' typed text.
        c.Book.CurrentValue = "North"
        c.Sheet.Range("A6").Value2 = "typed"
        c.Book.ApplyCellRule(1, 6, 1, 6, 1, False)
        Assert.Equal("North", c.Cell("A6"))
    End Sub
End Class
