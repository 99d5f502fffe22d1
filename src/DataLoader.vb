' Wraps repository classes so that UI code can fetch departments, roles, users, tables, standard
' controls, rule sets, templates, menus and business objects in one call. Nearly every function
' builds a new repository, connects it with the shared SharedState.ConnectionState, calls one
' repository method and turns a failed lookup into an exception carrying repo.ErrDescription.
' Failure is detected in one of three ways: a Nothing result, a nonzero ErrNumber, or a non-empty
' ErrDescription. No repository outlives its call. A few helpers parse filter-condition XML into
' typed items, and one resolves the current user's read/write scope from the access-control rule.
Imports System.IO

Friend Module DataLoader
    Public Sub LogUiMessage(ByVal message As String)
        ' BaseDirectory is joined to the file name with no separator in between, so this relies on
        ' BaseDirectory already ending in one. AppendAllText creates the file if it is missing and
        ' adds a CRLF after each message.
        Dim logPath = AppDomain.CurrentDomain.BaseDirectory & "uilog.txt"
        IO.File.AppendAllText(logPath, message & vbCrLf)
    End Sub
    ''' <summary>
    ''' Returns the department Id and passes back, through the two ByRef arguments, the stored name
    ''' and whether the department is outer. A lookup by name can therefore yield a name spelled as
    ''' stored, which may differ from the one passed in.
    ''' </summary>
    Public Function GetDeptIdByName(deptName As String, Optional ByRef resolvedName$ = "", Optional ByRef isOuter As Boolean = False) As Integer
        Dim dept As ESDept
        Dim repo As New ESDeptRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        dept = repo.GetOne(deptName, False)
        ' On failure the ByRef outputs are reset to "" and False before the throw, so a caller
        ' that catches the exception sees cleared values rather than whatever it passed in.
        If dept Is Nothing Then
            GetDeptIdByName = Nothing
            resolvedName = ""
            isOuter = False
            Throw New System.Exception(repo.ErrDescription)
        End If
        GetDeptIdByName = dept.Id
        resolvedName = dept.Name
        isOuter = dept.IsOuter
    End Function
    ''' <summary>
    ''' Reverse of GetDeptIdByName. The repository's GetOne is called with an Integer here, so
    ''' overload resolution picks the lookup by Id rather than by name.
    ''' </summary>
    Public Function GetDeptName(deptId%) As String
        Dim dept As ESDept
        Dim repo As New ESDeptRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        dept = repo.GetOne(deptId, False)
        If dept Is Nothing Then
            GetDeptName = ""
            Throw New System.Exception(repo.ErrDescription)
        End If
        GetDeptName = dept.Name
    End Function
    ''' <summary>
    ''' The default parentId of -1 is passed straight to GetList along with the filter. A Nothing
    ''' list means failure; an empty list is returned as is.
    ''' </summary>
    Public Function GetDeptList(Optional ByVal filter$ = "", Optional parentId As Integer = -1) _
    As ESDepts
        Dim repo As New ESDeptRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDeptList = repo.GetList(parentId, filter)
        If GetDeptList Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Uses the single-argument GetList overload, so no parent Id is passed at all.
    ''' </summary>
    Public Function GetDeptListByFilter(filter As String) As ESDepts
        GetDeptListByFilter = Nothing
        Dim repo As New ESDeptRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDeptListByFilter = repo.GetList(filter)
        If GetDeptListByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' The fourth argument to GetList is always True, so callers can never change it.
    ''' </summary>
    Public Function GetRoleList(Optional showAll As Boolean = False, Optional keyword$ = "", Optional ByVal extraFlag As Boolean = False) As ESRoles
        Dim repo As New ESRoleRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRoleList = repo.GetList(showAll, keyword, extraFlag, True)
        If GetRoleList Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRoleListByFilter(filter$) As ESRoles
        GetRoleListByFilter = Nothing
        Dim repo As New ESRoleRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRoleListByFilter = repo.GetList(filter)
        If GetRoleListByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRole(roleId As Integer) As ESRole
        Dim repo As New ESRoleRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRole = repo.GetOne(roleId, False)
        If GetRole Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Unlike most lookups here this never throws for a missing role. A role that does not exist
    ''' and a failed lookup both return False, so the two cases look the same to the caller.
    ''' </summary>
    Public Function IsRoleBuiltIn(roleId As Integer) As Boolean
        Dim repo As New ESRoleRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        Dim role As ESRole = repo.GetOne(roleId, False)
        If role Is Nothing Then Return False
        Return role.BuiltIn
    End Function
    Public Function GetRoleGroups() As ESRoleGroups
        Dim repo As New ESRoleGroupRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRoleGroups = New ESRoleGroups
        GetRoleGroups = repo.GetList()
        If GetRoleGroups Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRoleClasses() As ESRoleClasses
        Dim repo As New ESRoleClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRoleClasses = New ESRoleClasses
        GetRoleClasses = repo.GetList()
        If GetRoleClasses Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' The designer list is scoped by the current user's Id, DeptId and OrgId from
    ''' SharedState.User, so SharedState.User must be set before this is called.
    ''' </summary>
    Public Function GetDesignerUsers() As ESUsers
        GetDesignerUsers = Nothing
        Dim repo As New ESUserRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDesignerUsers = New ESUsers
        GetDesignerUsers = repo.GetAllDesigner(SharedState.User.Id, SharedState.User.DeptId, SharedState.User.OrgId)
        If GetDesignerUsers Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' All nine filters pass straight through to ESUserRepo.GetList in order, with a fixed False
    ''' inserted before withDept. Adding a parameter therefore means keeping both argument lists
    ''' lined up.
    ''' </summary>
    Public Function GetUserList(Optional keyword As String = "", Optional deptId As Integer = 0, Optional userType As Integer = -1,
                                Optional roleFilter As String = "", Optional includeOuter As Boolean = False,
                                Optional nameFilter As String = "", Optional onlyDesigners As Boolean = False,
                                Optional orgId As Integer = 0, Optional withDept As Boolean = True) _
    As ESUsers
        Dim repo As New ESUserRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetUserList = New ESUsers
        GetUserList = repo.GetList(keyword, deptId, userType, roleFilter, includeOuter, nameFilter, onlyDesigners, orgId, False, withDept)
        If GetUserList Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetDataDomains() As ESDataDomains
        Dim repo As New ESDataDomainRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDataDomains = New ESDataDomains
        GetDataDomains = repo.GetAll("")
        If GetDataDomains Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Uses GetAllSimple, so the fields come from that repository method rather than the full
    ''' GetAll.
    ''' </summary>
    Public Function GetDbFields(tableId%) As ESDBFields
        Dim repo As New ESDBFieldRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDbFields = New ESDBFields
        GetDbFields = repo.GetAllSimple(tableId)
        If GetDbFields Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Exactly one table set is loaded even when several flags are True. The If/ElseIf order gives
    ''' forQuery priority over forWrite and forWrite priority over forMap. For example,
    ''' forWrite=True with forMap=True loads only the write tables.
    ''' </summary>
    Public Function GetDbTables(ByVal designerId As Integer, _
                       Optional ByVal forQuery As Boolean = False, Optional forWrite As Boolean = False, _
                       Optional ByVal forMap As Boolean = False) As ESDBTables
        If Not forQuery And Not forWrite And Not forMap Then
            Throw New System.Exception("Error from SimpleQry.GetTablesForDesigner: One of qry/rewrite/map must be true.")
        End If

        ' When ItemExists finds the current user's Id in the comma-separated DesignAllUserIds
        ' list, designerId is forced to 0 before the query. For example, user 7 with the list
        ' "3,7,9" queries with designerId 0 instead of the Id passed in. GetMenus applies the same
        ' rule.
        If PubFunc.ItemExists(CStr(SharedState.User.Id), SharedState.AclRule.DesignAllUserIds, ",") Then designerId = 0
        Dim repo As New ESDBTableRepo()
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDbTables = New ESDBTables()
        If forQuery Then
            GetDbTables = repo.GetAllForDesigner_Qry(designerId, True)
        ElseIf forWrite Then
            GetDbTables = repo.GetAllForDesigner_Write(designerId, True)
        ElseIf forMap Then
            GetDbTables = repo.GetAllForDesigner_Map(designerId, True)
        End If
        If GetDbTables Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Returns the repository's answer directly with no error check, so a failed check surfaces
    ''' only as whatever CheckDtExist returns.
    ''' </summary>
    Public Function DbTableExists(tableName$) As Boolean
        Dim repo As New ESDBTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        DbTableExists = repo.CheckDtExist(tableName)
    End Function
    Public Function GetDbTablesByFilter(filter As CESType_FilterTable,
                        Optional ByVal flag As Boolean = True, Optional boolContainOuter As Boolean = False) _
    As ESDBTables
        Dim repo As New ESDBTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDbTablesByFilter = New ESDBTables
        GetDbTablesByFilter = repo.GetAll(filter, flag, boolContainOuter)
        If GetDbTablesByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Like DbTableExists, this passes the repository result straight through without looking at
    ''' ErrDescription.
    ''' </summary>
    Public Function CanUseOpenQuery(tables As ESDBTables) As Boolean
        Dim repo As New ESDBTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        CanUseOpenQuery = repo.CheckCanUseOpenquery(tables)
    End Function
    Public Function GetDbTablesFromXml(xml As String) As ESDBTables
        Dim repo As New ESDBTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDbTablesFromXml = New ESDBTables
        ' Always passes "" and False as the extra GetAll arguments, so only the XML text varies.
        GetDbTablesFromXml = repo.GetAllFromXml(xml, "", False)
        If GetDbTablesFromXml Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' GetStdDropdowns, GetStdFormControls and GetStdLists share the same CESType_FilterDropdown
    ''' shape filled with classId and designerId. The defaults of 0 are passed through unchanged.
    ''' GetStdLists alone adds a third GetAll argument, True.
    ''' </summary>
    Public Function GetStdDropdowns(Optional classId% = 0, Optional designerId% = 0) As ESStdDropdowns
        Dim repo As New ESStdDropdownRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdDropdowns = New ESStdDropdowns
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        GetStdDropdowns = repo.GetAll(filter, False)
        If GetStdDropdowns Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetStdFormControls(Optional classId% = 0, Optional designerId% = 0) As ESStdFormControls
        Dim repo As New ESStdFormControlRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdFormControls = New ESStdFormControls
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        GetStdFormControls = repo.GetAll(filter, False)
        If GetStdFormControls Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetStdLists(Optional classId% = 0, Optional designerId% = 0) As ESStdLists
        Dim repo As New ESStdListRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdLists = New ESStdLists
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        GetStdLists = repo.GetAll(filter, False, True)
        If GetStdLists Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Unlike the other standard-item loaders, designerId is a String here with default "0",
    ''' matching the CESType_FilterWebApi filter type.
    ''' </summary>
    Public Function GetWebApis(Optional classId% = 0, Optional designerId$ = "0") As ESWebApis
        Dim repo As New ESWebApiRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetWebApis = New ESWebApis
        Dim filter As New CESType_FilterWebApi
        filter.ClassId = classId
        filter.DesignerId = designerId
        GetWebApis = repo.GetAll(filter, False)
        If GetWebApis Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' An empty string returns a condition object with no items rather than throwing. Any non-empty
    ''' text must be well-formed XML, or LoadXml throws.
    ''' </summary>
    Public Function ParseDataFilterCond(xml$) As CESType_DataFilterCond
        ParseDataFilterCond = New CESType_DataFilterCond
        If xml = "" Then Exit Function

        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xml)
        Dim root As Xml.XmlElement = doc.DocumentElement
        Dim element As Xml.XmlElement
        Dim item As CESType_DataFilterCondItem
        ' The loop variable is typed XmlElement, so every child of the root must be an element. A
        ' comment or text node among the children makes the implicit cast fail at run time.
        For Each element In root.ChildNodes
            item = New CESType_DataFilterCondItem
            ' The attribute names do not match the property names one to one; for example, "v2" is
            ' stored in v1 and "rtfName" in FName. Keep both sides in step when renaming. Missing
            ' attributes fall back to the defaults given: "=" for op1, 0 for itemData and 2 for
            ' dataType.
            item.op = ReadStringAttribute(element, "op1", "=")
            item.TName = ReadStringAttribute(element, "rtTName", "")
            item.FName = ReadStringAttribute(element, "rtfName", "")
            item.v = ReadStringAttribute(element, "v1", "")
            item.v1 = ReadStringAttribute(element, "v2", "")
            item.DateValueType = ReadIntAttribute(element, "itemData", 0)
            item.BaseType = ReadIntAttribute(element, "dataType", 2)
            item.LeftBracket = ReadStringAttribute(element, "leftBracket", "")
            item.RightBracket = ReadStringAttribute(element, "rightBracket", "")
            item.Logic = ReadStringAttribute(element, "logic", "")
            ParseDataFilterCond.CondList.Add(item)
        Next
    End Function
    ''' <summary>
    ''' Presence is tested with GetNamedItem rather than by an empty value. An attribute written as
    ''' leftBracket="" therefore yields "", and only an absent attribute yields the default.
    ''' </summary>
    Public Function ReadStringAttribute(ByVal element As System.Xml.XmlElement, attrName$, defaultValue$) As String
        ReadStringAttribute = defaultValue
        If element.Attributes.GetNamedItem(attrName) IsNot Nothing Then ReadStringAttribute = element.GetAttribute(attrName)
    End Function
    ''' <summary>
    ''' The default is turned into text first so that both paths share one TryParse. For example, a
    ''' missing attribute with default 2 parses "2" back to 2. A present value of "abc" fails
    ''' TryParse and also returns 2. A value beyond the Integer range fails the same way.
    ''' </summary>
    Public Function ReadIntAttribute(ByVal element As System.Xml.XmlElement, attrName$, defaultValue%) As Integer
        Dim result As Integer
        Dim text As String = defaultValue.ToString
        If element.Attributes.GetNamedItem(attrName) IsNot Nothing Then text = element.GetAttribute(attrName)

        If Integer.TryParse(text, result) Then
            Return result
        Else
            Return defaultValue
        End If
    End Function
    ''' <summary>
    ''' Adds NotMultiFlds to the shared dropdown filter and passes loadAll as the second GetAll
    ''' argument, the one that the other standard-item loaders fix at False.
    ''' </summary>
    Public Function GetStdTrees(Optional classId% = 0, Optional designerId% = 0, Optional notMultiFlds As Boolean = False, Optional loadAll As Boolean = False) _
    As ESStdTrees
        Dim repo As New ESStdTreeRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdTrees = New ESStdTrees
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        filter.NotMultiFlds = notMultiFlds
        GetStdTrees = repo.GetAll(filter, loadAll, True)
        If GetStdTrees Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' GetStdTree and GetStdTreeByKey differ only in the argument type given to GetOne, Integer Id
    ''' or String key, which picks the repository overload.
    ''' </summary>
    Public Function GetStdTree(treeId As Integer) As ESStdTree
        Dim repo As New ESStdTreeRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdTree = repo.GetOne(treeId)
        If GetStdTree Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetStdTreeByKey(treeKey As String) As ESStdTree
        Dim repo As New ESStdTreeRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdTreeByKey = repo.GetOne(treeKey)
        If GetStdTreeByKey Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' A stdType of 0 means no type filter. In that case isExcludeFilter is ignored as well,
    ''' because both are only copied inside the If. DesignerId, StdTypes and Name are always copied,
    ''' even when they are empty or 0.
    ''' </summary>
    Public Function GetFillStds(Optional stdType As CESEnum_StdType = 0, Optional ByVal isExcludeFilter As Boolean = False,
                        Optional ByVal designerId As Integer = 0, Optional ByVal stdTypes As String = "", Optional ByVal name$ = "") _
    As ESFillStds
        Dim repo As New ESFillStdRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetFillStds = New ESFillStds
        Dim filter As New CESType_FilterDropdown
        With filter
            If Not stdType = 0 Then
                .stdType = stdType
                .StdTypeIsExcludeFilter = isExcludeFilter
            End If
            .DesignerId = designerId
            .StdTypes = stdTypes
            .Name = name
        End With
        GetFillStds = repo.GetAll(filter)
        If GetFillStds Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetStd2dBarCodes(Optional classId% = 0, Optional designerId% = 0) As ESStd2dBarCodes
        Dim repo As New ESStd2dBarCodeRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStd2dBarCodes = New ESStd2dBarCodes
        Dim filter As New CESType_FilterDropdown
        filter.ClassId = classId
        filter.DesignerId = designerId
        GetStd2dBarCodes = repo.GetAll(filter)
        If GetStd2dBarCodes Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Builds a rule filter from a comma-style Ids string plus the disabled flag. Other
    ''' CESType_FilterRule fields keep the defaults of a new instance.
    ''' </summary>
    Public Function GetRuleQrys(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleQrys
        Dim repo As New cRuleQryRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleQrys = New cRuleQrys
        Dim filter As New CESType_FilterRule
        filter.Ids = ids
        filter.ContainDisabled = containDisabled
        GetRuleQrys = repo.GetAll(filter)
        If GetRuleQrys Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleQrysByFilter(ByVal filter As CESType_FilterRule, Optional ByVal useLocal As Boolean = False) As cRuleQrys
        Dim repo As New cRuleQryRepo
        ' With useLocal the repository uses ConnectLocal and the db member of the shared
        ' connection state instead of the full connection state. Callers choose the connection per
        ' call.
        If useLocal Then
            repo.ConnectLocal(SharedState.ConnectionState.db, "")
        Else
            repo.Connect(SharedState.ConnectionState, "", "")
        End If
        GetRuleQrysByFilter = New cRuleQrys
        GetRuleQrysByFilter = repo.GetAll(filter)
        If GetRuleQrysByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleInsDtsByFilter(filter As CESType_FilterRule) As cRuleInsDTs
        Dim repo As New cRuleInsDTRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleInsDtsByFilter = New cRuleInsDTs
        GetRuleInsDtsByFilter = repo.GetList(filter)
        If GetRuleInsDtsByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' From here the rule loaders judge failure by ErrNumber, not by the result. A Nothing list
    ''' reported with ErrNumber 0 is therefore returned to the caller instead of raising.
    ''' </summary>
    Public Function GetRuleInsDts(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleInsDTs
        Dim repo As New cRuleInsDTRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleInsDts = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleUpds(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleUpds
        Dim repo As New cRuleUpdRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleUpds = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleDelDetails(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleDelDetails
        Dim repo As New cRuleDelDetailRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleDelDetails = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleInsDetails(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleInsDetails
        Dim repo As New cRuleInsDetailRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleInsDetails = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleNewCases(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleNewCases
        Dim repo As New cRuleNewCaseRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleNewCases = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleDelCases(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleDelCases
        Dim repo As New cRuleDelCaseRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleDelCases = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleNewWords(ids$, Optional containDisabled As Boolean = False) _
    As cRuleNewWords
        Dim repo As New cRuleNewWordRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleNewWords = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleWebApiWriters(ids$, Optional containDisabled As Boolean = False) As cRuleWebApiWriters
        Dim repo As New cRuleWebApiWriterRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleWebApiWriters = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleWebApiReaders(ids$, Optional containDisabled As Boolean = False) As cRuleWebApiReaders
        Dim repo As New cRuleWebApiReaderRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleWebApiReaders = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRuleProcedures(ids$, Optional ByVal containDisabled As Boolean = False) As cRuleProcedures
        Dim repo As New cRuleProceduresRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleProcedures = repo.GetList(ids, containDisabled)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' The filter overload of GetList is used, so ids and containDisabled come from the filter the
    ''' caller built.
    ''' </summary>
    Public Function GetRuleProceduresByFilter(filter As CESType_FilterRule) As cRuleProcedures
        Dim repo As New cRuleProceduresRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRuleProceduresByFilter = repo.GetList(filter)
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Copies seven fields into a new CESType_FilterRule: Ids, Names, Op, rtIds, RuleType,
    ''' SuperRuleType and wftId. Any other field, such as ContainDisabled, which GetRuleQrys sets,
    ''' takes the new instance's default in the copy.
    ''' </summary>
    Public Function CloneRuleFilter(ByVal source As CESType_FilterRule) As CESType_FilterRule
        CloneRuleFilter = New CESType_FilterRule
        With CloneRuleFilter
            .Ids = source.Ids
            .Names = source.Names
            .Op = source.Op
            .rtIds = source.rtIds
            .RuleType = source.RuleType
            .SuperRuleType = source.SuperRuleType
            .wftId = source.wftId
        End With
    End Function
    ''' <summary>
    ''' Same query as GetRtTables, except that it goes through ConnectLocal and passes True instead
    ''' of False as the last GetAll argument.
    ''' </summary>
    Public Function GetRtTablesLocal(ids$) As ESRtTables
        Dim repo As New ESRtTableRepo
        repo.ConnectLocal(SharedState.ConnectionState.db, "")
        GetRtTablesLocal = New ESRtTables
        GetRtTablesLocal = repo.GetAll(ids, True, False, False, True)
        If GetRtTablesLocal Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetRtTables(ids$) As ESRtTables
        Dim repo As New ESRtTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRtTables = New ESRtTables
        GetRtTables = repo.GetAll(ids, True, False, False, False)
        If GetRtTables Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' The filter overload of GetAll takes one fewer flag than the ids overloads above.
    ''' </summary>
    Public Function GetRtTablesByFilter(filter As CESType_FilterRtTable) As ESRtTables
        Dim repo As New ESRtTableRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetRtTablesByFilter = New ESRtTables
        GetRtTablesByFilter = repo.GetAll(filter, True, False, False)
        If GetRtTablesByFilter Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetTmpWords() As ESTmpWords
        Dim repo As New ESTmpWordRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpWords = New ESTmpWords
        GetTmpWords = repo.GetAll()
        If GetTmpWords Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' The six flags are forwarded to GetAllForDesigner in the same order. Their meaning lives in
    ''' the repository, so the argument order is the contract.
    ''' </summary>
    Public Function GetTmpsForDesigner(ByVal designerId%,
                        Optional flag1 As Boolean = False, Optional flag2 As Boolean = False,
                        Optional ByVal flag3 As Boolean = False, Optional flag4 As Boolean = False,
                        Optional flag5 As Boolean = False, Optional flag6 As Boolean = False
                        ) As cTmps
        Dim repo As New cTmpRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpsForDesigner = New cTmps
        GetTmpsForDesigner = repo.GetAllForDesigner(designerId, flag1, flag2, flag3, flag4, flag5, flag6)
        If GetTmpsForDesigner Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetTmpsOrWorkflow(Optional withWorkflow As Boolean = False, Optional classId As Integer = 0) As cTmps
        Dim repo As New cTmpRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpsOrWorkflow = New cTmps
        ' With withWorkflow, classId is ignored, because only the GetAll branch passes it on.
        If withWorkflow Then
            GetTmpsOrWorkflow = repo.GetAll_WithWorkflow
        Else
            GetTmpsOrWorkflow = repo.GetAll("", classId, "")
        End If

        If GetTmpsOrWorkflow Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetTmpsWithoutWorkflow() As cTmps
        Dim repo As New cTmpRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpsWithoutWorkflow = New cTmps
        GetTmpsWithoutWorkflow = repo.GetAll_WithoutWorkflow
        If GetTmpsWithoutWorkflow Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function

    ''' <summary>
    ''' Both range bounds and flag pass through unchanged; the two trailing False arguments are
    ''' fixed.
    ''' </summary>
    Public Function GetTmpsRange(ByVal rangeStart As Integer, ByVal rangeEnd As Integer, _
                       Optional ByVal flag As Boolean = True) As cTmps
        Dim repo As New cTmpRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpsRange = New cTmps
        GetTmpsRange = repo.GetAll(rangeStart, rangeEnd, flag, False, False)
        If GetTmpsRange Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetTmpClasses() As ESTmpClasss
        Dim repo As New ESTmpClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpClasses = New ESTmpClasss
        GetTmpClasses = repo.GetAll(0)
        If GetTmpClasses Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetTmpClassTree() As ESTmpClasss
        Dim repo As New ESTmpClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetTmpClassTree = New ESTmpClasss
        ' The tree is keyed by loginInfo.userId from the connection state, not by
        ' SharedState.User.Id as elsewhere in this module.
        GetTmpClassTree = repo.GetTree(SharedState.ConnectionState.loginInfo.userId, False)
        If GetTmpClassTree Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetMenus(designerId%, Optional ByVal flag1 As Boolean = False, Optional flag2 As Boolean = False, Optional ByVal flag3 As Boolean = False) _
    As cMenus
        If PubFunc.ItemExists(CStr(SharedState.User.Id), SharedState.AclRule.DesignAllUserIds, ",") Then designerId = 0
        Dim repo As New cMenuRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetMenus = New cMenus
        GetMenus = repo.GetAllOfDesigner(designerId, flag1, flag2, flag3)
        If GetMenus Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Joins the enum values as integers with commas, with no trailing comma. For example, two
    ''' types with values 3 and 5 give "3,5", and an empty ParamArray gives "", which is passed to
    ''' the filter unchanged.
    ''' </summary>
    Public Function GetBosForDesignerByTypes(opType%, userId%, rtClassId%, ParamArray objTypes() As CESEnum_objType) _
    As cBOs
        Dim filter As CESType_FilterObj
        Dim result As cBOs
        Dim repo As cBORepo

        Dim typeList$ = ""
        For i As Integer = 0 To objTypes.Length - 1
            If i > 0 Then typeList &= ","
            typeList &= CInt(objTypes(i)).ToString
        Next

        repo = New cBORepo
        repo.Connect(SharedState.ConnectionState, "", "")

        ' The filter is declared without New and then filled field by field before it is handed to
        ' the repository.
        filter.OpType = opType
        filter.ObjTypes = typeList
        filter.UserId = userId
        filter.rtClassId = rtClassId
        result = New cBOs
        result = repo.GetAllForDesigner(filter)
        If result Is Nothing Then
            Throw New System.Exception(repo.ErrDescription)
        End If

        GetBosForDesignerByTypes = result
    End Function
    Public Function GetBosForDesigner(filter As CESType_FilterObj) As cBOs
        Dim repo As New cBORepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetBosForDesigner = New cBOs
        GetBosForDesigner = repo.GetAllForDesigner(filter)
        If GetBosForDesigner Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' Builds its filter exactly as GetBosForDesignerByTypes does but calls GetAll instead of
    ''' GetAllForDesigner, so the two differ only in which repository query runs.
    ''' </summary>
    Public Function GetBos(intOpType%, intUserId%, intRtClassId%, ParamArray etypes() As CESEnum_objType) _
    As cBOs
        Dim filter As CESType_FilterObj
        Dim result As cBOs
        Dim repo As cBORepo

        Dim typeList$ = ""
        For i As Integer = 0 To etypes.Length - 1
            If i > 0 Then typeList &= ","
            typeList &= CInt(etypes(i)).ToString
        Next

        repo = New cBORepo
        repo.Connect(SharedState.ConnectionState, "", "")

        filter.OpType = intOpType
        filter.ObjTypes = typeList
        filter.UserId = intUserId
        filter.rtClassId = intRtClassId
        result = New cBOs
        result = repo.GetAll(filter)
        If result Is Nothing Then
            Throw New System.Exception(repo.ErrDescription)
        End If

        GetBos = result
    End Function
    ''' <summary>
    ''' Outputs deptId and roleLimited by reference. If the ACL rule cannot be read, the exception
    ''' is thrown before either is assigned, so the caller's values are left as they were.
    ''' </summary>
    Public Sub GetDeptRoleScope(ByRef deptId%, ByRef roleLimited As Boolean)
        Dim safeRepo As New ESGlobalSafeRepo
        Dim userRepo As New ESUserRepo
        userRepo.Connect(SharedState.ConnectionState, "", "")
        ' loginUser is typed Object, so LinkId is looked up at run time. A LinkId above 0 connects
        ' the safety repository with "ESSystem" as the second argument instead of "".
        Dim loginUser As Object = userRepo.GetOne(SharedState.ConnectionState.loginInfo.userId, Nothing, False, False, False, False, Nothing)
        If loginUser.LinkId > 0 Then
            safeRepo.Connect(SharedState.ConnectionState, "ESSystem", "")
        Else
            safeRepo.Connect(SharedState.ConnectionState, "", "")
        End If

        Dim rule As CESType_AclRule = safeRepo.GetAclRule
        If rule Is Nothing Then Throw New System.Exception(safeRepo.ErrDescription)

        ' Defaults mean no department limit (-1) and no role limit. An RWScope of 0 returns these
        ' defaults at once, skipping the other settings.
        deptId = -1
        roleLimited = False
        If rule.RWScope = 0 Then Exit Sub

        ' An RWDeptSet of 1 limits to the user's department and 2 to the user's OrgId; any other
        ' value leaves -1. For example, RWScope 1, RWDeptSet 2 and RWRoleSet 0 give the OrgId and
        ' False.
        If rule.RWDeptSet = 1 Then
            deptId = SharedState.User.DeptId
        ElseIf rule.RWDeptSet = 2 Then
            deptId = SharedState.User.OrgId
        End If

        If rule.RWRoleSet = 1 Then
            roleLimited = True
        End If
    End Sub
    Public Function SaveFormWithNewVersion(formKey$, ByVal version%) As Boolean
        Dim message$ = ""
        SaveFormWithNewVersion = False
        ' The server manager sets the message through its third argument. Any non-empty message is
        ' echoed, even when the save returns True.
        SaveFormWithNewVersion = SharedState.ServerManager.UseNewVersionOfSaveForm(formKey, version, message)
        If message <> "" Then ErrorControl.EchoMsg(message)
    End Function

    Public Sub ReservedNoOp(value$)

    End Sub
    Public Sub ShowNewVersionMessage()

        ErrorControl.EchoMsg("new version")
    End Sub
    Public Function GetBanners(bannerType%, Optional ByVal classId As Integer = 0) As cESBanners
        GetBanners = New cESBanners
        Dim repo As New cESBannerRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetBanners = repo.GetAll(bannerType, classId)
        ' Failure is judged by ErrNumber only, as in the rule loaders above, so the list from
        ' GetAll is returned whatever it holds when ErrNumber is 0.
        If repo.ErrNumber <> 0 Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetCadWriters(docType As CESEnum_CaxDocType) As cRuleCadWriters
        Dim repo As New cRuleCadWriterRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetCadWriters = New cRuleCadWriters
        GetCadWriters = repo.GetAll(docType)
        If GetCadWriters Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetDataSources() As cESDataSources
        Dim repo As New ESDataSourceRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetDataSources = New cESDataSources
        GetDataSources = repo.GetAll()
        If GetDataSources Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    ''' <summary>
    ''' GetStdClassByType and GetStdClassByCode call the same repository GetAll; the enum or string
    ''' argument type picks the overload.
    ''' </summary>
    Public Function GetStdClassByType(Optional stdType As CESEnum_StdType = 0) As ESStdClass
        Dim repo As New ESStdClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdClassByType = New ESStdClass
        GetStdClassByType = repo.GetAll(stdType)
        If GetStdClassByType Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetWebApiClasses() As ESWebApiClass
        Dim repo = New ESWebApiClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        Dim result = New ESWebApiClass
        result = repo.GetAll()
        If result Is Nothing Then Throw New System.Exception(repo.ErrDescription)
        Return result
    End Function
    Public Function GetStdClassByCode(Optional code$ = "") As ESStdClass
        Dim repo As New ESStdClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetStdClassByCode = New ESStdClass
        GetStdClassByCode = repo.GetAll(code)
        If GetStdClassByCode Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetViewClasses() As ESViewClass
        Dim repo As New ESViewClassRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetViewClasses = New ESViewClass
        GetViewClasses = repo.GetAll()
        If GetViewClasses Is Nothing Then Throw New System.Exception(repo.ErrDescription)
    End Function
    Public Function GetWaterMarking(sheetKey$, sheetIndex%) As ESWaterMarking
        Dim repo As New ESSheetPropRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        GetWaterMarking = repo.GetWaterMarking(sheetKey, sheetIndex)
        ' Unlike most functions here, this raises whenever ErrDescription is non-empty, whatever
        ' GetWaterMarking returned, and always with error number -1.
        If Not String.IsNullOrEmpty(repo.ErrDescription) Then
            Err.Raise(-1, , repo.ErrDescription)
        End If
    End Function
    Public Function GetTmpOpGroups(rtIds$) As List(Of cTmpOpGroup)
        Dim repo As New cTmpOpGroupRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        Dim filter As New CESType_FilterRule
        filter.rtIds = rtIds

        ' GetAll receives rtIds directly with 0; the filter built just above is not passed on.
        GetTmpOpGroups = repo.GetAll(rtIds, 0)
        If GetTmpOpGroups Is Nothing Then Err.Raise(repo.ErrNumber, , repo.ErrDescription)
    End Function
    ''' <param name="ruleIds">Rule的Ids,即数据库的Id,不是TmpId</param>
    Public Function GetRules(ByVal rtIds$, Optional ByVal ruleIds$ = "") As cRules
        ' Ids is set on the filter only when ruleIds is non-empty, so an empty ruleIds leaves the
        ' rule query limited by rtIds alone.
        Dim repo As New cRuleBaseRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        Dim filter As New CESType_FilterRule
        filter.rtIds = rtIds
        If Not String.IsNullOrEmpty(ruleIds) Then filter.Ids = ruleIds

        GetRules = repo.GetAll(filter)
        If GetRules Is Nothing Then Err.Raise(repo.ErrNumber, , repo.ErrDescription)
    End Function
    Public Function GetTmpName(tmpKey As String) As String
        Dim repo As New cTmpRepo
        repo.Connect(SharedState.ConnectionState, "", "")
        ' Looks the template up by key using key-name selector 1. If nothing is found, Err.Raise
        ' throws first, so tmp.Name is read only for a found template.
        Dim tmp As cTmp = repo.GetOne(tmpKey, CType(1, CESEnum_KeyName), False, False)
        If tmp Is Nothing Then Err.Raise(repo.ErrNumber, , repo.ErrDescription)
        Return tmp.Name
    End Function
    Public Function GetLoginRule(ByVal connState As CESTypeConnState) As CESType_LoginRule
        Dim repo As New ESGlobalSafeRepo
        ' Connects with the connection state passed in rather than SharedState.ConnectionState, so
        ' the caller decides which connection the login rule is read from.
        repo.Connect(connState, "", "")

        GetLoginRule = repo.GetLoginRule()
        If GetLoginRule Is Nothing Then Err.Raise(repo.ErrNumber, , repo.ErrDescription)
    End Function
End Module
