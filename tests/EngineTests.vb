Imports System.IO
Imports ESClient10
Imports ESIntefaces
Imports Microsoft.Office.Core
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The login program as the engine knows it: the session it hands over, and the main client's screens the
''' engine asks of it.
''' </summary>
Public Class LoginProgram
    ''' <summary>
    ''' Sets up the engine as a user's Excel meets it and drives it through Connect (AddIn) and the
    ''' operator interface. A Session writes user 1 and template RT1 into a fresh store, files a
    ''' workbook with _ESF field names as RT1's book, registers and connects the add-in on a new
    ''' Excel, and LogIn then hands a LoginProgram's InitParams to outerLogin; before that login
    ''' SaveCase and checkUserLogin answer False. LoginProgram also records the screens the engine
    ''' asks for, ShareDocRelay runs the relay process for the share-doc tests, and DialogAnswer
    ''' answers the message boxes and forms a job would otherwise wait on. Results are read back
    ''' from cells, from the store through Store, or from the Excel's print log.
    ''' </summary>
    Public ReadOnly Property InitParams As String
    ''' <summary>
    ''' The engine's requests to the main client, in the order made; ShowWorkBench adds to it and
    ''' AMenuClickReachesItsAction reads it.
    ''' </summary>
    Public ReadOnly Asked As New List(Of String)

    Public Sub New(ByVal workDir As String)
        ' The session JSON: server localhost, port 8080, database es, user 1 logged in with
        ' session S1, and workDir quoted by JsonConvert.ToString so a path's backslashes stay
        ' valid JSON. ALoginOfAUserTheStoreDoesNotKnowIsRefused edits this exact text, replacing
        ' "userId":1 with "userId":9.
        InitParams = "{""conn"":{""server"":""localhost"",""port"":8080,""db"":""es"",""isLocal"":1,""loginInfo"":{""userId"":1,""loginOk"":true,""sesId"":""S1"",""workDir"":" &
            Newtonsoft.Json.JsonConvert.ToString(workDir) & "}},""xlformat"":1}"
    End Sub

    Public Sub SetExcelOpt(ByVal op As Object)
    End Sub

    Public Sub ShowWorkBench(ByVal tmpName As String, ByVal nodeType As Integer)
        ' Recorded as one line, e.g. "ShowWorkBench Order 2" for tmpName Order and nodeType 2.
        Asked.Add("ShowWorkBench " & tmpName & " " & nodeType)
    End Sub
End Class

''' <summary>
''' Excel with the add-in connected, and a store the test fills: user 1 (alice), template RT1 "Order" whose
''' workbook names its fields: T1 Head (simple): Qty A1, Total B1, Remark A6 (and B6 for a field id 3 a test
''' adds); T2 Lines (by row, rows 3-4): Item A, Amount B.
''' </summary>
Friend Class Session
    Implements IDisposable
    ''' <summary>
    ''' Read as the Session is created, before the constructor connects the add-in, so Dispose can
    ''' put the shared ExcelHost flags back whatever the connection set them to.
    ''' </summary>
    Private ReadOnly m_versionFlags() As Boolean = {ExcelHost.Version12OrLater, ExcelHost.Excel2007OrLater, ExcelHost.Excel2010OrLater, ExcelHost.Excel2013OrLater, ExcelHost.Excel2016OrLater}
    ''' <summary>
    ''' Each session gets its own Excel and add-in object; the constructor connects the one to the
    ''' other.
    ''' </summary>
    Friend ReadOnly App As New Excel.Application
    Friend ReadOnly AddIn As New Connect
    ''' <summary>
    ''' A random folder under the temp path holding es.db, the template's workbook and the files
    ''' tests write; LogIn also gives it to the login program as the work folder.
    ''' </summary>
    Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Nothing until LogIn sets it.
    ''' </summary>
    Friend Program As LoginProgram

    ''' <param name="rows">SQL run on the store besides the template's rows.</param>
    Friend Sub New(ByVal ParamArray rows() As String)
        ' The shared store path points at this session's folder for every later
        ' CreateDba(Nothing), Store included.
        DBHelper.StorePath = Path.Combine(Dir, "es.db")
        Using store = DBHelper.CreateDba(Nothing)
            ' The caller's rows run after these, so they can change template rows (NoClear,
            ' protection, SaveFile) as well as add tables, rules and settings. MaxPrintTimes 1 is
            ' what refuses the second print in the print tests.
            For Each stmt In {"insert into ESUser(Id,Name,LoginName,IsDesigner) values(1,'Alice','alice',1)",
                              "insert into cTmp(RtId,Name,RtName) values('RT1','Order','Order')",
                              "insert into cTmpProp(RtId,ProtectPwd,ProtectType,MaxPrintTimes) values('RT1','',0,1)",
                              "insert into cUserTmpAcl values(1,'RT1',1,1,1,1,1)",
                              "insert into ESRtTable(Id,RtId,Name,Style,SheetId,Rf,Cf,Rt,Ct,ExtDownward) values(1,'RT1','Head',1,1,1,1,6,2,0),(2,'RT1','Lines',2,1,3,1,4,2,1)",
                              "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(1,1,'Qty',2,1,1,1,1,1),(2,1,'Total',2,1,1,2,1,2),(6,1,'Remark',1,1,6,1,6,1),(4,2,'Item',1,1,3,1,4,1),(5,2,'Amount',2,1,3,2,4,2)"}.Concat(rows)
                store.ExecSql(stmt, Nothing)
            Next
        End Using
        Dim sheet As Excel.Worksheet = CType(App.Workbooks.Add().Worksheets(1), Excel.Worksheet)
        ' Each entry is a field id and an address: "4 A3:A4" names A3:A4 _ESF4. B6 is named for
        ' field id 3, which only the tests that add such a field (Code, Doc) define.
        For Each fld In {"1 A1", "2 B1", "6 A6", "3 B6", "4 A3:A4", "5 B3:B4"}
            sheet.Names.Add("_ESF" & fld.Split(" "c)(0), sheet.Range(fld.Split(" "c)(1)))
        Next
        Dim file = Path.Combine(Dir, "order.xlsx")
        ' Saved and closed before SaveBook files it as RT1's book;
        ' ACaseShowsTheItemsItsConditionsAllowAndNextPageTurnsTheSheet repeats these steps to
        ' change that book.
        App.ActiveWorkbook.SaveAs(file)
        App.ActiveWorkbook.Close()
        CaseStore.SaveBook(Nothing, "tmp", "RT1", file)
        ' Registered under its ProgID and marked connected so COMAddIns lists it, then
        ' OnConnection is called in Startup mode with that registration as the add-in instance, as
        ' at Excel's start.
        Dim inst = App.COMAddIns.Register("ESClient10.EsExcelAddIn", "ESClient10")
        inst.Connect = True
        AddIn.OnConnection(App, Extensibility.ext_ConnectMode.ext_cm_Startup, inst, New Object() {})
    End Sub

    ''' <summary>
    ''' Returns the session itself, so New Session().LogIn() can open a Using block; a refused login
    ''' fails the test here.
    ''' </summary>
    Friend Function LogIn() As Session
        Program = New LoginProgram(Dir)
        Assert.True(AddIn.outerLogin(Program))
        Return Me
    End Function

    ''' <summary>A new case of RT1, made as the main client makes it.</summary>
    Friend Function NewCase() As String
        ' Template RT1 by its name Order; the new case becomes the active book, which is where
        ' CaseKey reads the key.
        [Operator].NewCase("RT1", "Order", False, "", False, False, "", Nothing, -1)
        Return CaseKey()
    End Function

    Friend ReadOnly Property [Operator] As IESClient10Operator
        Get
            ' GetXlOperator is asked anew on each use and cast to the operator interface.
            Return CType(AddIn.GetXlOperator(), IESClient10Operator)
        End Get
    End Property

    Friend Function CaseKey() As String
        ' Works only while the engine's active book is a CaseBook; the cast fails for a plain
        ' workbook.
        Return CType(SharedState.XlMain.ActiveBook(), CaseBook).CaseKey
    End Function

    Friend Function Cell(ByVal address As String) As String
        ' Reads the sheet active at call time; an empty cell gives Nothing and a number its text,
        ' e.g. "10".
        Return CStr(CType(App.ActiveSheet, Excel.Worksheet).Range(address).Value2)
    End Function

    Friend Sub Type(ByVal address As String, ByVal value As Object)
        ' Setting a value as a user would type it reaches the add-in as a sheet change, which is
        ' how ACellEditRunsItsRule gets Total 10 after Qty 5 with no further call.
        CType(App.ActiveSheet, Excel.Worksheet).Range(address).Value2 = value
    End Sub

    ''' <summary>Excel quits: the add-in hears of it and is disconnected; the host is left as the session found it.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Mirrors Excel closing: OnBeginShutdown, Excel quits, then OnDisconnection with
        ' HostShutdown.
        AddIn.OnBeginShutdown(New Object() {})
        App.Quit()
        AddIn.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, New Object() {})
        ' Puts back the version flags read when the session was made, for the next test in the
        ' collection.
        ExcelHost.Version12OrLater = m_versionFlags(0) : ExcelHost.Excel2007OrLater = m_versionFlags(1) : ExcelHost.Excel2010OrLater = m_versionFlags(2)
        ExcelHost.Excel2013OrLater = m_versionFlags(3) : ExcelHost.Excel2016OrLater = m_versionFlags(4)
    End Sub

    Friend Function Store(ByVal sql As String) As Object
        ' A new accessor on the shared store for each query; gives the first column of the first
        ' row, or Nothing when there is none, and counts come back as Long (0L, 1L).
        Using dba = DBHelper.CreateDba(Nothing)
            Using rs = dba.ExecQuery(sql, Nothing)
                Return If(rs.eof, Nothing, rs.fields(0))
            End Using
        End Using
    End Function
End Class

''' <summary>
''' The share-doc server's stand-in (stubs/ShareDoc) running for a test, at the address its ShareDoc.ini names;
''' the add-in reads the setting that points at it anew, as a new Excel does.
''' </summary>
Friend Class ShareDocRelay
    Implements IDisposable
    ''' <summary>
    ''' The address the relay listens on when no ShareDoc.ini sits beside it, since its Main starts
    ''' from this same value; the setting below and the share-doc clients both use it.
    ''' </summary>
    Friend Const Address As String = "127.0.0.1:8790"
    ''' <summary>
    ''' Passed as a Session row, so share-doc is on in the store before the login reads it.
    ''' </summary>
    Friend Const Setting As String = "insert into ESShareDocSetting(UseShareDoc,ShareDocServerUrl) values(1,'" & Address & "')"
    ''' <summary>
    ''' Started as the object is created, under mono, from the relay's build output four folders up
    ''' from the test's base directory; standard output is redirected so the constructor can wait on
    ''' it.
    ''' </summary>
    Private ReadOnly m_relay As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "ShareDoc", "bin", "Debug", "net48", "ShareDoc.exe")) With {.UseShellExecute = False, .RedirectStandardOutput = True})

    Friend Sub New()
        ' The relay writes its first line only after its listener has started, so this read blocks
        ' until connections to Address can succeed.
        m_relay.StandardOutput.ReadLine()
        ' A fresh helper, set again in Dispose, so no test keeps the share-doc state of another.
        SharedState.ShareDocs = New ESShareDocHelper
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is only called while the relay still runs.
        If Not m_relay.HasExited Then m_relay.Kill()
        SharedState.ShareDocs = New ESShareDocHelper
    End Sub
End Class

''' <summary>
''' ESXlMain, the engine, reached through Connect and ESClient10Operator as Excel, VBA and the main client reach it.
''' </summary>
<Collection("Excel host")>
Public Class EngineTests

    ''' <summary>
    ''' The second NewCase picks up two seeds, Qty from the case that was active and Remark as text;
    ''' the first case stays open, making two books.
    ''' </summary>
    <Fact>
    Public Sub ANewCaseFromATemplateShowsTheSeededValues()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Type("A1", 7)
            ' Seeds RT1's Qty from the active case's own Qty, which holds the 7 just typed.
            s.Operator.AddInitData("RT1", "Head.Qty", "Head.Qty", False)
            ' A literal seed: the text "seeded" for Remark.
            s.Operator.AddInitData("RT1", "Head.Remark", "seeded")
            s.NewCase()
            Assert.Equal({"7", "seeded"}, {s.Cell("A1"), s.Cell("A6")})
            Assert.Equal(2, s.Operator.EsBookCount)
        End Using
    End Sub

    <Fact>
    Public Sub AFieldSeededTwiceTakesTheLastValue()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Operator.AddInitData("RT1", "Head.Remark", "first")
            s.Operator.AddInitData("RT1", "Head.Remark", "seeded")
            ' The same field seeded twice keeps the second value; DialogAnswer closes any form the
            ' new case opens.
            DialogAnswer.Run(Sub() s.NewCase(), Sub(f) Return)
            Assert.Equal("seeded", s.Cell("A6"))
        End Using
    End Sub

    <Fact>
    Public Sub NewReportStartsACaseOfTheNamedTemplateInPlaceOfTheActiveOne()
        Using s = New Session().LogIn()
            Dim first = s.NewCase()
            ' NewReport with True replaces the active case: the key changes while the book count
            ' stays 1.
            Assert.True(s.AddIn.NewReport("Order", True))
            Assert.NotEqual(first, s.CaseKey())
            Assert.Equal(1, s.Operator.EsBookCount)
        End Using
    End Sub

    <Fact>
    Public Sub AddInitDataFromVbaTakesTheFieldOfTheActiveCase()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Type("A1", 1)
            s.NewCase()
            s.Type("A1", 2)
            ' Two cases are open with Qty 1 and 2; the VBA call takes Qty from the active one, the
            ' second, so the next case shows 2.
            s.AddIn.AddInitData("Head.Qty", "Head.Qty", False)
            s.NewCase()
            Assert.Equal("2", s.Cell("A1"))
        End Using
    End Sub

    ''' <summary>The query rule R1: Total is twice Qty; an edit of Qty runs it with OnQty.</summary>
    Private Const TwiceRule As String = "insert into cRule(RuleId,RuleName,RuleKind,RtId,SuperRuleType,Op,AppOrder,Spec,DestTabLocalName,OrientPartn) values(1,'R1','qry','RT1',1,'1,6',1,'select T1.F1*2 as F2 from T1 where T1.kk=@kk','T1','F2')"
    ''' <summary>
    ''' The ES_RuleRel_Rtfs row (1,1) ties rule 1 to field id 1; tests that leave it out call R1 by
    ''' name instead.
    ''' </summary>
    Private Const OnQty As String = "insert into ES_RuleRel_Rtfs values(1,1)"

    <Fact>
    Public Sub ACellEditRunsItsRule()
        Using s = New Session(TwiceRule, OnQty).LogIn()
            s.NewCase()
            ' Typing 5 runs R1 at once: 5 times 2 lands in B1.
            s.Type("A1", 5)
            Assert.Equal("10", s.Cell("B1"))
        End Using
    End Sub

    <Fact>
    Public Sub ExecQueryRunsTheNamedRuleOfTheCase()
        Using s = New Session(TwiceRule).LogIn()
            s.NewCase()
            s.Type("A1", 5)
            ' With no link to Qty, the edit alone leaves Total empty until ExecQuery runs R1 by
            ' name.
            Assert.Null(s.Cell("B1"))
            s.AddIn.ExecQuery("R1")
            Assert.Equal("10", s.Cell("B1"))
        End Using
    End Sub

    <Fact>
    Public Sub ExecUpdateRunsTheUpdateRuleOnTheCasesValues()
        ' The update rule's spec copies the case key and F1 from T1 into Sales, a table of the
        ' store.
        Using s = New Session("create table Sales(kk,qty)", "insert into cRule(RuleId,RuleName,RuleKind,RtId,Spec) values(1,'Record','upd','RT1','insert into Sales select kk,F1 from T1 where kk=@kk')").LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 4)
            ' Qty 4 is only on the sheet, not saved, and still reaches Sales, so ExecUpdate works
            ' on the case's current values.
            Assert.True(s.AddIn.ExecUpdate("Record"))
            Assert.Equal(4.0, CDbl(s.Store("select qty from Sales where kk='" & kk & "'")))
        End Using
    End Sub

    <Fact>
    Public Sub TheRuleAndGroupButtonsAndAShapeNamedAfterTheGroupRunTheirRules()
        ' The group Twice lists R1 as its one operation.
        Using s = New Session(TwiceRule, "insert into cTmpOpGroup(Id,RtId,TId,Name,Ops) values(1,'RT1',0,'Twice','R1')").LogIn()
            s.NewCase()
            Dim rule As New RibbonControl("RuleCut_0"), group As New RibbonControl("GrpCut_0")
            ' The _0 in each control id picks the first rule and the first group, whose labels are
            ' R1 and Twice.
            Assert.Equal({"R1", "Twice"}, {s.AddIn.getShtRuleLabel(rule), s.AddIn.getShtGrpLabel(group)})
            ' Each route is tried after a new Qty, 5, 6 and 7, so Totals of 10, 12 and 14 show
            ' that each one ran R1 again rather than leaving an older result.
            s.Type("A1", 5)
            s.AddIn.ruleCut_Click(rule)
            Assert.Equal("10", s.Cell("B1"))
            s.Type("A1", 6)
            s.AddIn.grpCut_Click(group)
            Assert.Equal("12", s.Cell("B1"))
            s.Type("A1", 7)
            ' ShapeAction is given the group's name, as a shape named after the group would pass
            ' it.
            s.AddIn.ShapeAction(1, "Twice")
            Assert.Equal("14", s.Cell("B1"))
        End Using
    End Sub

    <Fact>
    Public Sub ACheckBoxClickPutsItsCaptionIntoItsCellAndRunsTheCellsRule()
        Using s = New Session(TwiceRule, OnQty).LogIn()
            s.NewCase()
            Dim sheet = CType(s.App.ActiveSheet, Excel.Worksheet)
            ' The box is placed at A1's top-left corner, and A1 is the cell it fills.
            Dim box = sheet.Shapes.AddFormControl(Excel.XlFormControl.xlCheckBox, CInt(sheet.Range("A1").Left), CInt(sheet.Range("A1").Top), 10, 10)
            box.TextFrame.Characters().Text = "3"
            box.ControlFormat.Value = 1
            ' Checked, its caption 3 goes into A1 and the Qty edit runs R1, giving 6 in B1.
            s.AddIn.FormControlEvent(1, box.Name)
            Assert.Equal({"3", "6"}, {s.Cell("A1"), s.Cell("B1")})
        End Using
    End Sub

    <Fact>
    Public Sub SaveCasePutsTheSheetsValuesIntoTheStoreAndReopeningShowsThem()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 3)
            s.Type("A3", "pen")
            ' Inserts one row after row 4, the table's last, so A5 becomes a third row of Lines
            ' and the remark moves down to A7.
            s.AddIn.InsertRow(1, 4, 1)
            s.Type("A5", "ink")
            Assert.True(s.AddIn.SaveCase(False, False, False))
            ' The typed Qty is in the store right after SaveCase.
            Assert.Equal(3.0, CDbl(s.Store("select F1 from T1 where kk='" & kk & "'")))
            s.App.ActiveWorkbook.Close()
            ' Closing the workbook closes the case: the engine counts no books.
            Assert.Equal(0, s.Operator.EsBookCount)
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            ' the line inserted after the table's last is one of its rows again, and nothing is left to save
            Assert.Equal({"3", "pen", "ink", Nothing}, {s.Cell("A1"), s.Cell("A3"), s.Cell("A5"), s.Cell("A6")})
            ' The reopened case has nothing unsaved, and ResaveCase still reports a save for the
            ' key.
            Assert.True(s.App.ActiveWorkbook.Saved)
            Dim resaved As Boolean
            s.Operator.ResaveCase(kk, resaved)
            Assert.True(resaved)
        End Using
    End Sub

    <Fact>
    Public Sub ACaseSavedAsANewOneLivesUnderItsNewKeyBesideTheOld()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            Assert.True(s.AddIn.SaveCase(False, False, False))
            ' CaseSaveAs returns the new key, and the open workbook takes it as its name, so a key
            ' K2 gives K2.xlsx.
            Dim newKey = s.Operator.CaseSaveAs("", "RT1", "Order", "")
            Assert.Equal(newKey & ".xlsx", s.App.ActiveWorkbook.Name)
            ' The old key still opens, as a second book; DialogAnswer closes whatever form that
            ' open shows.
            DialogAnswer.Run(Sub() s.Operator.OpenCase(kk, False, False, Nothing, -1), Sub(f) Return)
            Assert.Equal(kk, s.CaseKey())
            Assert.Equal(2, s.Operator.EsBookCount)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsRepOfACaseThatIsNotOpenGivesAFileThatStays()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 6)
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            Dim file As String = ""
            ' file is filled in by SaveAsRep; the saved case is written there without a book being
            ' left open, and Excel reads 6 back from A1.
            s.Operator.SaveAsRep(kk, "", 0, file)
            Assert.Equal(0, s.Operator.EsBookCount)
            Assert.True(IO.File.Exists(file), file)
            Assert.Equal(6.0, s.App.Workbooks.Open(file).Worksheets(1).Range("A1").Value2)
        End Using
    End Sub

    <Fact>
    Public Sub SaveLocalPutsACopyOfTheActiveCaseIntoTheFolderGiven()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 4)
            ' The copy is named after the case key, kk.xlsx, inside the folder given.
            s.AddIn.SaveLocal(s.Dir)
            Assert.Equal(4.0, s.App.Workbooks.Open(Path.Combine(s.Dir, kk & ".xlsx")).Worksheets(1).Range("A1").Value2)
        End Using
    End Sub

    <Fact>
    Public Sub CopyNewCaseStartsACaseWithTheKeptFieldsOfASavedOne()
        Using s = New Session("update ESRtField set NoClear=1 where Id=6").LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 3) : s.Type("A6", "kept")
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            s.Operator.CopyNewCase(kk)
            Assert.NotEqual(kk, s.CaseKey())
            ' NoClear on Remark (field 6) keeps it in the copied case; Qty, without it, starts
            ' empty.
            Assert.Equal({Nothing, "kept"}, {s.Cell("A1"), s.Cell("A6")})
        End Using
    End Sub

    <Fact>
    Public Sub GetStateAnswersWhetherTheActiveBookIsACaseAndReadOnly()
        Using s = New Session().LogIn()
            s.NewCase()
            ' isReadOnly starts True, so reading 0 afterwards shows GetState wrote it.
            Dim type As Integer, isReadOnly As Boolean = True
            Assert.True(s.AddIn.GetState(type, isReadOnly))
            Assert.Equal({CInt(CESEnum_BookType.BkCase), 0}, {type, CInt(isReadOnly)})
            s.App.Workbooks.Add()
            ' A plain workbook made active gives False.
            Assert.False(s.AddIn.GetState(type, isReadOnly))
        End Using
    End Sub

    <Fact>
    Public Sub RowsInsertedAndDeletedMoveTheFieldsBelow()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Type("A6", "kept")
            ' Two rows inserted after row 4 push the remark from A6 to A8; deleting the same two
            ' rows brings it back.
            s.AddIn.InsertRow(1, 4, 2)
            Assert.Equal("kept", s.Cell("A8"))
            s.AddIn.DeleteRow(1, 4, 2)
            Assert.Equal("kept", s.Cell("A6"))
        End Using
    End Sub

    <Fact>
    Public Sub GetFieldAddressGivesTheCellsOfTheFieldAsTheyStand()
        Using s = New Session().LogIn()
            s.NewCase()
            s.AddIn.InsertRow(1, 4, 1)
            Dim address As String = "", r1, c1, rows, cols As Integer
            Assert.True(s.AddIn.GetFieldAddress("Lines.Amount", address, r1, c1, rows, cols))
            ' After one row is inserted, Amount spans B3:B5: first row 3, column 2, 3 rows, 1
            ' column.
            Assert.Equal("$B$3:$B$5 3 2 3 1", String.Join(" ", address, r1, c1, rows, cols))
            Assert.True(s.AddIn.GetFieldAddress("Head.Total", address, r1, c1, rows, cols))
            Assert.Equal("$B$1", address)
        End Using
    End Sub

    <Fact>
    Public Sub AProceduresRowsComeBackThroughExecQryProc()
        ' es_proc holds each procedure's SQL by name; ? takes the extra arguments.
        Using s = New Session("insert into es_proc values('double','select ?*2 as v')").LogIn()
            s.NewCase()
            Dim rs As Object = Nothing, errMsg As String = ""
            ' 21 is bound to ?, so the result's first field is 42, as a Long.
            Assert.True(s.AddIn.ExecQryProc("double", rs, errMsg, 21))
            Assert.Equal(42L, rs.fields(0))
            ' A name es_proc lacks gives False, and the name appears in errMsg.
            Assert.False(s.AddIn.ExecQryProc("missing", rs, errMsg))
            Assert.Contains("missing", errMsg)
        End Using
    End Sub

    <Fact>
    Public Sub AProcedureWritesTheStoreAndAFunctionAnswersFromIt()
        ' Two procedures on the same store table: log inserts its argument, count counts rows
        ' equal to it.
        Using s = New Session("create table Log(v)", "insert into es_proc values('log','insert into Log values(?)'),('count','select count(*) from Log where v=?')").LogIn()
            s.NewCase()
            Dim errMsg As String = "", r As Object = Nothing
            Assert.True(s.AddIn.ExecProc("log", errMsg, "a"), errMsg)
            Assert.True(s.AddIn.GetByDBFunction("count", r, errMsg, "a"), errMsg)
            ' One row was logged with a, so count gives 1.
            Assert.Equal(1L, r)
        End Using
    End Sub

    <Fact>
    Public Sub NfsUploadThenDownloadGivesTheSameBytes()
        Using s = New Session().LogIn()
            s.NewCase()
            Dim file = Path.Combine(s.Dir, "a.bin")
            IO.File.WriteAllBytes(file, {1, 2, 3, 250})
            Dim errMsg As String = ""
            ' Uploaded into /docs, listed under its remote path, then downloaded into a new folder
            ' under another name; all four bytes, 250 included, must match.
            Assert.True(s.AddIn.NFS_uploadFile(file, "/docs", errMsg), errMsg)
            Assert.Contains("/docs/a.bin", s.AddIn.NFS_listRemoteDir(True, True))
            Assert.True(s.AddIn.NFS_downloadFile("/docs/a.bin", Path.Combine(s.Dir, "back"), "b.bin", errMsg), errMsg)
            Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(Path.Combine(s.Dir, "back", "b.bin")))
        End Using
    End Sub

    <Fact>
    Public Sub APrintIsCountedAndTheLimitStopsTheNext()
        ' MaxPrintTimes 1 from the Session rows allows one print of the case.
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            s.AddIn.PrintReport()
            Assert.Equal(1, s.App.PrintLog.Count)
            Dim message As String = Nothing
            ' The second print is refused with a message box, whose text is read before
            ' DialogAnswer closes it; the print log still holds one entry.
            DialogAnswer.Run(Sub() s.AddIn.PrintReport(), Sub(f) message = MessageText(f))
            Assert.Equal(1, s.App.PrintLog.Count)
            Assert.Contains("打印次数", message)
        End Using
    End Sub

    <Fact>
    Public Sub ThePrintLimitCountsTheCasesPrintsFromEveryWorkFolder()
        ' Printed once after a save, then opened again after a second login whose work folder is
        ' Dir\other; the next print is still refused, so the count follows the case across work
        ' folders.
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.AddIn.PrintReport()
            s.App.ActiveWorkbook.Close()
            Assert.True(s.AddIn.outerLogin(New LoginProgram(Path.Combine(s.Dir, "other"))))
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            DialogAnswer.Run(Sub() s.AddIn.PrintReport(), Sub(f) Return)
            Assert.Equal(1, s.App.PrintLog.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ExcelsPrintOfACaseIsCountedAndStoppedPastTheLimit()
        Using s = New Session().LogIn()
            s.NewCase()
            ' Excel's own PrintOut is counted too: the second call is stopped with the same
            ' refusal.
            s.App.ActiveWorkbook.PrintOut()
            Dim message As String = Nothing
            DialogAnswer.Run(Sub() s.App.ActiveWorkbook.PrintOut(), Sub(f) message = MessageText(f))
            Assert.Equal(1, s.App.PrintLog.Count)
            Assert.Contains("打印次数", message)
        End Using
    End Sub

    <Fact>
    Public Sub PrintRepPrintsASavedCaseThatIsNotOpen()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            ' PrintRep prints a closed case without leaving it open: one print is logged and the
            ' book count stays 0.
            s.Operator.PrintRep(kk, "", False, "")
            Assert.Equal(1, s.App.PrintLog.Count)
            Assert.Equal(0, s.Operator.EsBookCount)
        End Using
    End Sub

    <Fact>
    Public Sub PrintRepInTheTemplatesOwnFormatHandsTheCaseToTheLoginProgram()
        ' It needs a printer: .ci/run makes one (CUPS) that prints to nothing.
        Using s = New Session("update cTmp set Css='<WebContent/>' where RtId='RT1'"), said As New StringWriter
            ' This test logs in through connectBase, so the request lands in that login program,
            ' whose Console output is captured in said.
            LogInThroughES2012(s)
            Dim kk = s.NewCase()
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            Dim out = Console.Out, shown As String = Nothing
            Console.SetOut(said)
            DialogAnswer.Run(Sub() s.Operator.PrintRep(kk, "", True, "ESNull"), Sub(f) shown = MessageText(f))
            ' Console output is put back before the asserts; said keeps what was written in
            ' between.
            Console.SetOut(out)
            ' No message box is expected: shown stays Nothing, and if one appears its text becomes
            ' the assertion's message.
            Assert.True(shown Is Nothing, shown)
            Assert.Contains("asked to print case " & kk & " its own way on ""ESNull""", said.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub AMenuClickReachesItsAction()
        Using s = New Session().LogIn()
            ' The add-in passes the call on to the login program, which records it.
            s.AddIn.ShowWorkBench("Order", 2)
            Assert.Equal({"ShowWorkBench Order 2"}, s.Program.Asked)
        End Using
    End Sub

    <Fact>
    Public Sub AShortcutButtonShowsItsTemplateAndStartsACaseOfIt()
        Using s = New Session("insert into CESType_UserOption(UserId,ShortCuts) values(1,'RT1')").LogIn()
            ' ShortCuts names RT1 only, so ShortCut_0 is shown with RT1's name Order and
            ' ShortCut_1 is hidden.
            Dim button As New RibbonControl("ShortCut_0")
            Assert.Equal({True, True, False}, {s.AddIn.getShtVisible(Nothing), s.AddIn.getVisible(button), s.AddIn.getVisible(New RibbonControl("ShortCut_1"))})
            Assert.Equal("Order", s.AddIn.getShtLabel(button))
            ' The click starts a case of RT1, which becomes the active book.
            s.AddIn.shortCut_Click(button)
            Assert.False(s.AddIn.IsNotCaseBook())
        End Using
    End Sub

    <Fact>
    Public Sub ADesignersRecentTemplateOpensForDesign()
        Using s = New Session().LogIn()
            ' The designer's template menu holds a button whose id is Tmp_ followed by the
            ' template id.
            Assert.Contains("id=""Tmp_RT1""", s.AddIn.getTmpContent(Nothing))
            s.AddIn.openTmp_Click(New RibbonControl("Tmp_RT1"))
            ' The assertion takes any non-empty answer of TmpIsOpen as RT1 being open.
            Assert.NotEqual("", s.Operator.TmpIsOpen("RT1"))
        End Using
    End Sub

    <Fact>
    Public Sub JobsWaitForTheLoginAndTheSessionAnswersForItsConnection()
        Using s = New Session()
            ' Before LogIn, SaveCase is refused and even the right user is not recognised.
            Assert.False(s.AddIn.SaveCase())
            Assert.False(s.AddIn.checkUserLogin("localhost", 8080, "es", "alice"))
            s.LogIn()
            ' After login the check passes for another server name and other letter case in the
            ' database and user names, but not for another user.
            Assert.True(s.AddIn.checkUserLogin("elsewhere", 8080, "ES", "Alice"))
            Assert.False(s.AddIn.checkUserLogin("localhost", 8080, "es", "bob"))
        End Using
    End Sub

    <Fact>
    Public Sub LoginStartsTheLoginProgramWithABookWhichTheLoginClosesAgain()
        ' the login program beside the add-in, also where the test runner copied the add-in to
        Dim program = Path.Combine(Path.GetDirectoryName(GetType(Connect).Assembly.Location), "ES2012.exe")
        ' Copied only when missing, from where the build put it.
        If Not IO.File.Exists(program) Then IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ES2012.exe"), program)
        Using s = New Session()
            Dim started As Boolean, shown As String = Nothing
            ' login starts the login program and leaves one workbook open; no message box is
            ' expected.
            DialogAnswer.Run(Sub() started = s.AddIn.login("localhost", 8080, "es", "alice", "pw"), Sub(f) shown = MessageText(f))
            Assert.Equal({True, Nothing}, {started, shown})
            Assert.Equal(1, s.App.Workbooks.Count)
            ' The handover of the session closes that book, and a second login call is refused.
            s.LogIn()
            Assert.Equal(0, s.App.Workbooks.Count)
            Assert.False(s.AddIn.login("localhost", 8080, "es", "alice", "pw"))
        End Using
    End Sub

    <Fact>
    Public Sub ALoginOfAUserTheStoreDoesNotKnowIsRefused()
        Using s = New Session()
            Dim file = Path.Combine(s.Dir, "login.json")
            ' The same session text as LoginProgram's, with user 9, whom the store lacks.
            IO.File.WriteAllText(file, New LoginProgram(s.Dir).InitParams.Replace("""userId"":1", """userId"":9"))
            ' The refusal is an exception naming the user; afterwards Menu_1 is still visible and
            ' NewReport refuses, as with no login.
            Assert.Contains("ESUser: 9 not found", Assert.ThrowsAny(Of Exception)(Function() s.AddIn.outerLogin(New connectBase(file))).Message)
            Assert.True(s.AddIn.getVisible(New RibbonControl("Menu_1")))
            Assert.False(s.AddIn.NewReport("Order"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownTemplateIsReportedAndOpensNothing()
        Using s = New Session().LogIn()
            Dim detail As String = Nothing
            ' The unknown template is reported in a form whose txtDetail text names it, and no
            ' book opens.
            DialogAnswer.Run(Sub() s.Operator.NewCase("RT9", "", False, "", False, False, "", Nothing, -1),
                             Sub(f) detail = f.Controls.Find("txtDetail", True)(0).Text)
            Assert.Contains("RT9", detail)
            Assert.Equal(0, s.Operator.EsBookCount)
        End Using
    End Sub

    <Fact>
    Public Sub ATemplateWithOverlappingFieldsIsSavedOnlyWhenTheDesignerConfirms()
        ' Note covers A4:B4, the second row of both Item and Amount, so its range overlaps theirs.
        Using s = New Session("insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,DataRng) values(7,2,'Note',1,1,4,1,4,2,'A4:B4')").LogIn()
            s.Operator.OpenTmp("RT1", "Order")
            Dim message As String = Nothing
            ' Saving the template reports the overlap; closing the box without Yes leaves
            ' ESSheetPropXml empty.
            DialogAnswer.Run(Sub() s.App.ActiveWorkbook.Save(), Sub(f) message = MessageText(f))
            Assert.Contains("Lines.Note(A4:B4)", message)
            Assert.Equal(0L, s.Store("select count(*) from ESSheetPropXml"))
            ' Answered Yes, the template is saved and one ESSheetPropXml row for RT1 appears.
            DialogAnswer.Run(Sub() s.App.ActiveWorkbook.Save(), Sub(f) f.DialogResult = System.Windows.Forms.DialogResult.Yes)
            Assert.Equal(1L, s.Store("select count(*) from ESSheetPropXml where RtId='RT1'"))
        End Using
    End Sub

    <Fact>
    Public Sub ANewTemplateIsSavedUnderTheNameTypedIntoExcelsInputBox()
        ' es_sysid's last id 1 for kind 3 makes the new template RT2.
        Using s = New Session("insert into es_sysid(kind,lastId) values(3,1)").LogIn()
            ' Menu_10 starts a new template workbook; saving it asks for the name in Excel's input
            ' box.
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_10"))
            DialogAnswer.Run(Sub() s.App.ActiveWorkbook.Save(), Sub(f)
                                                                    ' The input box's active control takes the name,
                                                                    ' then OK is chosen.
                                                                    f.ActiveControl.Text = "Invoice"
                                                                    f.DialogResult = System.Windows.Forms.DialogResult.OK
                                                                End Sub)
            Assert.Equal("Invoice", s.Store("select Name from cTmp where RtId='RT2'"))
            ' its workbook is kept as a workbook file, which opens again
            Assert.EndsWith(".xlsx", CStr(s.Store("select path from es_file where kind='tmp' and kk='RT2'")))
            s.App.ActiveWorkbook.Close()
            ' The stored workbook file opens the template again after its book was closed.
            s.Operator.OpenTmp("RT2", "Invoice")
            Assert.NotEqual("", s.Operator.TmpIsOpen("RT2"))
        End Using
    End Sub

    <Fact>
    Public Sub APlainBookHasExcelsTabsAndPasteBeforeAndAfterLogin()
        ' the menus' state as Excel's start leaves it (zeroed), and again before the login
        Dim zeroed = Sub()
                         ' The zeroed state: a general book and every flag False.
                         CustomUIState.SetBookProp(CESEnum_BookType.BkGeneral, False, False, False)
                         CustomUIState.NotCaseBook = False
                         CustomUIState.TabVisible = False
                     End Sub
        zeroed()
        Using s = New Session()
            ' Before login a plain book still gets tabs, paste and the not-a-case flag.
            Assert.Equal({True, True, True}, {s.AddIn.getTabVisible(Nothing), s.AddIn.getPasteVisible(Nothing), s.AddIn.getNotCaseBook(Nothing)})
            ' Zeroed again, so the login itself must set the three values.
            zeroed()
            s.LogIn()
            Assert.Equal({True, True, True}, {s.AddIn.getTabVisible(Nothing), s.AddIn.getPasteVisible(Nothing), s.AddIn.getNotCaseBook(Nothing)})
        End Using
    End Sub

    <Fact>
    Public Sub PastingIntoAValuesOnlyCasePastesTextCopiedInExcelOrInAnotherProgram()
        ' Security 1 for user 1 makes cases values-only; the ESShareDocSetting row is given as two
        ' bare values.
        Using s = New Session("insert into CESType_UserOption(UserId,Security) values(1,1)", "insert into ESShareDocSetting values(1,'127.0.0.1:8790')").LogIn()
            s.NewCase()
            s.Type("A3", "pen")
            s.Type("B3", 1)
            s.App.Range("A3:B3").Copy()
            s.App.Range("A4").Select()
            Dim shown As String = Nothing
            ' A range copied inside Excel is pasted by OnCtrlV into A4:B4 without a message box.
            DialogAnswer.Run(Sub() s.AddIn.OnCtrlV(), Sub(f) shown = MessageText(f))
            ' Text as another program would copy it: the tab splits it into A3 and B3.
            System.Windows.Forms.Clipboard.SetText("ink" & vbTab & "2")
            s.App.Range("A3").Select()
            s.AddIn.OnCtrlV()
            Assert.Null(shown)
            ' Both pastes land: ink and 2 over row 3, and the earlier copy pen and 1 in row 4.
            Assert.Equal({"ink", "2", "pen", "1"}, {s.Cell("A3"), s.Cell("B3"), s.Cell("A4"), s.Cell("B4")})
        End Using
    End Sub

    <Fact>
    Public Sub ExcelsPasteInAValuesOnlyCaseIsCancelledForAPasteOfValues()
        Using s = New Session("insert into CESType_UserOption(UserId,Security) values(1,1)").LogIn()
            s.NewCase()
            s.Type("A3", "pen")
            s.App.Range("A3").Copy()
            s.App.Range("A4").Select()
            Dim cancel As Boolean
            ' Excel's paste is cancelled, yet A4 holds pen, so the value is pasted by the add-in
            ' itself.
            s.AddIn.onClickPaste(New RibbonControl("Paste"), cancel)
            Assert.True(cancel)
            Assert.Equal("pen", s.Cell("A4"))
        End Using
    End Sub

    <Fact>
    Public Sub ACaseShowsTheItemsItsConditionsAllowAndNextPageTurnsTheSheet()
        ' RC9 is given as an es_case row of RT1 for user 1, and ESHome has UseFingerPrint 1.
        Using s = New Session("insert into es_case(kk,rtId,userId) values('RC9','RT1',1)", "insert into ESHome(UseFingerPrint) values(1)")
            Dim file = Path.Combine(s.Dir, "order.xlsx")
            ' The template's book gets a second sheet and is filed again with SaveBook before
            ' login, so the case opens with two sheets.
            s.App.Workbooks.Open(file).Worksheets.Add(After:=s.App.ActiveWorkbook.Worksheets(1))
            s.App.ActiveWorkbook.Save()
            s.App.ActiveWorkbook.Close()
            CaseStore.SaveBook(Nothing, "tmp", "RT1", file)
            s.LogIn()
            s.Operator.OpenCase("RC9", False, False, Nothing, -1, False, True)
            For Each id In {"Menu_64", "Menu_49", "Menu_50", "Menu_58", "Menu_60", "Menu_74", "Menu_77", "Menu_37"}
                Assert.True(s.AddIn.getVisible(New RibbonControl(id)), id)
            Next
            ' Menu_50 turns to the next sheet, the second.
            s.AddIn.Button_Click(New RibbonControl("Menu_50"))
            Assert.Equal(2, CType(s.App.ActiveSheet, Excel.Worksheet).Index)
            s.App.Workbooks.Add()
            ' With a plain workbook active, Menu_37 is hidden again.
            Assert.False(s.AddIn.getVisible(New RibbonControl("Menu_37")))
        End Using
    End Sub

    <Fact>
    Public Sub MergeJoinsTheSelectedCellsOfEqualValue()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Type("A3", "pen") : s.Type("A4", "pen")
            ' Two cells of equal value, pen, are selected before Menu_55 merges them into one
            ' area.
            CType(s.App.ActiveSheet, Excel.Worksheet).Range("A3:A4").Select()
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_55"))
            Assert.Equal("$A$3:$A$4", CType(s.App.ActiveSheet, Excel.Worksheet).Range("A3").MergeArea.Address)
        End Using
    End Sub

    <Fact>
    Public Sub ClearAllEmptiesTheFieldsWhenConfirmed()
        Using s = New Session().LogIn()
            s.NewCase()
            s.Type("A1", 3) : s.Type("A3", "pen")
            ' Menu_76 asks first; answered Yes, both Qty and the Item are cleared.
            DialogAnswer.Run(Sub() s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_76")), Sub(f) f.DialogResult = System.Windows.Forms.DialogResult.Yes)
            Assert.Equal({Nothing, Nothing}, {s.Cell("A1"), s.Cell("A3")})
        End Using
    End Sub

    <Fact>
    Public Sub VbaTakesTheTemplatesProtectionOffACaseAndPutsItBack()
        ' RT1's protection has password pw and type 1, so a new case starts protected.
        Using s = New Session("update cTmpProp set ProtectPwd='pw',ProtectType=1 where RtId='RT1'").LogIn()
            s.NewCase()
            Dim sheet = CType(s.App.ActiveSheet, Excel.Worksheet)
            ' VBA's calls take the protection off and put it on again with the template's
            ' password.
            Assert.True(s.AddIn.UnProtectBook())
            Assert.False(sheet.ProtectContents)
            Assert.True(s.AddIn.ProtectBook())
            Assert.True(sheet.ProtectContents)
        End Using
    End Sub

    <Fact>
    Public Sub UnprotectTakesTheTemplatesProtectionOffTheCase()
        Using s = New Session("update cTmpProp set ProtectPwd='pw',ProtectType=1 where RtId='RT1'").LogIn()
            s.NewCase()
            Dim sheet = CType(s.App.ActiveSheet, Excel.Worksheet)
            Assert.True(sheet.ProtectContents)
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_68"))
            Assert.False(sheet.ProtectContents)
        End Using
    End Sub

    <Fact>
    Public Sub DeletePictureTakesThePictureOfTheSelectedField()
        Using s = New Session(PhotoField).LogIn()
            s.NewCase()
            ' Sheet 1, row 2, column 1: A2, the cell of the photo field 7.
            s.AddIn.AddPicture(Picture(s), 1, 2, 1)
            CType(s.App.ActiveSheet, Excel.Worksheet).Range("A2").Select()
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_65"))
            ' Menu_65 deletes the picture of the field holding the selected cell, leaving no
            ' shape.
            Assert.Equal(0, CType(s.App.ActiveSheet, Excel.Worksheet).Shapes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SavedPicturesArePlacedOnceWhenShownAndWhenTheCaseIsReopenedAndGoWhenTakenOff()
        ' SaveFile=1 is set for every cTmpProp row, here only RT1's; the pictures go into A2 and
        ' B2, two fields.
        Using s = New Session("update cTmpProp set SaveFile=1", PhotoField, "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(8,1,'Photo2',4,1,2,2,2,2)").LogIn()
            Dim kk = s.NewCase()
            s.AddIn.AddPicture(Picture(s), 1, 2, 1)
            s.AddIn.AddPicture(Picture(s), 1, 2, 2)
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_59"))
            ' Menu_59 shows the saved pictures; the count stays 2, so shapes already placed are
            ' not added twice.
            Assert.Equal(2, CType(s.App.ActiveSheet, Excel.Worksheet).Shapes.Count)
            s.App.ActiveWorkbook.Close()
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            Dim shapes = CType(s.App.ActiveSheet, Excel.Worksheet).Shapes
            Assert.Equal(2, shapes.Count)
            ' Item 2 goes before item 1, because deleting item 1 first would leave the second
            ' shape at index 1; the save then removes every case_pic record.
            shapes.Item(2).Delete() : shapes.Item(1).Delete()
            Assert.True(s.AddIn.SaveCase(False, False, False))
            Assert.Null(s.Store("select name from case_pic"))
        End Using
    End Sub

    <Fact>
    Public Sub ACaseWhoseTemplateKeepsNoWorkbookShowsItsPictureOnceWhenReopened()
        ' Without SaveFile on the template, the one picture is placed once when the case is
        ' reopened.
        Using s = New Session(PhotoField).LogIn()
            Dim kk = s.NewCase()
            s.AddIn.AddPicture(Picture(s), 1, 2, 1)
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            Assert.Equal(1, CType(s.App.ActiveSheet, Excel.Worksheet).Shapes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ALinkToAFilePathIsSavedAndShowsAloneInItsCellWhenTheCaseIsReopened()
        ' Note, BaseType 5, sits in A2; SaveFile is on.
        Using s = New Session("update cTmpProp set SaveFile=1", "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(7,1,'Note',5,1,2,1,2,1)").LogIn()
            Dim kk = s.NewCase()
            Dim file = Path.Combine(s.Dir, "note.txt")
            s.Type("A1", 3)
            s.AddIn.AddLink(file, 1, 2, 1)
            ' SaveCase is called with True as its second argument here, unlike the other saves.
            Assert.True(s.AddIn.SaveCase(False, True, False))
            s.App.ActiveWorkbook.Close()
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            ' Reopened, A2 shows only the file's name and Qty keeps 3.
            Assert.Equal({"3", "note.txt"}, {s.Cell("A1"), s.Cell("A2")})
        End Using
    End Sub

    <Fact>
    Public Sub ATemporarilySavedCaseComesBackWhenReopened()
        Using s = New Session().LogIn()
            Dim kk = s.NewCase()
            s.Type("A1", 5)
            ' Menu_51 saves temporarily; Qty 5 is back after close and reopen.
            s.AddIn.Button_Click(New Microsoft.Office.Core.RibbonControl("Menu_51"))
            s.App.ActiveWorkbook.Close()
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            Assert.Equal("5", s.Cell("A1"))
        End Using
    End Sub

    <Fact>
    Public Sub LogoutLeavesNoRuleButtonAndExcelsOwnStatusBar()
        ' R1 without a link to Qty still gives the sheet a rule button.
        Using s = New Session("insert into cRule(RuleId,RuleName,RuleKind,RtId) values(1,'R1','qry','RT1')").LogIn()
            s.NewCase()
            Assert.True(s.AddIn.getShtRultCutVisible(Nothing))
            ' Menu_2 hides it, and Excel's StatusBar reads False again, Excel's value while its
            ' own status text shows; Equal(Of Object) compares it as the Object StatusBar returns.
            s.AddIn.Button_Click(New RibbonControl("Menu_2"))
            Assert.False(s.AddIn.getShtRultCutVisible(Nothing))
            Assert.Equal(Of Object)(False, s.App.StatusBar)
        End Using
    End Sub

    <Fact>
    Public Sub TheLoginProgramsLogoutLeavesExcelWaitingForTheNextLogin()
        Using s = New Session().LogIn()
            s.NewCase()
            ' Logging out from the login program's side shows Menu_1 again, forgets the user and
            ' leaves no case book active.
            Assert.True(s.Operator.logout())
            Assert.True(s.AddIn.getVisible(New RibbonControl("Menu_1")))
            Assert.False(s.AddIn.checkUserLogin("localhost", 8080, "es", "alice"))
            Assert.True(s.AddIn.IsNotCaseBook())
        End Using
    End Sub

    <Fact>
    Public Sub ATotalBelowATableTakesTheRowsInsertedAfterItsLast()
        Using s = New Session().LogIn()
            s.NewCase()
            ' A total below the table, on row 5, sums its two rows.
            CType(s.App.ActiveSheet, Excel.Worksheet).Range("B5").Formula = "=SUM(B3:B4)"
            s.Type("B3", 1) : s.Type("B4", 2)
            ' One row inserted after row 4 moves the total to B6 and widens its range to B3:B5, so
            ' 1 + 2 + 4 gives 7.
            s.AddIn.InsertRow(1, 4, 1)
            s.Type("B5", 4)
            Assert.Equal("7", s.Cell("B6"))
        End Using
    End Sub

    <Fact>
    Public Sub ALoggedInSessionRefreshesTheRibbonWhenABookIsActivated()
        Using s = New Session()
            Dim ribbon As New RibbonUI
            s.AddIn.rxIRibbonUI_OnLoad(ribbon)
            s.LogIn()
            Assert.Contains("*", ribbon.Invalidated)
        End Using
    End Sub

    <Fact>
    Public Sub AHiddenExcelWithKutoolsGetsABookForTheAutoLoginThatTheLoginCloses()
        Dim setting = Path.Combine(Path.GetDirectoryName(GetType(Connect).Assembly.Location), EsXlUI.SettingXmlHelper.FileName)
        ' AutoLogin is written to the settings file beside the add-in and deleted in Finally, so
        ' later tests start without it.
        IO.File.WriteAllText(setting, "<Setting><AutoLogin>1</AutoLogin></Setting>")
        Try
            Using s = New Session()
                ' Excel hidden and another add-in registered; after start-up completes, one book
                ' is open until the login closes it.
                s.App.Visible = False
                s.App.COMAddIns.Register("KTE.Connect", "Kutools for Excel").Connect = True
                s.AddIn.OnStartupComplete(New Object() {})
                Assert.Equal(1, s.App.Workbooks.Count)
                s.LogIn()
                Assert.Equal(0, s.App.Workbooks.Count)
            End Using
        Finally
            IO.File.Delete(setting)
        End Try
    End Sub

    <Fact>
    Public Sub EachFieldOfATableByColumnReadsItsOwnRow()
        ' Months is style 3, extending rightward over rows 8 and 9; Month is row 8 and Sum row 9,
        ' both over columns 1 to 2.
        Using s = New Session("insert into ESRtTable(Id,RtId,Name,Style,SheetId,Rf,Cf,Rt,Ct,ExtRightward) values(3,'RT1','Months',3,1,8,1,9,2,1)",
                              "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(8,3,'Month',1,1,8,1,8,2),(9,3,'Sum',2,1,9,1,9,2)").LogIn()
            Dim kk = s.NewCase()
            ' Each column makes a record: A8 Jan with A9 10, B8 Mar with B9 30.
            s.Type("A8", "Jan") : s.Type("B8", "Mar") : s.Type("A9", 10) : s.Type("B9", 30)
            Assert.True(s.AddIn.SaveCase(False, False, False))
            ' So the record whose F8 is Mar has F9 30.
            Assert.Equal(30.0, CDbl(s.Store("select F9 from T3 where F8='Mar' and kk='" & kk & "'")))
        End Using
    End Sub

    <Fact>
    Public Sub IsNotCaseBookAnswersForTheActiveBook()
        Using s = New Session()
            Assert.True(s.AddIn.IsNotCaseBook())
            s.LogIn().NewCase()
            Assert.False(s.AddIn.IsNotCaseBook())
            ' Closing the case asks whether to save; answered No, no case book is left and
            ' IsNotCaseBook is True again.
            DialogAnswer.Run(Sub() s.App.ActiveWorkbook.Close(), Sub(f) f.DialogResult = System.Windows.Forms.DialogResult.No)
            Assert.True(s.AddIn.IsNotCaseBook())
        End Using
    End Sub

    ''' <summary>
    ''' Field 7, a picture field (BaseType 4) at row 2, column 1, which is A2.
    ''' </summary>
    Private Const PhotoField As String = "insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(7,1,'Photo',4,1,2,1,2,1)"

    Private Shared Function Picture(ByVal s As Session) As String
        ' The same 4-by-4 PNG path in the session folder, overwritten on each call.
        Dim file = Path.Combine(s.Dir, "p.png")
        Using bmp As New System.Drawing.Bitmap(4, 4)
            bmp.Save(file)
        End Using
        Return file
    End Function

    <Fact>
    Public Sub ACaseThatAnotherEditorIsSavingIsLockedUntilThatSaveEnds()
        ' The relay starts before the Session, so the setting row points at a listening server
        ' when the login reads it.
        Using relay As New ShareDocRelay, s = New Session(ShareDocRelay.Setting).LogIn()
            Dim other As New ESShareDocWsClient
            ' A second client, session S2, opens the new case; its updates callback does nothing.
            Assert.True(other.OnCaseOpen(ShareDocRelay.Address, s.NewCase(), "S2", "", Sub(k, id, updates) Return))
            ' It asks to save first, so the relay makes it the case's saver and answers any other
            ' client's save begin with locked.
            Assert.True(other.OnCaseSaveBegin())
            Dim seen As Boolean
            ' Polls the lock every 100 ms, at most 100 times, about ten seconds, then cancels the
            ' other save, which the relay answers by clearing its saver.
            Dim watch As New Threading.Thread(Sub()
                                                  For i = 1 To 100
                                                      seen = s.AddIn.GetLockState()
                                                      If seen Then Exit For
                                                      Threading.Thread.Sleep(100)
                                                  Next
                                                  other.OnCaseSaveCancel()
                                              End Sub)
            watch.Start()
            ' SaveCase is expected to wait out the lock until that cancel; seen shows the lock was
            ' reported meanwhile, and afterwards it is gone.
            Assert.True(s.AddIn.SaveCase(False, False, False))
            Assert.True(seen)
            Assert.False(s.AddIn.GetLockState())
        End Using
    End Sub

    <Fact>
    Public Sub ARulesFillReachesTheCasesOtherEditorsWithTheSave()
        Using relay As New ShareDocRelay, s = New Session(ShareDocRelay.Setting, TwiceRule, OnQty).LogIn()
            ' stack gets the updates string, and received is set when it arrives.
            Dim stack As String = Nothing, received As New Threading.ManualResetEvent(False)
            ' The relay forwards the session's save end to this client, which hands its update
            ' stack to the callback.
            Assert.True(New ESShareDocWsClient().OnCaseOpen(ShareDocRelay.Address, s.NewCase(), "S2", "", Sub(k, id, updates)
                                                                                                          stack = updates
                                                                                                          received.Set()
                                                                                                      End Sub))
            s.Type("A1", 5)
            Assert.True(s.AddIn.SaveCase(False, False, False))
            Assert.True(received.WaitOne(10000))
            ' The stack is a JSON list of CellItem; the item for field 2, Total, carries R1's fill
            ' of 10 from Qty 5, not only the typed Qty.
            Dim total = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of CaseBook.CellItem))(stack).Single(Function(u) u.FieldId = 2)
            Assert.Equal(10.0, CDbl(total.Val(0, 0)))
        End Using
    End Sub

    <Fact>
    Public Sub ATypedValueDrawsTheBarcodeOfItsFieldWhichReadsBackWhenTheCaseIsReopened()
        ' Code is field 3 at B6, a 2D barcode bound to Qty then Remark, joined by |.
        Using s = New Session("insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct,StdType,StdId,Is2dBarcode) values(3,1,'Code',4,1,6,2,6,2,11,1,1)",
                              "insert into ESStd2dBarCode(Id,Name,CodeType,SplitChars) values(1,'Code',1,'|')",
                              "insert into ESRtFldStd(RtfId,StdId,UseTypeOf2dBarcode) values(3,1,2)",
                              "insert into ESRtFldStdBind(RtfId,BindRtfId,no) values(3,1,1),(3,6,2)").LogIn()
            Dim kk = s.NewCase()
            Dim sheet = CType(s.App.ActiveSheet, Excel.Worksheet)
            sheet.Range("B6").RowHeight = 80
            sheet.Range("B6").ColumnWidth = 16
            Dim shown As String = Nothing
            ' Typing Qty draws the barcode with no form opening, and B6 then holds the shape's
            ' name.
            DialogAnswer.Run(Sub() s.Type("A1", 7), Sub(f) shown = f.Text)
            Assert.Null(shown)
            Assert.Equal(sheet.Shapes.Cast(Of Excel.Shape).Single().Name, s.Cell("B6"))
            ' the saved case, reopened, shows its barcode once at its field
            Assert.True(s.AddIn.SaveCase(False, False, False))
            s.App.ActiveWorkbook.Close()
            s.Operator.OpenCase(kk, False, False, Nothing, -1)
            sheet = CType(s.App.ActiveSheet, Excel.Worksheet)
            Dim pic = sheet.Shapes.Cast(Of Excel.Shape).Single()
            Assert.Equal("$B$6", pic.TopLeftCell.Address)
            Dim file = Path.Combine(s.Dir, "code.png")
            IO.File.WriteAllBytes(file, pic.PictureData)
            ' Decoded, the picture reads Qty 7, then |, then the empty Remark: "7|".
            Assert.Equal("7|", New BarcodeHelper().DecodeFile(file))
        End Using
    End Sub

    <Fact>
    Public Sub AnAttachmentFieldsCheckRuleGivesItTheStoredNameOfItsFile()
        Using s = New Session("insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(3,1,'Doc',5,1,6,2,6,2)").LogIn()
            Dim kk = s.NewCase()
            ' The case's local database lies in the session's folder S1 under the work folder; the
            ' link row gives field 3 at B6 the stored name F77.pdf with display Report.
            Using db = DBHelper.CreateDba2Local(Path.Combine(s.Dir, "S1", "case.db"))
                db.ExecSql("insert into case_link(kk,state,rtfId,sh,r,c,name,display) values(?,1,3,1,6,2,'F77.pdf','Report')", CLDBCommon.SqliteAccessor.Params(kk))
            End Using
            s.Type("B6", "Report")
            Assert.True(s.AddIn.SaveCase(False, False, False))
            ' With Report typed, the field saves F77.pdf in T1.F3.
            Assert.Equal("F77.pdf", s.Store("select F3 from T1 where kk='" & kk & "'"))
        End Using
    End Sub

    <Fact>
    Public Sub AddLinkPutsTheFileIntoTheAttachmentField()
        Using s = New Session("insert into ESRtField(Id,RttId,Name,BaseType,SheetId,Rf,Cf,Rt,Ct) values(3,1,'Doc',5,1,6,2,6,2)").LogIn()
            s.NewCase()
            Dim file = Path.Combine(s.Dir, "a.pdf")
            IO.File.WriteAllText(file, "pdf")
            s.AddIn.AddLink(file, 1, 6, 2)
            ' The cell shows the file's name and carries one hyperlink.
            Assert.Equal({"a.pdf", "1"}, {s.Cell("B6"), CStr(s.App.Range("B6").Hyperlinks.Count)})
        End Using
    End Sub

    ''' <summary>The login program (stubs/ES2012) hands its session to the add-in, as at the user's login.</summary>
    Private Shared Sub LogInThroughES2012(ByVal s As Session)
        ' The same session text as LogIn uses, but written to a file and handed over through
        ' connectBase.
        Dim file = Path.Combine(s.Dir, "login.json")
        IO.File.WriteAllText(file, New LoginProgram(s.Dir).InitParams)
        Assert.True(s.AddIn.outerLogin(New connectBase(file)))
    End Sub

    <Fact>
    Public Sub PopTreeFillsTheCellWithTheItemPickedFromTheStandardTree()
        ' the remark takes no typed value (a tree select): the picked one stays
        Using s = New Session("insert into ESStdTree(Id,Name) values(1,'Regions')", "insert into ESStdTreeItem(TreeId,Id,Name) values(1,1,'North'),(1,2,'South')",
                              "update ESRtField set StdType=3 where Id=6")
            LogInThroughES2012(s)
            s.NewCase()
            s.App.Range("A6").Select()
            ' The picker's single ListBox is set to index 1, South, and OK is chosen.
            DialogAnswer.Run(Sub() s.AddIn.PopTree("Regions"), Sub(f)
                                                                    f.Controls.OfType(Of System.Windows.Forms.ListBox)().Single().SelectedIndex = 1
                                                                    f.DialogResult = System.Windows.Forms.DialogResult.OK
                                                                End Sub)
            Assert.Equal("South", s.Cell("A6"))
        End Using
    End Sub

    <Fact>
    Public Sub ReturnWiSubmitsTheWorkItemTheStoreHoldsForTheCaseOnce()
        Using s = New Session("insert into es_case(kk,rtId,userId,wiId) values('RC9','RT1',1,'W1')")
            LogInThroughES2012(s)
            ' dealWi names the case and work item that ReturnWi then submits; a second ReturnWi
            ' fails naming W1.
            s.AddIn.dealWi("RC9", "W1")
            Dim errMsg As String = ""
            Assert.True(s.AddIn.ReturnWi(errMsg), errMsg)
            Assert.False(s.AddIn.ReturnWi(errMsg))
            Assert.Contains("W1", errMsg)
        End Using
    End Sub

    <Fact>
    Public Sub OpenWiOpensTheWorkItemsCaseToSendBackOrRedo()
        Using s = New Session("insert into es_case(kk,rtId,userId,wiId) values('RC9','RT1',1,'W1')").LogIn()
            ' Opened as a work item with True, RC9 becomes active and Menu_52 and Menu_64 show.
            s.Operator.OpenWi("RC9", "W1", True)
            Assert.Equal("RC9", s.CaseKey())
            Assert.Equal({True, True}, {s.AddIn.getVisible(New RibbonControl("Menu_52")), s.AddIn.getVisible(New RibbonControl("Menu_64"))})
        End Using
    End Sub

    <Fact>
    Public Sub AWordReportTheStoreDefinesIsMadeWithItsParameters()
        Using s = New Session("insert into ESTmpWord(Id,Name) values(4,'Letter')"), said As New StringWriter
            LogInThroughES2012(s)
            s.NewCase()
            Dim out = Console.Out
            Console.SetOut(said)
            ' A parameter is added before the report; NewWordReport finds Letter in ESTmpWord and
            ' fails for Invoice, which the store lacks.
            s.AddIn.AddWordParam("to", "Acme")
            Assert.True(s.AddIn.NewWordReport("Letter"))
            Assert.False(s.AddIn.NewWordReport("Invoice"))
            Console.SetOut(out)
            Assert.Contains("Letter with to = Acme", said.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TheLoginProgramExportsABookReadsItBackInBatchesAndImportsItsCases()
        Using s = New Session().LogIn()
            Dim file = Path.Combine(s.Dir, "orders.xlsx")
            ' Made with lower bounds 1, the shape of Excel's range values; row 1 holds the
            ' headers.
            Dim rows = Array.CreateInstance(GetType(Object), {3, 3}, {1, 1})
            Dim cells() As Object = {"kk", "Item", "Qty", "RC1", "Pen", 3, "RC2", "Ink", 5}
            For i = 0 To 8
                ' i from 0 to 8 fills row i \ 3 + 1, column i Mod 3 + 1: i = 4 goes to (2, 2),
                ' Pen.
                rows.SetValue(cells(i), i \ 3 + 1, i Mod 3 + 1)
            Next
            s.Operator.ExportExl(file, New List(Of String) From {"Orders"}, New Object() {rows, Array.CreateInstance(GetType(String), {3}, {1}), Nothing})
            Dim toTheEnd As Boolean
            ' Reads 2 rows from row 1: row 2 holds RC1 and the sheet has more rows, so toTheEnd is
            ' False.
            Dim first As Object(,) = s.Operator.readXlsData(file, 1, 2, toTheEnd)
            Assert.Equal(New Object() {"RC1", False}, {first(2, 1), toTheEnd})
            ' From row 3, the last: Ink and 5, and toTheEnd is True.
            Dim rest As Object(,) = s.Operator.readXlsData(file, 3, 2, toTheEnd)
            Assert.Equal(New Object() {"Ink", 5.0, True}, {rest(1, 2), CDbl(rest(1, 3)), toTheEnd})
            Dim names As List(Of String) = Nothing, data As Object = Nothing
            s.Operator.ImportData(file, "", names, data)
            ' Import lists the sheet Orders and a sheet named ES; data(1) holds a table whose row
            ' 3 begins with RC2.
            Assert.Equal({"Orders", "ES"}, names)
            Assert.Equal("RC2", data(1)(3, 1))
        End Using
    End Sub

    ''' <summary>The text of a message box (Mono's message form keeps it in msgbox_text).</summary>
    Private Shared Function MessageText(ByVal f As System.Windows.Forms.Form) As String
        ' Reads Mono's private msgbox_text field by reflection, so it serves for Mono's message
        ' box form.
        Return CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
    End Function
End Class
