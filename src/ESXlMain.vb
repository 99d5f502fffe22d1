Imports System.Threading
Imports System.Xml

''' <summary>
''' The engine of the add-in (SharedState.XlMain): made by the host when the login program hands over
''' its connectBase object, it holds the session and the open books and joins the add-in's jobs to
''' CaseBook, TempSheetTable, the operator and the data library.
''' </summary>
''' <remarks>
''' What the main client shows itself (settings, password, workbench, design dialogs, bulletins,
''' administration, Word reports, work items) is asked of the login program through connectBase.
''' </remarks>
Public Class ESXlMain
    ''' <summary>
    ''' Late-bound login program object: ReLogin and CloseAssistant are resolved at run time, so the
    ''' login program must expose methods of those names. OnDisconnect sets it to Nothing, after
    ''' which CloseAiDlg does nothing.
    ''' </summary>
    Private m_connectBase As Object
    ''' <summary>
    ''' When this is Nothing, Invoke runs callbacks at once on the calling thread.
    ''' </summary>
    Private m_syncContext As SynchronizationContext
    ''' <summary>
    ''' Starts empty so FillDataByCmdLogin exits until Init has stored a command.
    ''' </summary>
    Private m_cmdXml As String = ""

    Private m_tabVisible As Boolean
    Private m_security As Boolean
    Private m_isDesigner As Boolean
    ''' <summary>
    ''' Each of the three menu lists has the form "ids|labels" that ToMenuList builds.
    ''' </summary>
    Private m_tmpLists As String = ""
    Private m_caseLists As String = ""
    Private m_shortCutLists As String = ""
    Private m_moveDirect As Integer
    Private m_statusBar As String = ""
    Private m_hideEditBox As Boolean
    Private m_isLocalHost As Boolean
    Private m_server As String = ""
    Private m_port As Integer
    ''' <summary>
    ''' The server's database name, taken before Init points conn.db at the local case database.
    ''' </summary>
    Private m_db As String = ""
    Private m_userLogin As String = ""

    ''' <summary>
    ''' 保存登录程序的连接对象
    ''' </summary>
    ''' <param name="connectBase">登录程序(ES2012)的连接对象</param>
    Public Sub New(ByVal connectBase As Object)
        m_connectBase = connectBase
    End Sub

    Private ReadOnly Property [Operator] As xlOperator
        Get
            Return SharedState.[Operator]
        End Get
    End Property

    ''' <summary>
    ''' 开始会话: 操作器, 宿主, 用户及服务器对象, 菜单清单和界面选项
    ''' </summary>
    ''' <remarks>
    ''' The case books of the session share one local database, which becomes conn.db; the server's
    ''' database name stays in DB for IsSameConnection.
    ''' </remarks>
    Public Sub Init(ByVal conn As CESTypeConnState, ByVal cmdXml As String, ByVal scax As String, ByVal xlHost As Integer, ByVal xlFormat As Integer, ByVal appPath As String, ByVal useDpi As Boolean, ByVal dpi As Single, ByVal oper As xlOperator)
        ' The order matters: server, port, db and isLocal are copied from conn before conn.db is
        ' replaced, and the repositories below then connect with the replaced value.
        m_cmdXml = cmdXml
        SharedState.[Operator] = oper
        SharedState.ConnectionState = conn
        AppInstance.Host = xlHost
        AppInstance.XlFileFormat = xlFormat
        m_server = conn.server
        m_port = conn.port
        m_db = conn.db
        ' Any nonzero isLocal counts as a local host.
        m_isLocalHost = conn.isLocal <> 0
        conn.db = CaseStore.LocalDbPath(conn)

        Dim userRepo As New ESUserRepo
        userRepo.Connect(conn, "", "")
        SharedState.User = userRepo.GetOne(conn.loginInfo.userId)
        ' Without a user, Init stops here with the repository's error text and number, and the ACL
        ' rule, home, server manager and menu lists stay unset.
        If SharedState.User Is Nothing Then Throw New ESCustomedException(userRepo.ErrDescription, userRepo.ErrNumber)
        m_userLogin = SharedState.User.LoginName
        Dim safeRepo As New ESGlobalSafeRepo
        safeRepo.Connect(conn, "", "")
        SharedState.AclRule = safeRepo.GetAclRule()
        ' A blank rule is used when the server returns none, so AclRule is not Nothing once this
        ' line has run.
        If SharedState.AclRule Is Nothing Then SharedState.AclRule = New CESType_AclRule
        SharedState.Home = New ESHome
        SharedState.Home.Load(conn)
        SharedState.ServerManager = New PictureSource
        SharedState.ServerManager.Connect(conn)
        ' Must run last: LoadSessionData reads SharedState.User and SharedState.ConnectionState,
        ' which are set above.
        LoadSessionData()
    End Sub

    ''' <summary>
    ''' 读取用户选项及模板清单(格式 "ids|labels")
    ''' </summary>
    Private Sub LoadSessionData()
        Dim userRepo As New ESUserRepo
        userRepo.Connect(SharedState.ConnectionState, "", "")
        ' A fresh repository is made here because UpdateGlobalVariable also calls this method
        ' after Init.
        SharedState.UserOption = userRepo.GetOption(SharedState.User.Id)
        With SharedState.UserOption
            m_tabVisible = .TabVisible
            m_security = .Security
            m_moveDirect = .MoveDirect
            m_statusBar = .StatusBar
            m_hideEditBox = .HideEditBox
        End With
        m_isDesigner = SharedState.User.IsDesigner
        ' Non-designers get "", whereas a designer with no templates gets "|" from ToMenuList.
        m_tmpLists = If(m_isDesigner, ToMenuList(DataLoader.GetTmpsForDesigner(SharedState.User.Id).ToArray()), "")
        Dim tmps() As cTmp = DataLoader.GetTmpsOrWorkflow().ToArray()
        m_caseLists = ToMenuList(tmps)
        ' Keeps the templates for which PubFunc.ItemExists finds the RtId in the comma-separated
        ' ShortCuts option; the order stays that of tmps, not that of the option.
        m_shortCutLists = ToMenuList(tmps.Where(Function(t) PubFunc.ItemExists(t.RtId, SharedState.UserOption.ShortCuts, ",")).ToArray())
    End Sub

    Private Shared Function ToMenuList(ByVal tmps() As cTmp) As String
        ' Commas in names become spaces so that the labels split the same way as the ids:
        ' templates 3 "A,B" and 7 "C" give "3,7|A B,C".
        Return String.Join(",", tmps.Select(Function(t) t.RtId)) & "|" & String.Join(",", tmps.Select(Function(t) t.Name.Replace(",", " ")))
    End Function

    Public Property SyncContext As SynchronizationContext
        Get
            Return m_syncContext
        End Get
        Set(ByVal value As SynchronizationContext)
            m_syncContext = value
        End Set
    End Property

    ''' <summary>
    ''' 在Excel界面线程上执行: async为False时等其完成(Send), 为True时排队后即返回(Post)
    ''' </summary>
    Public Sub Invoke(ByVal callback As SendOrPostCallback, ByVal state As Object, ByVal async As Boolean)
        ' With no context the async flag is ignored and the call completes before Invoke returns.
        If m_syncContext Is Nothing Then
            callback(state)
        ElseIf async Then
            m_syncContext.Post(callback, state)
        Else
            m_syncContext.Send(callback, state)
        End If
    End Sub

    Public ReadOnly Property TabVisible As Boolean
        Get
            Return m_tabVisible
        End Get
    End Property

    Public ReadOnly Property Security As Boolean
        Get
            Return m_security
        End Get
    End Property

    Public ReadOnly Property IsDesigner As Boolean
        Get
            Return m_isDesigner
        End Get
    End Property

    Public ReadOnly Property TmpLists As String
        Get
            Return m_tmpLists
        End Get
    End Property

    Public ReadOnly Property CaseLists As String
        Get
            Return m_caseLists
        End Get
    End Property

    Public ReadOnly Property ShortCutLists As String
        Get
            Return m_shortCutLists
        End Get
    End Property

    ''' <summary>
    ''' 回车后的移动方向: 0 向右, 1 向下
    ''' </summary>
    Public ReadOnly Property MoveDirect As Integer
        Get
            Return m_moveDirect
        End Get
    End Property

    Public ReadOnly Property StatusBar As String
        Get
            Return m_statusBar
        End Get
    End Property

    Public ReadOnly Property HideEditBox As Boolean
        Get
            Return m_hideEditBox
        End Get
    End Property

    Public ReadOnly Property IsLocalHost As Boolean
        Get
            Return m_isLocalHost
        End Get
    End Property

    Public ReadOnly Property Server As String
        Get
            Return m_server
        End Get
    End Property

    Public ReadOnly Property Port As Integer
        Get
            Return m_port
        End Get
    End Property

    Public ReadOnly Property DB As String
        Get
            Return m_db
        End Get
    End Property

    Public ReadOnly Property UserLogin As String
        Get
            Return m_userLogin
        End Get
    End Property

    ''' <summary>
    ''' 插件卸载: 停止定时器, 结束协同编辑, 不再跟踪工作簿
    ''' </summary>
    Public Sub OnDisconnect()
        ' Timers are stopped first so that none of them fires during the teardown below.
        StopTimers()
        For Each book As SheetExporterBase In m_books
            ' Only CaseBook entries are reported to ShareDocs, each by its CaseKey.
            If TypeOf book Is CaseBook Then SharedState.ShareDocs.OnCaseClose(CType(book, CaseBook).CaseKey)
        Next
        m_books.RemoveAll()
        m_connectBase = Nothing
    End Sub

    ''' <summary>
    ''' Excel退出前关闭本会话的工作簿(不保存), 此后Excel自行关闭其余工作簿
    ''' </summary>
    Public Sub CloseExcel()
        StopTimers()
        ' BookNames() is read once before the loop, and each name is passed to CloseTrackedBook in
        ' turn.
        For Each fullName As String In BookNames()
            CloseTrackedBook(fullName)
        Next
    End Sub

    ''' <summary>
    ''' 会话过期时由登录程序重新登录, 再读取会话数据
    ''' </summary>
    Public Shared Sub ReLogin()
        ' This method is shared and acts on the engine in SharedState.XlMain, so it does nothing
        ' before that engine exists.
        If SharedState.XlMain Is Nothing Then Exit Sub
        SharedState.XlMain.m_connectBase.ReLogin()
        ' After the new login the session data is read again and the menus and view options are
        ' refreshed.
        SharedState.XlMain.UpdateGlobalVariable()
    End Sub

    ''' <summary>
    ''' 关闭登录程序的助手窗口(注销时调用, 不抛错)
    ''' </summary>
    Public Sub CloseAiDlg()
        ' Any failure is swallowed, including a login program that has no CloseAssistant.
        Try
            If m_connectBase IsNot Nothing Then m_connectBase.CloseAssistant()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 登录程序修改设置后重读会话数据并刷新菜单和界面选项
    ''' </summary>
    Public Sub UpdateGlobalVariable()
        LoadSessionData()
        ' LoadSessionData runs first so that the operator receives the new options and lists.
        [Operator].SetLoginState(m_tabVisible, m_security, True, m_isDesigner, m_tmpLists, m_caseLists, m_shortCutLists)
        [Operator].RefreshMenuState()
        ' The third argument tells whether to show the edit box, so it is the inverse of
        ' HideEditBox.
        [Operator].ApplyViewOptions(m_moveDirect, m_statusBar, Not m_hideEditBox)
    End Sub

    ''' <summary>
    ''' 将登录命令(cmdXml)中名为datasNode的节点的数据填入当前案件: 每个子节点的name为字段名(表名.字段名或字段名), value或文本为值
    ''' </summary>
    Public Sub FillDataByCmdLogin(ByVal datasNode As String)
        Dim book As CaseBook = ActiveCase()
        ' Nothing is filled when no case is active or no login command was given.
        If book Is Nothing OrElse String.IsNullOrEmpty(m_cmdXml) Then Exit Sub
        Dim doc As New XmlDocument
        doc.LoadXml(m_cmdXml)
        ' With "//" the node may lie anywhere in the document, and only the first match is used;
        ' datasNode goes into the XPath as it stands.
        Dim node As XmlNode = doc.SelectSingleNode("//" & datasNode)
        If node Is Nothing Then Exit Sub
        ' "*" takes element children only, so text and comment nodes are skipped.
        For Each item As XmlElement In node.SelectNodes("*")
            ' The value attribute wins over the text: <item name="T.F" value="1">x</item> gives
            ' "1", and <item name="F">x</item> gives "x".
            Dim value As String = If(item.HasAttribute("value"), item.GetAttribute("value"), item.InnerText)
            ' An item without a name attribute is passed an empty field name.
            SetFieldValue(book, item.GetAttribute("name"), value)
        Next
    End Sub
End Class
