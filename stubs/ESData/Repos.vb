' Stands in for the repositories of the maker's data library (ESIntefaces): each reads its records from the
' store's table of the same entity name (Store.sql) through ESRepo.
Imports System.Xml

Namespace ESIntefaces
    Public Class ESDeptRepo
        Inherits ESRepo
        ''' <summary>By id (a number) or by name (a String).</summary>
        Public Function GetOne(ByVal key As Object, Optional ByVal p2 As Boolean = False) As ESDept
            Return One(Of ESDept)("ESDept", If(TypeOf key Is String, "Name=?", "Id=?"), key)
        End Function
        ''' <summary>The departments under parentId (-1: all) whose name contains filter; GetList(text) filters by name only.</summary>
        Public Function GetList(ByVal parentId As Object, Optional ByVal filter As String = "") As ESDepts
            If TypeOf parentId Is String Then Return GetList(-1, CStr(parentId))
            Return Fill(Of ESDepts)("ESDept", "(?=-1 or ParentId=?) and Name like ?", "Id", {parentId, parentId, "%" & filter & "%"})
        End Function
    End Class

    Public Class ESRoleRepo
        Inherits ESRepo
        Public Function GetOne(ByVal roleId As Integer, Optional ByVal p2 As Boolean = False) As ESRole
            Return One(Of ESRole)("ESRole", "Id=?", roleId)
        End Function
        ''' <summary>Roles whose name contains keyword, built-in ones only with showAll; GetList(text) filters by name only.</summary>
        Public Function GetList(ByVal showAll As Object, Optional ByVal keyword As String = "", Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False) As ESRoles
            If TypeOf showAll Is String Then Return GetList(True, CStr(showAll))
            Return Fill(Of ESRoles)("ESRole", "(?=1 or BuiltIn=0) and Name like ?", "Id", {If(CBool(showAll), 1, 0), "%" & keyword & "%"})
        End Function
    End Class

    Public Class ESRoleGroupRepo
        Inherits ESRepo
        Public Function GetList() As ESRoleGroups
            Return Fill(Of ESRoleGroups)("ESRoleGroup")
        End Function
    End Class
    Public Class ESRoleClassRepo
        Inherits ESRepo
        Public Function GetList() As ESRoleClasses
            Return Fill(Of ESRoleClasses)("ESRoleClass")
        End Function
    End Class

    Public Class ESUserRepo
        Inherits ESRepo
        Public Function GetOne(ByVal userId As Object, Optional ByVal p2 As Object = Nothing, Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False, Optional ByVal p5 As Boolean = False, Optional ByVal p6 As Boolean = False, Optional ByVal p7 As Object = Nothing) As ESUser
            Return One(Of ESUser)("ESUser", "Id=?", userId)
        End Function
        ''' <summary>The user's options (store table CESType_UserOption); the defaults when the user has none.</summary>
        Public Function GetOption(ByVal userId As Integer) As CESType_UserOption
            Dim found = Fill(Of ESList(Of CESType_UserOption))("CESType_UserOption", "UserId=?", "", {userId})
            If found IsNot Nothing AndAlso found.Count > 0 Then Return found(0)
            Return New CESType_UserOption With {.UserId = userId}
        End Function
        ''' <summary>The designers of the user's organisation.</summary>
        Public Function GetAllDesigner(ByVal userId As Object, ByVal deptId As Integer, ByVal orgId As Integer) As ESUsers
            Return Fill(Of ESUsers)("ESUser", "IsDesigner=1 and OrgId=?", "Id", {orgId})
        End Function
        ''' <summary>Users by name keyword, department, type, designer flag and organisation (0 or -1: any).</summary>
        Public Function GetList(ByVal keyword As String, ByVal deptId As Integer, ByVal userType As Integer, ByVal roleFilter As String, ByVal includeOuter As Boolean, ByVal nameFilter As String, ByVal onlyDesigners As Boolean, ByVal orgId As Integer, ByVal p9 As Boolean, ByVal withDept As Boolean) As ESUsers
            Return Fill(Of ESUsers)("ESUser", "Name like ? and Name like ? and (?=0 or DeptId=?) and (?=-1 or UserType=?) and (?=0 or IsDesigner=1) and (?=0 or OrgId=?)", "Id",
                {"%" & keyword & "%", "%" & nameFilter & "%", deptId, deptId, userType, userType, If(onlyDesigners, 1, 0), orgId, orgId})
        End Function
    End Class

    Public Class ESDataDomainRepo
        Inherits ESRepo
        Public Function GetAll(Optional ByVal name As String = "") As ESDataDomains
            Return Fill(Of ESDataDomains)("ESDataDomain", "Name like ?", "Id", {"%" & name & "%"})
        End Function
    End Class
    Public Class ESDBFieldRepo
        Inherits ESRepo
        Public Function GetAllSimple(ByVal tableId As Integer) As ESDBFields
            Return Fill(Of ESDBFields)("ESDBField", "ParentId=?", "Id", {tableId})
        End Function
    End Class

    ''' <summary>The server's own database tables (ESDBTable; Kind: q query, w write, m map).</summary>
    Public Class ESDBTableRepo
        Inherits ESRepo
        Private Function ForDesigner(ByVal kind As String, ByVal designerId As Integer) As ESDBTables
            Return Fill(Of ESDBTables)("ESDBTable", "Kind like ? and (DesignerId=0 or DesignerId=?)", "Name", {"%" & kind & "%", designerId})
        End Function
        Public Function GetAllForDesigner_Qry(ByVal designerId As Integer, Optional ByVal p2 As Boolean = False) As ESDBTables
            Return ForDesigner("q", designerId)
        End Function
        Public Function GetAllForDesigner_Write(ByVal designerId As Integer, Optional ByVal p2 As Boolean = False) As ESDBTables
            Return ForDesigner("w", designerId)
        End Function
        Public Function GetAllForDesigner_Map(ByVal designerId As Integer, Optional ByVal p2 As Boolean = False) As ESDBTables
            Return ForDesigner("m", designerId)
        End Function
        Public Function CheckDtExist(ByVal tableName As String) As Boolean
            Return Fill(Of ESDBTables)("ESDBTable", "Name=?", "", {tableName}).Count > 0
        End Function
        Public Function GetAll(ByVal filter As CESType_FilterTable, Optional ByVal flag As Boolean = False, Optional ByVal containOuter As Boolean = False) As ESDBTables
            Return Fill(Of ESDBTables)("ESDBTable", "Name like ?", "Name", {"%" & filter.Name & "%"})
        End Function
        ''' <summary>SQLite has no linked servers, so OPENQUERY is never available.</summary>
        Public Function CheckCanUseOpenquery(ByVal tables As ESDBTables) As Boolean
            Return False
        End Function
        ''' <summary>The tables named by the "name" attributes of the XML's elements.</summary>
        Public Function GetAllFromXml(ByVal xml As String, Optional ByVal p2 As String = "", Optional ByVal p3 As Boolean = False) As ESDBTables
            Try
                Dim doc As New XmlDocument
                doc.LoadXml(xml)
                Dim names = doc.SelectNodes("//*[@name]").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("name"))
                Return Fill(Of ESDBTables)("ESDBTable", InList("Name", String.Join(",", names)) & " and ?=?", "Name", {1, If(names.Any(), 1, 0)})
            Catch ex As Exception
                SetError(ex)
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>The standards (drop-down lists, form controls, lists, trees, fill standards, 2-D barcodes ...) of a class and designer (0: any).</summary>
    Public Class ESStdRepo
        Inherits ESRepo
        Protected Function ByClass(Of L As {IESList, New})(ByVal table As String, ByVal classId As Integer, ByVal designerId As Integer) As L
            Return Fill(Of L)(table, "(?=0 or ClassId=?) and (?=0 or DesignerId=?)", "Id", {classId, classId, designerId, designerId})
        End Function
        Protected Function ByFilter(Of L As {IESList, New})(ByVal table As String, ByVal f As CESType_FilterDropdown) As L
            Return Fill(Of L)(table, "(?=0 or ClassId=?) and (?=0 or DesignerId=?) and Name like ?", "Id", {f.ClassId, f.ClassId, f.DesignerId, f.DesignerId, "%" & f.Name & "%"})
        End Function
    End Class
    Public Class ESStdDropdownRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown, Optional ByVal p2 As Boolean = False) As ESStdDropdowns
            Return ByFilter(Of ESStdDropdowns)("ESStdDropdown", filter)
        End Function
    End Class
    Public Class ESStdFormControlRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown, Optional ByVal p2 As Boolean = False) As ESStdFormControls
            Return ByFilter(Of ESStdFormControls)("ESStdFormControl", filter)
        End Function
    End Class
    Public Class ESStdListRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown, Optional ByVal p2 As Boolean = False, Optional ByVal p3 As Boolean = False) As ESStdLists
            Return ByFilter(Of ESStdLists)("ESStdList", filter)
        End Function
    End Class
    Public Class ESWebApiRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterWebApi, Optional ByVal p2 As Boolean = False) As ESWebApis
            Return ByClass(Of ESWebApis)("ESWebApi", filter.ClassId, filter.DesignerId)
        End Function
    End Class
    Public Class ESStdTreeRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown, Optional ByVal loadAll As Boolean = False, Optional ByVal p3 As Boolean = False) As ESStdTrees
            Return ByFilter(Of ESStdTrees)("ESStdTree", filter)
        End Function
        ''' <summary>By id (a number) or by name (a String).</summary>
        Public Function GetOne(ByVal key As Object) As ESStdTree
            Return One(Of ESStdTree)("ESStdTree", If(TypeOf key Is String, "Name=?", "Id=?"), key)
        End Function
    End Class
    Public Class ESFillStdRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown) As ESFillStds
            Return ByFilter(Of ESFillStds)("ESFillStd", filter)
        End Function
    End Class
    Public Class ESStd2dBarCodeRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal filter As CESType_FilterDropdown) As ESStd2dBarCodes
            Return ByFilter(Of ESStd2dBarCodes)("ESStd2dBarCode", filter)
        End Function
        Public Function GetOne(ByVal stdId As Object) As ESStd2dBarCode
            Return One(Of ESStd2dBarCode)("ESStd2dBarCode", "Id=?", stdId)
        End Function
    End Class
    ''' <summary>Standard classes of a standard type (a number) or with a code (a String).</summary>
    Public Class ESStdClassRepo
        Inherits ESStdRepo
        Public Function GetAll(ByVal typeOrCode As Object) As ESStdClass
            If TypeOf typeOrCode Is String Then Return Fill(Of ESStdClass)("ESStdClass", "(?='' or Name=?)", "Id", {typeOrCode, typeOrCode})
            Return Fill(Of ESStdClass)("ESStdClass", "(?=0 or ParentId=?)", "Id", {CInt(typeOrCode), CInt(typeOrCode)})
        End Function
    End Class
    Public Class ESTmpWordRepo
        Inherits ESRepo
        Public Function GetAll() As ESTmpWords
            Return Fill(Of ESTmpWords)("ESTmpWord")
        End Function
    End Class
    Public Class ESTmpClassRepo
        Inherits ESRepo
        ''' <summary>The template classes under parentId (0: top level).</summary>
        Public Function GetAll(ByVal parentId As Integer) As ESTmpClasss
            Return Fill(Of ESTmpClasss)("ESTmpClass", "ParentId=?", "Id", {parentId})
        End Function
        ''' <summary>Every template class, parents first.</summary>
        Public Function GetTree(ByVal userId As Object, Optional ByVal p2 As Boolean = False) As ESTmpClasss
            Return Fill(Of ESTmpClasss)("ESTmpClass", "", "ParentId, Id")
        End Function
    End Class
    Public Class cMenuRepo
        Inherits ESRepo
        Public Function GetAllOfDesigner(ByVal designerId As Integer, Optional ByVal p2 As Boolean = False, Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False) As cMenus
            Return Fill(Of cMenus)("cMenu", "DesignerId=0 or DesignerId=?", "Id", {designerId})
        End Function
    End Class
    ''' <summary>Business objects (cBO: ParentId is the template class, Kind the object type).</summary>
    Public Class cBORepo
        Inherits ESRepo
        Public Function GetAll(ByVal filter As CESType_FilterObj) As cBOs
            Return Fill(Of cBOs)("cBO", "(?=0 or ParentId=?) and " & InList("Kind", filter.ObjTypes), "Id", {filter.rtClassId, filter.rtClassId})
        End Function
        Public Function GetAllForDesigner(ByVal filter As CESType_FilterObj) As cBOs
            Return Fill(Of cBOs)("cBO", "(?=0 or ParentId=?) and (DesignerId=0 or DesignerId=?) and " & InList("Kind", filter.ObjTypes), "Id", {filter.rtClassId, filter.rtClassId, filter.UserId})
        End Function
    End Class
    Public Class cESBannerRepo
        Inherits ESRepo
        Public Function GetAll(ByVal bannerType As Integer, Optional ByVal classId As Integer = 0) As cESBanners
            Return Fill(Of cESBanners)("cESBanner", "Kind=? and (?=0 or ClassId=?)", "Id", {CStr(bannerType), classId, classId})
        End Function
    End Class
    Public Class cRuleCadWriterRepo
        Inherits ESRepo
        Public Function GetAll(ByVal docType As CESEnum_CaxDocType) As cRuleCadWriters
            Return Fill(Of cRuleCadWriters)("cRuleCadWriter", "Kind=?", "Id", {CStr(CInt(docType))})
        End Function
    End Class
    Public Class ESDataSourceRepo
        Inherits ESRepo
        Public Function GetAll() As cESDataSources
            Return Fill(Of cESDataSources)("ESDataSource")
        End Function
    End Class
    Public Class ESViewClassRepo
        Inherits ESRepo
        Public Function GetAll() As ESViewClass
            Return Fill(Of ESViewClass)("ESViewClass")
        End Function
    End Class
    Public Class ESWebApiClassRepo
        Inherits ESRepo
        Public Function GetAll() As ESWebApiClass
            Return Fill(Of ESWebApiClass)("ESWebApiClass")
        End Function
    End Class

    ''' <summary>The global security settings: the ACL rule and the login rule (one row each).</summary>
    Public Class ESGlobalSafeRepo
        Inherits ESRepo
        Public Function GetAclRule() As CESType_AclRule
            Return One(Of CESType_AclRule)("CESType_AclRule", "1=1")
        End Function
        Public Function GetLoginRule() As CESType_LoginRule
            Return One(Of CESType_LoginRule)("CESType_LoginRule", "1=1")
        End Function
    End Class

    ''' <summary>
    ''' Rules of every kind sit in the store's cRule table; a rule kind's repository reads the rows of its
    ''' RuleKind (qry, insDT, upd, delDetail, insDetail, newCase, delCase, newWord, webApiWriter, webApiReader,
    ''' procedure).
    ''' </summary>
    Public Class cRuleRepo
        Inherits ESRepo
        Protected Overridable ReadOnly Property Kind As String
            Get
                Return ""
            End Get
        End Property
        Protected Function Rules(Of L As {IESList, New})(ByVal filter As CESType_FilterRule) As L
            Dim w = InList("RuleId", filter.Ids) & " and " & InList("RtId", filter.rtIds) & " and " & InList("RuleName", filter.Names) &
                " and (?='' or RuleKind=?) and (?='' or ','||?||',' like '%,'||RuleType||',%') and (?<0 or SuperRuleType=?) and Op like ? and (?=1 or Disabled=0)" &
                " and (?=0 or RuleId in (select ruleId from ES_WftRules where tid=?))"
            Return Fill(Of L)("cRule", w, "AppOrder, RuleId", {Kind, Kind, filter.RuleType, filter.RuleType, filter.SuperRuleType, filter.SuperRuleType,
                "%" & filter.Op & "%", If(filter.ContainDisabled, 1, 0), filter.wftId, filter.wftId})
        End Function
        Protected Function Rules(Of L As {IESList, New})(ByVal ids As Object, ByVal containDisabled As Boolean) As L
            If TypeOf ids Is CESType_FilterRule Then Return Rules(Of L)(CType(ids, CESType_FilterRule))
            Return Rules(Of L)(New CESType_FilterRule With {.Ids = CStr(ids), .ContainDisabled = containDisabled})
        End Function
    End Class
    Public Class cRuleBaseRepo
        Inherits cRuleRepo
        Public Function GetAll(ByVal filter As CESType_FilterRule) As cRules
            Return Rules(Of cRules)(filter)
        End Function
    End Class
    Public Class cRuleQryRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "qry"
            End Get
        End Property
        Public Function GetAll(ByVal filter As CESType_FilterRule) As cRuleQrys
            Return Rules(Of cRuleQrys)(filter)
        End Function
        ''' <summary>
        ''' Makes each attachment field (BaseType Attachment) of the tables, whose stored value the sheet does not
        ''' give, a check rule of its template, once (named "T(id).F(id)"): a query rule that, when the field
        ''' changes (Op updAstPar, DinReturnValByCheck; ES_RuleRel_Rtfs and its StartCondSpec name the field), writes
        ''' into each record's field the stored name of the case's attachment (case_link) at the record's cell
        ''' (by its place in the template). With printSeq the rule belongs to that workflow step (ES_WftRules).
        ''' Cross tables' fields are left as they are.
        ''' </summary>
        Public Sub ConvertAttchFldToRule(ByVal tables As ESRtTables, ByVal printSeq As Integer, ByVal p3 As Boolean, ByVal dbmsType As Object)
            Try
                Reset()
                For Each t As ESRtTable In tables
                    For Each f As ESRtField In t.Fields
                        If f.BaseType <> CESEnum_BaseType.Attachment OrElse t.Style = 4 Then Continue For
                        Dim tab = "T" & t.Id, name = "T" & t.Id & ".F" & f.Id
                        Dim stored = "(select l.name from case_link l where l.kk=" & tab & ".kk and l.rtfId=" & f.Id &
                            If(t.Style = 2, " and l.r-" & f.Rf & "+1=" & tab & ".rn", If(t.Style = 3, " and l.c-" & f.Cf & "+1=" & tab & ".rn", "")) & " order by l.r, l.c limit 1) as F" & f.Id
                        Dim cols = If(t.Style = 1, stored, String.Join(",", t.Fields.ToArray().Select(Function(g) If(g Is f, stored, tab & ".F" & g.Id & " as F" & g.Id))))
                        Dba.ExecSql("insert into cRule(RuleName,RuleKind,RtId,RuleType,SuperRuleType,Op,Spec,StartCondSpec,DestTabLocalName,OrientPartn) select ?,'qry',?,?,1,?,?,?,?,? where not exists(select 1 from cRule where RuleKind='qry' and RtId=? and RuleName=?)",
                            SqliteAccessor.Params(name, t.RtId, CInt(CESEnum_RuleType.evalueExp), CInt(CESEnum_EvalEvent.updAstPar) & "," & CInt(CESEnum_EvalEvent.DinReturnValByCheck),
                                                  "select " & cols & " from " & tab & " where " & tab & ".kk=@kk order by " & tab & ".rn",
                                                  "select l.name as F" & f.Id & " from case_link l where l.kk=@kk and l.rtfId=" & f.Id, tab, "F" & f.Id, t.RtId, name))
                        Dim ruleId = Dba.ExecQuery("select RuleId from cRule where RuleKind='qry' and RtId=? and RuleName=?", SqliteAccessor.Params(t.RtId, name)).fields(0)
                        Dba.ExecSql("insert into ES_RuleRel_Rtfs(ruleId,rtfId) select ?,? where not exists(select 1 from ES_RuleRel_Rtfs where ruleId=? and rtfId=?)", SqliteAccessor.Params(ruleId, f.Id, ruleId, f.Id))
                        If printSeq > 0 Then Dba.ExecSql("insert into ES_WftRules(tid,ruleId) select ?,? where not exists(select 1 from ES_WftRules where tid=? and ruleId=?)", SqliteAccessor.Params(printSeq, ruleId, printSeq, ruleId))
                    Next
                Next
            Catch ex As Exception
                SetError(ex)
            End Try
        End Sub
    End Class
    Public Class cRuleInsDTRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "insDT"
            End Get
        End Property
        Public Function GetList(ByVal filter As Object, Optional ByVal containDisabled As Boolean = False) As cRuleInsDTs
            Return Rules(Of cRuleInsDTs)(filter, containDisabled)
        End Function
    End Class
    Public Class cRuleProceduresRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "procedure"
            End Get
        End Property
        Public Function GetList(ByVal filter As Object, Optional ByVal containDisabled As Boolean = False) As cRuleProcedures
            Return Rules(Of cRuleProcedures)(filter, containDisabled)
        End Function
    End Class
    Public Class cRuleUpdRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "upd"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleUpds
            Return Rules(Of cRuleUpds)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleDelDetailRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "delDetail"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleDelDetails
            Return Rules(Of cRuleDelDetails)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleInsDetailRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "insDetail"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleInsDetails
            Return Rules(Of cRuleInsDetails)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleNewCaseRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "newCase"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleNewCases
            Return Rules(Of cRuleNewCases)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleDelCaseRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "delCase"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleDelCases
            Return Rules(Of cRuleDelCases)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleNewWordRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "newWord"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleNewWords
            Return Rules(Of cRuleNewWords)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleWebApiWriterRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "webApiWriter"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleWebApiWriters
            Return Rules(Of cRuleWebApiWriters)(ids, containDisabled)
        End Function
    End Class
    Public Class cRuleWebApiReaderRepo
        Inherits cRuleRepo
        Protected Overrides ReadOnly Property Kind As String
            Get
                Return "webApiReader"
            End Get
        End Property
        Public Function GetList(ByVal ids As String, Optional ByVal containDisabled As Boolean = False) As cRuleWebApiReaders
            Return Rules(Of cRuleWebApiReaders)(ids, containDisabled)
        End Function
    End Class
End Namespace
