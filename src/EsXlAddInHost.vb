' Connects Excel (or WPS) to the ESClient10 library for an add-in. At start it sets the thread
' culture and the ribbon state and launches an external login program. When a connection object is
' handed to ConnectExcelMain, it builds the shared ESXlMain in SharedState, and from then on
' ribbon clicks, calls from other code and Excel workbook and sheet events are forwarded to it.
' Most forwarding methods are gated by m_bLibOpened and by CanOperate, which also checks the
' current book type, and most treat a COMException as a lost connection and call logout on the
' xlOperator. The afterLogout handler clears SharedState.XlMain and m_bLibOpened, which closes the
' gates until the next ConnectExcelMain. Initialize must run before any Excel event can be
' handled, because it is where the Excel application object is attached.
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Deriving from StandardOleMarshalObject makes COM callers reach this object through the standard
''' OLE proxy, so their calls are marshaled to the object's own thread instead of running on the
''' caller's thread.
''' </summary>
Friend Class EsXlAddInHost
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject

    ''' <summary>
    ''' Excel application whose events are handled below; it stays Nothing, and no event arrives,
    ''' until InitProperty assigns it, and ShutdownMenus sets it back to Nothing.
    ''' </summary>
    Private WithEvents m_oApp As Microsoft.Office.Interop.Excel.Application
    ''' <summary>
    ''' Created once in the constructor; ConnectExcelMain hands it to the connection object through
    ''' SetExcelOpt, and GetClientOperator returns it to other callers.
    ''' </summary>
    Private m_oESPublicFunc As ESClient10.ESClient10Operator
    ''' <summary>
    ''' Menu and ribbon operator; besides taking calls it raises ButtonClick, OnPasteVOnly and
    ''' afterLogout, which are handled below, and its logout method is the common reaction to a
    ''' COMException.
    ''' </summary>
    Private WithEvents m_oOperator As ESClient10.xlOperator
    Private WithEvents m_oEsXlUIEventCatch As ESClient10.EsXlUIEventCatch

    ''' <summary>
    ''' True only between the end of ConnectExcelMain and the afterLogout handler; it is the first
    ''' gate checked by CanOperate and by most entry points.
    ''' </summary>
    Private m_bLibOpened As Boolean = False
    ''' <summary>
    ''' Set when LaunchLoginProcess had to add a workbook because none was open, so that
    ''' ConnectExcelMain, or the failure path of the launch, closes that temporary book again.
    ''' </summary>
    Private m_bWillCloseTmpApp As Boolean = False
    ''' <summary>
    ''' Culture name captured the first time ApplyCulture runs; the 'default' language setting
    ''' returns the thread to it.
    ''' </summary>
    Private m_strOrigCulture As String

#Region "功能函数接口..."
    ''' <summary>
    ''' All three library objects exist from construction, so the WithEvents subscriptions on
    ''' m_oOperator are in place before Initialize runs.
    ''' </summary>
    Public Sub New()
        m_oOperator = New ESClient10.xlOperator
        m_oESPublicFunc = New ESClient10.ESClient10Operator
        m_oEsXlUIEventCatch = New ESClient10.EsXlUIEventCatch
    End Sub

    Friend Function GetClientOperator() As ESClient10.ESClient10Operator
        Return m_oESPublicFunc
    End Function

    ''' <summary>
    ''' Sets the culture first and then attaches Excel and builds the menus; calling InitProperty
    ''' alone would leave m_strOrigCulture and the auto-login flag unset.
    ''' </summary>
    Friend Sub Initialize()
        Me.ApplyCulture()
        Me.InitProperty()
    End Sub

    ''' <summary>
    ''' Reads the settings file in the add-in folder, stores the auto-login flag, then picks a
    ''' thread culture. A language outside the accepted list leaves the culture unchanged. A listed
    ''' code such as 'ja' sets both CurrentCulture and CurrentUICulture to it. 'default' puts back
    ''' the culture captured on the first call, but only when the UI culture differs from it. Any
    ''' exception is swallowed and leaves the culture as it was.
    ''' </summary>
    Public Sub ApplyCulture()
        Try
            ' Captured only once, so later calls made after a language was applied still remember
            ' the culture the thread started with.
            If String.IsNullOrEmpty(m_strOrigCulture) Then
                m_strOrigCulture = CultureInfo.CurrentCulture.ToString()
            End If
            EsXlUI.SettingXmlHelper.SetAppPath(My.Application.Info.DirectoryPath)
            ExcelHost.m_blnAutoLogin = EsXlUI.SettingXmlHelper.GetAutoLogin()
            Dim strLanguage As String = EsXlUI.SettingXmlHelper.GetLanguage()
            ' An unknown code returns here, before any culture is touched, so GetCultureInfo is
            ' only asked for names from this list.
            If Not ESClient10.PubFunc.ItemExists(strLanguage, "zh-cn,en,zh-tw,ja,ko,th,vi,ar,da,de,fr,id,it,pt,es,sv,ru,default", ",") Then
                Return
            End If
            If strLanguage <> "default" Then
                Dim oCulture As CultureInfo = CultureInfo.GetCultureInfo(strLanguage)
                If oCulture IsNot Nothing Then
                    Thread.CurrentThread.CurrentCulture = oCulture
                    Thread.CurrentThread.CurrentUICulture = oCulture
                    Return
                End If
            ElseIf Thread.CurrentThread.CurrentUICulture.ToString() <> m_strOrigCulture Then
                Dim oOrigCulture As CultureInfo = CultureInfo.GetCultureInfo(m_strOrigCulture)
                Thread.CurrentThread.CurrentCulture = oOrigCulture
                Thread.CurrentThread.CurrentUICulture = oOrigCulture
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Assigning m_oApp is what attaches every Excel event handler in this class. The remaining
    ''' calls clear the add-in registration, record the Office version, load the saved custom UI
    ''' state and build the menus, in that order. The tab and menu state are then reset to the
    ''' logged-out look.
    ''' </summary>
    Private Sub InitProperty()
        m_oApp = ExcelHost.ExcelApplication
        Call OfficeAddInHelper.RemoveAddInRegistration()
        Call OfficeAddInHelper.DetectOfficeVersion()
        Call ESClient10.CustomUIState.getUIState()
        Call m_oOperator.initMenu()
        ' Before login a book is a plain one, with Excel's own tabs, as after logout.
        ESClient10.CustomUIState.TabVisible = True
        Call m_oOperator.ResetMenuState()
        Dim officeVersion = ExcelHost.OfficeVersion
    End Sub

    Friend Sub ShutdownMenus()
        ' On Error Resume Next lets every teardown step run even if an earlier one fails, so the
        ' connection is marked closed at the end. OnDisconnect is called before SharedState.XlMain
        ' is cleared, because after that there is no object left to notify.
        On Error Resume Next
        Call m_oOperator.deleteMenu()
        Call OfficeAddInHelper.RemoveAddInRegistration()
        If Not SharedState.XlMain Is Nothing Then
            SharedState.XlMain.OnDisconnect()
        End If
        ' destroy the application
        m_oApp = Nothing
        m_oOperator = Nothing
        SharedState.XlMain = Nothing
        ExcelHost.IsConnected = False
    End Sub

    Friend Sub CloseExcelSafely()
        ' Acts only while a session is open. A COMException while closing is treated as a dropped
        ' connection and ends in logout; any other error is ignored.
        If m_bLibOpened = False Then Exit Sub
        If SharedState.XlMain Is Nothing Then Exit Sub
        Try
            SharedState.XlMain.CloseExcel()
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    Friend Sub ShowHelp()
        ESClient10.BaseForm.ShowHelp()
    End Sub

    Friend Sub ShowAboutDialog()
        ' Shows the about form non-modally with fixed arguments: empty additional text, id 0 and
        ' style 0.
        Dim oForm As New ESClient10.frm_AboutMe
        Dim bModal As Boolean
        Dim strAdditional As String = ""
        Dim nStyle As Integer
        Dim Id As Integer = 0
        bModal = False
        nStyle = 0
        Try
            If m_bLibOpened = True Then
                Dim oXlMain As ESClient10.ESXlMain = SharedState.XlMain
            End If
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
        oForm.ShowAndReturn(strAdditional, Id, bModal, nStyle)
        oForm = Nothing
    End Sub

    ''' <summary>
    ''' Runs a named procedure through ESXlMain with mode 0 and Nothing as the result. Returns False
    ''' when no book is open under a session, and on any exception, in which case the message is
    ''' copied into strErrorMsg.
    ''' </summary>
    Friend Function ExecProcedure(ByVal strProcedure As String,
                                  ByRef strErrorMsg As String,
                                  ByVal ParamArray vargs() As Object) As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Dim vargs2() As Object
            vargs2 = Nothing

            ' The argument list is cut at the first Nothing, so callers can pad a fixed-size list:
            ' (1, "a", Nothing, 4) becomes (1, "a"), which drops the 4 as well. A Nothing in the
            ' first slot leaves an empty array, because ReDim to bound -1 gives zero elements.
            vargs2 = vargs
            If Not vargs2 Is Nothing Then
                For i As Integer = 0 To UBound(vargs2)
                    If vargs2(i) Is Nothing Then
                        ReDim Preserve vargs2(i - 1)
                        Exit For
                    End If
                Next
            End If

            Return SharedState.XlMain.ExecProcedure(strProcedure, Nothing, strErrorMsg, 0, vargs2)
        Catch excep As COMException
            strErrorMsg = excep.Message
            ' A COM failure is taken as a lost server connection, so the session is ended as well
            ' as reported.
            m_oOperator.logout()
        Catch excep2 As Exception
            strErrorMsg = excep2.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same argument trimming and error handling as ExecProcedure, but it passes mode 1 instead of
    ''' 0 and hands r through by reference for the result.
    ''' </summary>
    Friend Function ExecProcedureWithValue(ByVal strProcedure As String,
                                           ByRef r As Object,
                                           ByRef strErrorMsg As String,
                                           ByVal ParamArray vargs() As Object) As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Dim vargs2() As Object
            vargs2 = Nothing

            vargs2 = vargs
            If Not vargs2 Is Nothing Then
                For i As Integer = 0 To UBound(vargs2)
                    If vargs2(i) Is Nothing Then
                        ReDim Preserve vargs2(i - 1)
                        Exit For
                    End If
                Next
            End If
            Return SharedState.XlMain.ExecProcedure(strProcedure, r, strErrorMsg, 1, vargs2)
        Catch excep As COMException
            strErrorMsg = excep.Message
            m_oOperator.logout()
        Catch excep2 As Exception
            strErrorMsg = excep2.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same trimming and error handling again, but the call goes to GetByDBFunction, which takes no
    ''' mode argument.
    ''' </summary>
    Friend Function QueryDbFunction(ByVal strProcedure As String,
                                    ByRef r As Object,
                                    ByRef strErrorMsg As String,
                                    ByVal ParamArray vargs() As Object) As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Dim vargs2() As Object
            vargs2 = Nothing

            vargs2 = vargs
            If Not vargs2 Is Nothing Then
                For i As Integer = 0 To UBound(vargs2)
                    If vargs2(i) Is Nothing Then
                        ReDim Preserve vargs2(i - 1)
                        Exit For
                    End If
                Next
            End If

            Return SharedState.XlMain.GetByDBFunction(strProcedure, r, strErrorMsg, vargs2)
        Catch excep As COMException
            strErrorMsg = excep.Message
            m_oOperator.logout()
        Catch excep2 As Exception
            strErrorMsg = excep2.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns nothing. On failure the exception message is written into strUserName, overwriting
    ''' the user name the caller passed in.
    ''' </summary>
    Friend Sub OpenNfsDisk(Optional ByRef strServerName As String = "",
                           Optional ByRef strUserName As String = "",
                           Optional ByVal strPwd As String = "")
        Try
            If CanOperate(False) = False Then Exit Try
            SharedState.XlMain.NFS_OpenDisk(strServerName, strUserName, strPwd)
        Catch excep As COMException
            strUserName = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strUserName = excep1.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the listing string from ESXlMain. It returns an empty string when no book is open
    ''' under a session or when the call throws, and the error text then goes to strErrMsg.
    ''' </summary>
    Friend Function ListRemoteDir(ByVal bShowFile As Boolean,
                                  ByVal bIncludeSub As Boolean,
                                  Optional ByRef strErrMsg As String = "") As String
        Try
            If CanOperate(False) = False Then Return ""

            Return SharedState.XlMain.NFS_listRemoteDir(bShowFile, bIncludeSub, strErrMsg)
        Catch excep As COMException
            ListRemoteDir = ""
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            ListRemoteDir = ""
            strErrMsg = excep1.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns False both when the gate is closed and when the call throws; this method sets
    ''' strErrMsg itself only on a throw.
    ''' </summary>
    Friend Function UploadFolder(ByVal strSrcDir As String,
                                 ByVal strDestDir As String,
                                 Optional ByRef strErrMsg As String = "") As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Return SharedState.XlMain.NFS_uploadFolder(strSrcDir, strDestDir, strErrMsg)
        Catch excep As COMException
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strErrMsg = excep1.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same gate and error handling as UploadFolder, for a single file.
    ''' </summary>
    Friend Function UploadFile(ByVal strSrcDir As String,
                               ByVal strDestDir As String,
                               Optional ByRef strErrMsg As String = "") As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Return SharedState.XlMain.NFS_uploadFile(strSrcDir, strDestDir, strErrMsg)
        Catch excep As COMException
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strErrMsg = excep1.Message
        End Try
        Return False
    End Function

    Friend Function DownloadFolder(ByVal strSrcDir As String,
                                   ByVal strDestDir As String,
                                   Optional ByRef strErrMsg As String = "") As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Return SharedState.XlMain.NFS_downloadFolder(strSrcDir, strDestDir, strErrMsg)
        Catch excep As COMException
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strErrMsg = excep1.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' An empty strDestFileName is passed on unchanged, together with the source file and the
    ''' destination folder.
    ''' </summary>
    Friend Function DownloadFile(ByVal strSrcFile As String,
                                 ByVal strDestDir As String,
                                 Optional ByVal strDestFileName As String = "",
                                 Optional ByRef strErrMsg As String = "") As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Return SharedState.XlMain.NFS_downloadFile(strSrcFile, strDestDir, strDestFileName, strErrMsg)
        Catch excep As COMException
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strErrMsg = excep1.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same pattern as the other remote-folder wrappers: it returns False on a closed gate or an
    ''' error.
    ''' </summary>
    Friend Function CreateRemoteFolder(ByVal strDir As String,
                                       Optional ByRef strErrMsg As String = "") As Boolean
        Try
            If CanOperate(False) = False Then Exit Try
            Return SharedState.XlMain.NFS_createRemoteFolder(strDir, strErrMsg)
        Catch excep As COMException
            strErrMsg = excep.Message
            m_oOperator.logout()
        Catch excep1 As Exception
            strErrMsg = excep1.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 启动独立客户端(脱离excel)
    ''' </summary>
    ''' <param name="isAutoVerify"></param>
    ''' <param name="id"></param>
    ''' <param name="modelType"></param>
    ''' <param name="esAddress"></param>
    ''' <param name="dbName"></param>
    ''' <param name="userId"></param>
    Friend Function LaunchLoginProcess(ByVal isAutoVerify As Boolean, ByVal id As String, ByVal modelType As Integer, ByVal esAddress As String, ByVal dbName As String, ByVal userId As String) As Boolean
        ' Returns False at once while a session is open, so no second login process is started on
        ' top of one.
        If m_bLibOpened = True Then Exit Function
        Dim strShell As String
        Dim strPath As String = ""
        ' The login program must sit next to the add-in assembly; if the file is missing, a
        ' message is shown and nothing else happens.
        strPath = My.Application.Info.DirectoryPath & "\ES2012.exe"

        If File.Exists(strPath) = False Then
            ExcelHost.ShowMsg("file not found. " & strPath, "ESClient10 AddIn")
            Return False
        End If

        strShell = ""
        Dim sConnStr As String = ""
        Try
            ' The command line needs an active workbook name, so an empty Excel gets a new book,
            ' which is flagged for closing once login completes or fails.
            If m_oApp.Workbooks.Count = 0 Then
                m_oApp.Workbooks.Add()
                m_bWillCloseTmpApp = True
            End If

            strShell = """" & strPath & """"

            ' Arguments start with the literal 1 and the quoted active book name, so a fresh book
            ' named Book1 gives 1 "Book1". With isAutoVerify, the method appends the quoted id,
            ' the unquoted modelType, and then the quoted address, database and user id, for
            ' example 1 "Book1" "7" 2 "host" "db" "u".
            sConnStr = 1 & " """ & m_oApp.ActiveWorkbook.FullName & """"
            If isAutoVerify Then
                sConnStr = sConnStr & " """ & id & """ " & modelType & " """ & esAddress & """ """ & dbName & """ """ & userId & """"
            End If

            ' Shell starts the process without waiting for it; True here only means the launch was
            ' made.
            Shell(strShell & " " & sConnStr, AppWinStyle.NormalFocus)
            LaunchLoginProcess = True
        Catch excep As FileNotFoundException
            ' If Shell raises FileNotFoundException, Process.Start is tried with the same quoted
            ' program path and argument string.
            Process.Start(strShell, sConnStr)
            LaunchLoginProcess = True
        Catch excep1 As Exception
            ' On any other failure, the temporary book, taken as the first workbook, is closed
            ' again; the error is shown and the function returns False.
            If m_bWillCloseTmpApp = True Then
                m_bWillCloseTmpApp = False
                ' close tmp workbook
                If m_oApp.Workbooks.Count > 0 Then
                    Call m_oApp.Workbooks.Item(1).Close()
                End If
            End If
            ExcelHost.ShowMsg(excep1, "ESClient10 AddIn")
        End Try
    End Function

    ''' <summary>
    ''' Overload for a manual login: there is no auto-verify data, so only the book name is passed.
    ''' </summary>
    Friend Function LaunchLoginProcess() As Boolean
        Return LaunchLoginProcess(False, "", 0, "", "", "")
    End Function

    ''' <summary>
    ''' Turns a connection object into a live session. obj is late-bound, and its InitParams string
    ''' is JSON. Each setting is read by a separate parse of that whole string, with an anonymous
    ''' template that only gives the key and its type (conn, appPath, cmdxml, scax, xlformat,
    ''' xlhost, useDpi, fDpi). fDpi is read as Double and narrowed to Single.
    ''' </summary>
    Friend Function ConnectExcelMain(ByRef obj As Object) As Boolean
        Dim frm As System.Windows.Forms.Form
        Dim settings As ConnectionSettings
        Dim paramJson As String = obj.InitParams
        settings = New ConnectionSettings With {
            .Connection = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.conn = CType(Nothing, CESTypeConnState)}).conn,
            .AppPath = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.appPath = ""}).appPath,
            .CmdXml = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.cmdxml = ""}).cmdxml,
            .Scax = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.scax = ""}).scax,
            .XlFormat = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.xlformat = 1}).xlformat,
            .XlHost = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.xlhost = 0}).xlhost,
            .UseDpi = Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.useDpi = False}).useDpi,
            .Dpi = CSng(Newtonsoft.Json.JsonConvert.DeserializeAnonymousType(paramJson, New With {.fDpi = 1.0R}).fDpi)
        }

        SharedState.ConnectionState = settings.Connection
        SharedState.XlMain = New ESClient10.ESXlMain(obj)

        ' Init receives the parsed settings plus m_oOperator. IsConnected is raised only after
        ' Init returns, so an Init that throws leaves the host marked disconnected and the
        ' exception reaches the caller.
        SharedState.XlMain.Init(settings.Connection, settings.CmdXml, settings.Scax, settings.XlHost, settings.XlFormat, settings.AppPath, settings.UseDpi, settings.Dpi, m_oOperator)
        ExcelHost.IsConnected = True

        ' Gives the connection object the client operator created in the constructor.
        obj.SetExcelOpt(m_oESPublicFunc)

        System.Windows.Forms.Application.EnableVisualStyles()
        frm = New System.Windows.Forms.Form()

        ' Stores on ESXlMain the synchronization context that is current on the thread running
        ' this method.
        SharedState.XlMain.SyncContext = System.Threading.SynchronizationContext.Current

        ' The login state comes from ESXlMain's properties after Init, and the menus are refreshed
        ' from it. The view options follow, with HideEditBox passed negated.
        m_oOperator.SetLoginState(SharedState.XlMain.TabVisible, SharedState.XlMain.Security, True, SharedState.XlMain.IsDesigner, SharedState.XlMain.TmpLists, SharedState.XlMain.CaseLists, SharedState.XlMain.ShortCutLists)
        ' 创始化控件状态
        Call m_oOperator.RefreshMenuState()
        m_oOperator.ApplyViewOptions(SharedState.XlMain.MoveDirect, SharedState.XlMain.StatusBar, SharedState.XlMain.HideEditBox = False)

        ' Loads the ESFunc10 .xla add-in; FreeAftLogout unloads the same one.
        m_oOperator.LoadAddIn("ESFunc10", "xla")
        ' The temporary book from LaunchLoginProcess is closed here. Because m_bLibOpened is still
        ' False at this point, WorkbookBeforeClose returns at once and lets Excel close it.
        If m_bWillCloseTmpApp = True Then
            m_bWillCloseTmpApp = False
            ' close tmp workbook
            If m_oApp.Workbooks.Count > 0 Then
                Call m_oApp.Workbooks.Item(1).Close()
            End If
        End If
        ' The menus of the book that is active at login, as its activation gives them.
        If m_oApp.ActiveWorkbook Is Nothing Then
            SharedState.XlMain.OnWorkbookActivate("", "")
        Else
            SharedState.XlMain.OnWorkbookActivate(m_oApp.ActiveWorkbook.FullName, m_oApp.ActiveWorkbook.Name)
        End If
        ConnectExcelMain = True

        ' Set last, so Excel events raised during the setup above, such as the temporary book
        ' closing, pass through the gated handlers untouched.
        m_bLibOpened = True
    End Function

    ''' <summary>
    ''' Compares the current session with a server, port, database and login; the text fields are
    ''' compared without regard to case. For a local-host session the server name is not compared,
    ''' so ("X", 8080, "db", "u") matches any server as long as port, database and login agree.
    ''' Returns False when no session is open or on error.
    ''' </summary>
    Public Function IsSameConnection(ByVal strServer As String, ByVal strProt As Integer, ByVal strDB As String, ByVal strLogin As String) As Boolean
        Try
            If m_bLibOpened = True AndAlso Not SharedState.XlMain Is Nothing Then
                If SharedState.XlMain.IsLocalHost Then
                    If SharedState.XlMain.Port <> strProt OrElse UCase(SharedState.XlMain.DB) <> UCase(strDB) OrElse UCase(SharedState.XlMain.UserLogin) <> UCase(strLogin) Then
                        Return False
                    End If
                Else
                    If UCase(SharedState.XlMain.Server) <> UCase(strServer) OrElse SharedState.XlMain.Port <> strProt OrElse UCase(SharedState.XlMain.DB) <> UCase(strDB) OrElse UCase(SharedState.XlMain.UserLogin) <> UCase(strLogin) Then
                        Return False
                    End If
                End If
                Return True
            End If

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
        Return False
    End Function

    Friend Sub GetRibbonControlState(ByVal control As IRibbonControl, ByRef bVisible As Boolean)
        ' Leaves bVisible as the caller passed it while no session is open; only an open session
        ' lets the operator decide.
        If m_bLibOpened = False Then Exit Sub

        Call m_oOperator.GetControlVisible(control, bVisible)
    End Sub

    ''' <summary>
    ''' Runs a ribbon or menu command through its node in the custom UI table. Shape and picture
    ''' variants share a node with the plain id: "Menu_Shape_12" and "Menu_Picture_12" both become
    ''' "Menu_12". A node whose Visible attribute is false is ignored, and an id with no node throws
    ''' inside the Try and is swallowed.
    ''' </summary>
    Friend Sub ClickMenuItem(ByVal nMenuPara As String, Optional ByVal strOp As String = "", Optional ByVal nPara As Integer = 0)
        Try
            If m_bLibOpened = False Then Exit Try
            If nMenuPara.Contains("_Shape_") OrElse nMenuPara.Contains("_Picture_") Then
                nMenuPara = nMenuPara.Replace("_Shape_", "_").Replace("_Picture_", "_")
            End If

            Dim Node As XmlElement = ESClient10.CustomUIState.getNode(nMenuPara)
            Dim bIsVisible As Boolean = Node.GetAttribute("Visible")
            If bIsVisible = False Then Exit Try
            Dim bEditMode As Boolean = True
            ' These six ids run with edit mode off and every other id runs with it on; the choice
            ' is handed to the operator before the click.
            If ESClient10.PubFunc.ItemExists(nMenuPara, "Menu_22,Menu_23,Menu_41,Menu_42,Menu_47,Menu_48", ",") Then
                bEditMode = False
            End If
            m_oOperator.ProcInEditMode(bEditMode)
            Dim MyHwnd As Integer = 0
            ' Only the clear-all-data command under WPS remembers the operator's window handle, so
            ' that focus can be pulled back to it afterwards.
            Dim bIsShowForm As Boolean = CInt(Node.GetAttribute("MenuPara")) = CESEnum_MenuPara.ClearAllData AndAlso ExcelHost.IsWps
            If bIsShowForm Then MyHwnd = m_oOperator.MyHwnd()

            ' RuleShow has its own entry point; every other MenuPara value goes through ButonClick
            ' with the optional strOp and nPara.
            If CInt(Node.GetAttribute("MenuPara")) = CESEnum_MenuPara.RuleShow Then
                SharedState.XlMain.ShowRules()
            Else
                SharedState.XlMain.ButonClick(CInt(Node.GetAttribute("MenuPara")), strOp, nPara)
            End If

            If bIsShowForm Then
                Dim hwndFo As IntPtr = ESClient10.NativeMethods.GetForegroundWindow()
                ' Brings the remembered window forward only if another window became the
                ' foreground window during the command.
                If CType(MyHwnd, IntPtr) <> hwndFo Then SetForegroundWindowForWPS(MyHwnd)
            End If
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shortcut entries reuse the new-case path with the shortcut flag set.
    ''' </summary>
    Friend Sub OnShortCutClick(ByVal XX As String)
        ProcessNewCase(XX, True)
    End Sub

    ''' <summary>
    ''' Applies a rule using the node's ruleId, Label and ruleType; a missing node or an empty
    ''' ruleId does nothing. Unlike most entry points, every error, COM ones included, is shown in a
    ''' message box and does not log out.
    ''' </summary>
    Friend Sub OnRuleCutClick(ByVal XX As String)
        Try
            If m_bLibOpened = False Then Exit Try
            Dim Node As XmlElement = ESClient10.CustomUIState.getNode(XX)
            If Node Is Nothing Then Exit Try
            Dim ruleId As String = Node.GetAttribute("ruleId")
            If String.IsNullOrEmpty(ruleId) Then Exit Try
            Dim ruleType As String = Node.GetAttribute("ruleType")
            Dim Label As String = Node.GetAttribute("Label")
            SharedState.XlMain.RuleCutApply(ruleId, Label, ruleType)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies an operation group named by the node's grpId; a missing node or an empty grpId does
    ''' nothing, and errors go to a message box.
    ''' </summary>
    Friend Sub OnOpGrpClick(ByVal XX As String)
        Try
            If m_bLibOpened = False Then Exit Try
            Dim Node As XmlElement = ESClient10.CustomUIState.getNode(XX)
            If Node Is Nothing Then Exit Try
            Dim grpId As String = Node.GetAttribute("grpId")
            If String.IsNullOrEmpty(grpId) Then Exit Try

            Dim Label As String = Node.GetAttribute("Label")
            SharedState.XlMain.OpGrpApply(grpId)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Menu entry for a new case; it takes the same path as a shortcut, but with the flag off.
    ''' </summary>
    Friend Sub OnNewCaseClick(ByVal XX As String)
        ProcessNewCase(XX, False)
    End Sub

    ''' <summary>
    ''' Both new-case entry points end here. A missing node or an empty rtId does nothing; otherwise
    ''' NewCase gets the id, the label and whether the request came from a shortcut.
    ''' </summary>
    Private Sub ProcessNewCase(ByVal XX As String, ByVal bshortCut As Boolean)
        Try
            If m_bLibOpened = False Then Exit Try
            Dim Node As XmlElement = ESClient10.CustomUIState.getNode(XX)

            If Node Is Nothing Then Exit Try
            Dim rtId As String = Node.GetAttribute("rtId")
            If String.IsNullOrEmpty(rtId) Then Exit Try

            Dim Label As String = Node.GetAttribute("Label")
            SharedState.XlMain.NewCase(rtId, Label, bshortCut)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Templates are identified by the node's rtId attribute, like new cases; an empty id stops
    ''' before pOpenTmp is called.
    ''' </summary>
    Friend Sub OnOpenTmpClick(ByVal XX As String)
        Try
            If m_bLibOpened = False Then Exit Try
            Dim Node As XmlElement = ESClient10.CustomUIState.getNode(XX)
            If Node Is Nothing Then Exit Try
            Dim iTmplId As String = Node.GetAttribute("rtId")
            Dim Label As String = Node.GetAttribute("Label")
            Node = Nothing
            If iTmplId.Length = 0 Then Exit Try
            pOpenTmp(iTmplId, Label)

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Defaults to True, meaning not a case book, when no session is open or when the check throws.
    ''' </summary>
    Friend Function IsNotCaseBookSafe(ByVal tmpFileName As String) As Boolean
        Try
            If m_bLibOpened = False Then Exit Try

            Return SharedState.XlMain.IsNotCaseBook(tmpFileName)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Forwards to DealWi while a session is open, passing -1 as the third argument.
    ''' </summary>
    Friend Sub DealWithItem(ByVal strAdditional As String, ByVal Label_type As String)
        Try
            If m_bLibOpened = False Then Exit Try

            SharedState.XlMain.DealWi(strAdditional, Label_type, -1)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' When any of sheet, row or column is 0, all three are replaced by the active sheet and the
    ''' active cell. For example, AddLink(s, 2, 5, 0) acts on the active cell of the active sheet,
    ''' not on sheet 2. Works only in a case book.
    ''' </summary>
    Friend Sub AddLink(ByVal strAdditional As String, Optional ByVal iSheetIndex As Integer = 0, Optional ByVal iRow As Integer = 0, Optional ByVal iCol As Integer = 0)
        Try
            If CanOperate(True) = False Then Exit Try
            If iSheetIndex = 0 OrElse iRow = 0 OrElse iCol = 0 Then
                ' TryCast gives Nothing when the active sheet is not a worksheet; reading Index
                ' then throws into the generic catch, so nothing is added.
                iSheetIndex = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet).Index
                With ExcelHost.ExcelApplication.ActiveCell
                    iRow = .Row
                    iCol = .Column
                End With
            End If

            SharedState.XlMain.AddLink(strAdditional, iSheetIndex, iRow, iCol)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same position defaulting as AddLink, then the call goes to AddPicture.
    ''' </summary>
    Friend Sub AddPicture(ByVal strAdditional As String, Optional ByVal iSheetIndex As Integer = 0, Optional ByVal iRow As Integer = 0, Optional ByVal iCol As Integer = 0)

        Try
            If CanOperate(True) = False Then Exit Try
            If iSheetIndex = 0 OrElse iRow = 0 OrElse iCol = 0 Then
                iSheetIndex = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet).Index
                With ExcelHost.ExcelApplication.ActiveCell
                    iRow = .Row
                    iCol = .Column
                End With
            End If
            SharedState.XlMain.AddPicture(strAdditional, iSheetIndex, iRow, iCol)

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 保存案卷
    ''' </summary>
    ''' <returns></returns>
    Friend Function SaveCase(ByVal bForDlg As Boolean, ByVal bQuiet As Boolean, ByVal bWithNfsData As Boolean, ByVal bIsExscFldReadonly As Boolean, ByRef m_ErrMsg As String) As Boolean
        Try
            If CanOperate(True) = False Then Exit Try
            ' Forwards the four flags, the error text by reference and a fixed False as the last
            ' argument. A COM failure logs out and returns False without setting m_ErrMsg; other
            ' errors set it.
            Return SharedState.XlMain.SaveCase(bForDlg, bQuiet, bWithNfsData, bIsExscFldReadonly, m_ErrMsg, False)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
            m_ErrMsg = excep1.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Case books only; the query string goes to ExecQuery unchanged.
    ''' </summary>
    Friend Sub RunQuery(ByVal sRs As String)
        Try
            If CanOperate(True) = False Then Exit Try

            SharedState.XlMain.ExecQuery(sRs)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    Friend Sub PopUpTree(ByVal dbIdString As String)
        Try
            If CanOperate(True) = False Then Exit Try

            SharedState.XlMain.PopTree(dbIdString)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks only m_bLibOpened, not the book type, so it runs in a session whatever book is
    ''' active.
    ''' </summary>
    Friend Function CreateWordReport(ByVal strTmp As String, ByVal nFmt As Integer) As Boolean
        Try
            If m_bLibOpened = False Then Exit Try
            Return SharedState.XlMain.NewWordReport(strTmp, nFmt)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
        Return False

    End Function

    ''' <summary>
    ''' Case books only; the key and value go to AddWordParam.
    ''' </summary>
    Friend Sub AddWordParameter(ByVal Key As String, ByVal vValue As Object)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.AddWordParam(Key, vValue)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Checks only the session flag, like CreateWordReport, so it runs whatever book is active.
    ''' </summary>
    Friend Function CreateReport(ByVal strTmp As String, ByVal bNew As Boolean, ByVal nFmt As Integer) As Boolean
        Try
            If m_bLibOpened = False Then Exit Try

            Return SharedState.XlMain.NewReport(strTmp, bNew, nFmt)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' bAdd defaults to True and is passed through as is.
    ''' </summary>
    Friend Sub AddInitialData(ByVal Key As String, ByVal vValue As Object, Optional ByVal bAdd As Boolean = True)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.AddInitData(Key, vValue, bAdd)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False, meaning not locked, both outside a case book and on error.
    ''' </summary>
    Friend Function IsLocked() As Boolean
        Try
            If CanOperate(True) = False Then Exit Try

            Return SharedState.XlMain.GetLockState()
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Looks up a named field's address and extent through GetFieldAddress. Returns True only when
    ''' the lookup succeeds and reports a sheet index above 0. When that sheet is not the active
    ''' one, the sheet name and a dot are put in front: $B$3 on a sheet named Data, while another
    ''' sheet is active, becomes Data.$B$3.
    ''' </summary>
    Friend Function ResolveFieldAddress(ByVal strName As String,
                                        Optional ByRef strAddress As String = "",
                                        Optional ByRef iStartRow As Integer = -1,
                                        Optional ByRef iStartCol As Integer = -1,
                                        Optional ByRef iRowCount As Integer = -1,
                                        Optional ByRef iColCount As Integer = -1) As Boolean
        Try
            If m_bLibOpened = False Then Exit Try

            Dim iSheet As Integer = -1
            ResolveFieldAddress = SharedState.XlMain.GetFieldAddress(strName, strAddress, iStartRow, iStartCol, iRowCount, iColCount, iSheet)
            ' A successful lookup with a sheet index of 0 or less still ends in False, even though
            ' the ByRef outputs are already filled.
            If ResolveFieldAddress = False OrElse iSheet <= 0 Then Exit Try

            If TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet).Index <> iSheet Then
                strAddress = TryCast(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Item(iSheet), Worksheet).Name & "." & strAddress
            End If
            Return True
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Case books only; the expression is passed as is and its Boolean result is returned.
    ''' </summary>
    Friend Function RunUpdate(ByVal strSynExp As String) As Boolean
        Try
            If CanOperate(True) = False Then Exit Try

            Return SharedState.XlMain.ExecUpdate(strSynExp)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' InsertCellsDown and InsertCellsRight share InsertRow and differ only in the leading code, 2
    ''' for down and 3 for right; DeleteCellsUp and DeleteCellsLeft do the same with DeleteRC.
    ''' </summary>
    Friend Sub InsertCellsDown(ByVal rowNum As Integer, ByVal start As Integer, ByVal end1 As Integer)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.InsertRow(2, rowNum, start, end1)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    Friend Sub InsertCellsRight(ByVal rowNum As Integer, ByVal start As Integer, ByVal end1 As Integer)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.InsertRow(3, rowNum, start, end1)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    Friend Sub DeleteCellsUp(ByVal rowNum As Integer, ByVal start As Integer, ByVal end1 As Integer)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.DeleteRC(2, rowNum, start, end1)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    Friend Sub DeleteCellsLeft(ByVal rowNum As Integer, ByVal start As Integer, ByVal end1 As Integer)
        Try
            If CanOperate(True) = False Then Exit Try
            SharedState.XlMain.DeleteRC(3, rowNum, start, end1)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the session flag; an omitted password is passed as an empty string.
    ''' </summary>
    Friend Function ProtectBook(Optional ByVal strPassword As String = "") As Boolean
        Try
            If m_bLibOpened = False Then Exit Try

            Return SharedState.XlMain.ProtectBook(strPassword)

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Passes False as the second UnProtectBook argument.
    ''' </summary>
    Friend Function UnprotectBook(Optional ByVal strPassword As String = "") As Boolean
        Try
            If m_bLibOpened = False Then Exit Try

            Return SharedState.XlMain.UnProtectBook(strPassword, False)

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills strValue through ReturnWi_VBA in a case book; outside one it leaves strValue unchanged
    ''' and returns False.
    ''' </summary>
    Friend Function GetWiFromVba(Optional ByRef strValue As String = "") As Boolean
        Try
            If CanOperate(True) = False Then Exit Try

            Return SharedState.XlMain.ReturnWi_VBA(strValue)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' bQuiet is passed on; nothing is printed outside a case book.
    ''' </summary>
    Public Sub PrintReport(Optional ByVal bQuiet As Boolean = False)
        Try
            If CanOperate(True) = False Then Exit Try

            SharedState.XlMain.PrintReport(bQuiet)

        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Has no gate. With no session, the call on a Nothing XlMain throws, the error is swallowed,
    ''' and the function returns its default False with nType and bChange untouched.
    ''' </summary>
    Public Function GetState(ByRef nType As Integer, ByRef bChange As Boolean) As Boolean
        Try
            GetState = SharedState.XlMain.GetState(nType, bChange)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Function

    ''' <summary>
    ''' Has no gate or handler, so any exception, including one from a missing session, reaches the
    ''' caller.
    ''' </summary>
    Public Sub SaveLocalCopy(ByVal strCache As String)
        SharedState.XlMain.SaveLocal(strCache)
    End Sub

    ''' <summary>
    ''' Has no gate; without a session the call throws and is ignored.
    ''' </summary>
    Friend Sub PastePicture()
        Try
            SharedState.XlMain.PastePicFromClipboard()
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    Friend Sub HandleCtrlV()
        Try
            SharedState.XlMain.OnCtrlV()
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reached only from OnOpenTmpClick, after the session and id checks there.
    ''' </summary>
    Private Sub pOpenTmp(ByVal strTmpId As String, ByVal Label As String)
        Try
            SharedState.XlMain.OpenTmp(strTmpId, Label)
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the operator raises OnPasteVOnly; ignored while no session is open.
    ''' </summary>
    Private Sub FormatPasteVOnly() Handles m_oOperator.OnPasteVOnly
        If m_bLibOpened = False Then Exit Sub
        Try
            SharedState.XlMain.OnPasteVOnly()
        Catch excep As COMException
            m_oOperator.logout()
        Catch excep1 As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs when the operator raises afterLogout. Clearing XlMain and m_bLibOpened closes every
    ''' gate above, so later events and calls are ignored until the next ConnectExcelMain. The menus
    ''' go back to their logged-out state, and the ESFunc10 add-in loaded at connect is unloaded.
    ''' </summary>
    Private Sub FreeAftLogout() Handles m_oOperator.afterLogout
        SharedState.XlMain = Nothing
        m_bLibOpened = False
        ExcelHost.IsConnected = False
        m_oOperator.ResetMenuState()
        m_oOperator.UnloadAddIn("ESFunc10", "xla")
    End Sub
#End Region

    ''' <summary>
    ''' Dispatches a menu id by its node's onAction attribute, using Button_Click when the attribute
    ''' is absent. Login, help and about work without a session; the template, new-case and shortcut
    ''' actions check the session themselves; anything else goes to ClickMenuItem. An id with no
    ''' node does nothing, and all exceptions are swallowed.
    ''' </summary>
    Private Sub m_oOperator_ButtonClick(ByVal strMenuId As String) Handles m_oOperator.ButtonClick
        Dim Node As XmlElement
        Dim strAction As String
        Try
            Node = ESClient10.CustomUIState.getNode(strMenuId)
            If Node Is Nothing Then Return
            strAction = "Button_Click"
            If Node.Attributes.GetNamedItem("onAction") IsNot Nothing Then
                strAction = Node.GetAttribute("onAction")
            End If
            Select Case strAction
                Case "login_Click"
                    LaunchLoginProcess()
                Case "Help_Click"
                    ShowHelp()
                Case "About_Click"
                    ShowAboutDialog()
                Case "openTmp_Click"
                    OnOpenTmpClick(strMenuId)
                Case "newCase_Click"
                    OnNewCaseClick(strMenuId)
                Case "shortCut_Click"
                    OnShortCutClick(strMenuId)
                Case Else
                    ' Edit mode is switched on first and then read back. If the operator still
                    ' reports it, the click is handed to XlMain.Invoke as a delegate; otherwise it
                    ' runs inline.
                    m_oOperator.ProcInEditMode(True)
                    If m_oOperator.InEditMode() Then
                        SharedState.XlMain.Invoke(Sub() ClickMenuItem(strMenuId, "", 0), Nothing, False)
                    Else
                        ClickMenuItem(strMenuId, "", 0)
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Case books only. OnSheetActivate is called only under Microsoft Excel and only for
    ''' worksheets. The new sheet's active cell then goes through the selection path with bActivate
    ''' True.
    ''' </summary>
    Private Sub m_oApp_SheetActivate(ByVal Sh As Object) Handles m_oApp.SheetActivate
        Try
            If CanOperate(True) = False Then Return
            If ExcelHost.IsMsExcel AndAlso TypeOf Sh Is Worksheet Then
                SharedState.XlMain.OnSheetActivate(CInt(Sh.Index))
            End If
            HandleSelectionChange(Sh, ExcelHost.ExcelApplication.ActiveCell, True)
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        End Try
    End Sub

    ''' <summary>
    ''' Converts the target to inclusive bounds: B2:D5 gives start row 2, column 2, end row 5,
    ''' column 4. Only worksheets of case books are passed on, with alerts off during the call.
    ''' Finally turns alerts back on in every path, early returns included. COM errors here are
    ''' dropped without logout.
    ''' </summary>
    Private Sub m_oApp_SheetBeforeDoubleClick(ByVal Sh As Object, ByVal Target As Range, ByRef Cancel As Boolean) Handles m_oApp.SheetBeforeDoubleClick
        Try
            If CanOperate(True) = False Then Return
            If Not TypeOf Sh Is Worksheet Then Return
            If ESClient10.CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Dim iStartCol, iEndCol As Integer
                Dim iStartRow As Integer = Target.Row
                iStartCol = Target.Column
                Dim iEndRow As Integer = iStartRow + Target.Rows.Count - 1
                iEndCol = iStartCol + Target.Columns.Count - 1
                m_oApp.DisplayAlerts = False
                SharedState.XlMain.SheetBeforeDoubleClick(CType(Sh, Worksheet).Index, iStartRow, iStartCol, iEndRow, iEndCol)
            End If
        Catch excep As COMException
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Passes Sh, Target and the Cancel flag as received straight to ESXlMain; errors are ignored.
    ''' </summary>
    Private Sub m_oApp_SheetBeforeRightClick(ByVal Sh As Object, ByVal Target As Range, ByRef Cancel As Boolean) Handles m_oApp.SheetBeforeRightClick
        Try
            If CanOperate(True) = False Then Return
            SharedState.XlMain.SheetBeforeRightClick(Sh, Target, Cancel)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Widens the changed range to whole merged areas at both corners before reporting it. For
    ''' example, typing into C3 inside merged B2:D4 gives start (2,2) from the first cell's merge
    ''' area and end row 2+3-1=4, column 2+3-1=4. bSameMergeArea is True when the first and last
    ''' cells of the widened range lie in one merge area, as here; a single unmerged cell also gives
    ''' True.
    ''' </summary>
    Private Sub m_oApp_SheetChange(ByVal Sh As Object, ByVal Target As Range) Handles m_oApp.SheetChange
        Try
            If CanOperate(True) = False Then Return
            Dim bSameMergeArea As Boolean
            Dim iStartCol, iEndCol, iStartRow, iEndRow As Integer
            Dim rng As Range = TryCast(Target.Cells(1, 1), Range).MergeArea
            iStartRow = rng.Row
            iStartCol = rng.Column
            rng = TryCast(Target.Cells(Target.Rows.Count, Target.Columns.Count), Range).MergeArea
            iEndRow = rng.Row + rng.Rows.Count - 1
            iEndCol = rng.Column + rng.Columns.Count - 1
            Dim oSheet As Worksheet = TryCast(Sh, Worksheet)
            rng = oSheet.Range(oSheet.Cells(iStartRow, iStartCol), oSheet.Cells(iEndRow, iEndCol))
            bSameMergeArea = LCase(TryCast(rng.Cells(1, 1), Range).MergeArea.Address(, , XlReferenceStyle.xlA1)) = LCase(TryCast(rng.Cells(rng.Rows.Count, rng.Columns.Count), Range).MergeArea.Address(, , XlReferenceStyle.xlA1))
            SharedState.XlMain.SheetChange(oSheet.Index, iStartRow, iStartCol, iEndRow, iEndCol, bSameMergeArea)
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        End Try
    End Sub

    ''' <summary>
    ''' Only hyperlinks with an empty Address are handled; links with an address are left to Excel.
    ''' The active cell, not the link's own range, supplies the row and column. The call runs
    ''' through XlMain.Invoke with alerts off until Finally.
    ''' </summary>
    Private Sub m_oApp_SheetFollowHyperlink(ByVal Sh As Object, ByVal Target As Hyperlink) Handles m_oApp.SheetFollowHyperlink
        Try
            Dim iCol, iRow As Integer
            If CanOperate(True) = False Then Return
            If Len(Target.Address) > 0 Then Return
            Dim rngActive As Range = ExcelHost.ExcelApplication.ActiveCell
            iRow = rngActive.Row
            iCol = rngActive.Column
            m_oApp.DisplayAlerts = False
            Dim strBookName As String = m_oOperator.ActiveWorkbookName
            SharedState.XlMain.Invoke(Sub() SharedState.XlMain.SheetFollowHyperlink(CType(Sh, Worksheet).Index, iRow, iCol, False), Nothing, False)
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' The weaker CanOperate(False) gate is used so that template books also reach
    ''' HandleSelectionChange; its case-book part is gated again inside.
    ''' </summary>
    Private Sub m_oApp_SheetSelectionChange(ByVal Sh As Object, ByVal Target As Range) Handles m_oApp.SheetSelectionChange
        If CanOperate(False) = False Then Exit Sub
        HandleSelectionChange(Sh, Target, False)
    End Sub

    ''' <summary>
    ''' Shared by selection changes and sheet activation. In a template book, the
    ''' attach-action-field and field-property items are switched off and then switched back on only
    ''' through the check on the target's Name. A selection with no name throws inside the inner Try
    ''' and leaves them off. Both controls are invalidated either way. In a case book, the inclusive
    ''' bounds and the Locked state of the first cell go to SelectionChange.
    ''' </summary>
    Private Sub HandleSelectionChange(ByVal Sh As Object, ByVal Target As Range, ByVal bActivate As Boolean)
        Try
            ' Returns quietly when the Excel object no longer answers COM calls.
            If Not IsAppAvailable() Then Return
            If ESClient10.CustomUIState.BookType = CESEnum_BookType.BkTmp Then
                Try
                    SharedState.[Operator].CustomUIMenuState(CESEnum_MenuPara.AttachActionFld, False)
                    SharedState.[Operator].CustomUIMenuState(CESEnum_MenuPara.FldProp, False)
                    Dim oName As Name = CType(Target.Name, Name)
                    If Not oName.Name.IndexOf("_ESF") Then
                        SharedState.[Operator].CustomUIMenuState(CESEnum_MenuPara.AttachActionFld, True)
                        SharedState.[Operator].CustomUIMenuState(CESEnum_MenuPara.FldProp, True)
                    End If
                Catch ex As Exception
                End Try
                SharedState.[Operator].invalidateControl(CESEnum_MenuPara.AttachActionFld)
                SharedState.[Operator].invalidateControl(CESEnum_MenuPara.FldProp)
            End If
            ' This second gate stops template books here, after their menu update.
            If CanOperate(True) = False Then Return
            If Not TypeOf Sh Is Worksheet Then Return
            If ESClient10.CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Dim bLocked As Boolean
                Dim iStartCol, iEndCol As Integer
                Dim iStartRow As Integer = Target.Row
                iStartCol = Target.Column
                Dim iEndRow As Integer = iStartRow + Target.Rows.Count - 1
                iEndCol = iStartCol + Target.Columns.Count - 1
                bLocked = CBool(CType(Target.Cells(1, 1), Range).Locked)
                m_oApp.DisplayAlerts = False
                SharedState.XlMain.SelectionChange(CType(Sh, Worksheet).Index, iStartRow, iStartCol, iEndRow, iEndCol, bLocked, bActivate)
            End If
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Probes the COM connection by writing DisplayAlerts twice; a COMException means Excel cannot
    ''' be reached. A successful probe leaves alerts on, and exceptions other than COM ones are not
    ''' caught here.
    ''' </summary>
    Private Function IsAppAvailable() As Boolean
        Try
            m_oApp.DisplayAlerts = False
            m_oApp.DisplayAlerts = True
            IsAppAvailable = True
        Catch excep As COMException
            IsAppAvailable = False
        End Try
    End Function

    ''' <summary>
    ''' While a session is open, reports the activated book's full name and name to
    ''' OnWorkbookActivate; a Nothing Wb is reported with empty names. If the whole sheet is
    ''' selected, given as $1:$65536 or $1:$1048576 (all rows at the two sheet sizes Excel uses),
    ''' the selection is narrowed to the first cell for the call and reselected in Finally.
    ''' </summary>
    Private Sub m_oApp_WorkbookActivate(ByVal Wb As Workbook) Handles m_oApp.WorkbookActivate
        If m_bLibOpened = False Then Exit Sub
        If SharedState.XlMain Is Nothing Then Exit Sub
        Dim bAllSelected As Boolean = False
        Try
            bAllSelected = m_oOperator.selection = "$1:$65536" OrElse m_oOperator.selection = "$1:$1048576"
        Catch ex As Exception
        End Try
        Dim strFullName, strName As String
        If bAllSelected Then
            m_oApp.ActiveSheet.Cells(1).select()
        End If
        Try
            strFullName = ""
            strName = ""
            If Wb IsNot Nothing Then
                strFullName = Wb.FullName
                strName = Wb.Name
            End If
            SharedState.XlMain.OnWorkbookActivate(strFullName, strName)
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        Finally
            If bAllSelected Then
                m_oApp.ActiveSheet.Cells.select()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Takes over the closing of books that ESXlMain tracks through FileInBooks. Books it does not
    ''' track, a close already cancelled, and closes while the host is quitting are left to Excel.
    ''' For a tracked book, Excel's close is cancelled and this method drives the close: an unsaved
    ''' book goes to OnClose through Invoke, and a saved one goes to CloseBook without saving.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean) Handles m_oApp.WorkbookBeforeClose
        Dim bIsCaseBook As Boolean
        Dim strBookFullName As String
        If Cancel Then Exit Sub
        If Wb Is Nothing Then Exit Sub
        If m_bLibOpened = False Then Exit Sub
        If SharedState.XlMain Is Nothing Then Exit Sub
        Dim bInBooks As Boolean = False
        If m_bLibOpened Then
            Try
                strBookFullName = Wb.FullName
                ' A failure here leaves bInBooks False, so the method returns and Excel closes the
                ' book normally.
                bIsCaseBook = Not SharedState.XlMain.IsNotCaseBook(Wb.FullName)
                bInBooks = SharedState.XlMain.FileInBooks(Wb.FullName)
            Catch excep As COMException
                m_oOperator.logout()
            Catch ex As Exception
            End Try
        End If
        If Not bInBooks Then Exit Sub
        If bInBooks Then
            If ExcelHost.IsQuitting Then Exit Sub
            If Not ExcelHost.ExcelApplication.ScreenUpdating Then
                ExcelHost.ExcelApplication.ScreenUpdating = True
            End If
            ' Non-modal windows tied to a non-case book are closed before the book itself.
            If Not bIsCaseBook Then
                SharedState.XlMain.CloseNonModalWnd(Wb.FullName)
            End If
            ' From here on Excel's own close is cancelled; the book is closed, if at all, by the
            ' steps below.
            Cancel = True
            If Not Wb.Saved Then
                Try
                    m_oApp.DisplayAlerts = False
                    ' Three of the four branches defer OnClose through Invoke with a 500 ms pause
                    ' and True as the last argument. Only Microsoft Excel with one window, on a
                    ' build not newer than 16.0.16026, calls it through Invoke with no pause and
                    ' False.
                    If ExcelHost.FullCalcOnStart Then
                        SharedState.XlMain.Invoke(Sub()
                                                      Thread.Sleep(500)
                                                      SharedState.XlMain.OnClose(Wb.FullName)
                                                  End Sub, Nothing, True)
                    ElseIf ExcelHost.IsMsExcel AndAlso ExcelHost.ExcelApplication.Windows.Count = 1 Then
                        If OfficeAddInHelper.IsNewerVersion("16.0.16026") Then
                            SharedState.XlMain.Invoke(Sub()
                                                          Thread.Sleep(500)
                                                          SharedState.XlMain.OnClose(Wb.FullName)
                                                      End Sub, Nothing, True)
                        Else
                            SharedState.XlMain.Invoke(Sub() SharedState.XlMain.OnClose(Wb.FullName), Nothing, False)
                        End If
                    Else
                        SharedState.XlMain.Invoke(Sub()
                                                      Thread.Sleep(500)
                                                      SharedState.XlMain.OnClose(Wb.FullName)
                                                  End Sub, Nothing, True)
                    End If
                Catch excep As COMException
                    m_oOperator.logout()
                Catch ex As Exception
                Finally
                    m_oApp.DisplayAlerts = True
                End Try
            Else
                CloseBook(Wb.FullName, False, False)
            End If
            ' After the close attempt the book is looked up again. If ESXlMain no longer tracks it
            ' but Excel still has it open, it is closed without saving through Invoke. For a case
            ' book, its whole containing folder is also deleted, and delete errors are ignored.
            ExcelHost.ExcelApplication.Application.ScreenUpdating = True
            bInBooks = SharedState.XlMain.FileInBooks(strBookFullName)
            If Not bInBooks Then
                Dim oBook As Workbook
                Dim bFound As Boolean = False
                ' oBook keeps the matching workbook after Exit For, and that is the book the
                ' delegate below closes.
                For Each oBook In m_oApp.Workbooks
                    If oBook.FullName = strBookFullName Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound Then
                    SharedState.XlMain.Invoke(Sub()
                                                  oBook.Close(False)
                                                  If bIsCaseBook AndAlso My.Computer.FileSystem.DirectoryExists(Path.GetDirectoryName(strBookFullName)) Then
                                                      Try
                                                          My.Computer.FileSystem.DeleteDirectory(Path.GetDirectoryName(strBookFullName), FileIO.DeleteDirectoryOption.DeleteAllContents)
                                                      Catch ex As Exception
                                                      End Try
                                                  End If
                                              End Sub, Nothing, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes through the operator first, with the given save flag and cancel reference, then calls
    ''' AfterClose on ESXlMain with the book's full name.
    ''' </summary>
    Private Sub CloseBook(ByVal strFullName As String, Optional ByVal bSave As Boolean = True, Optional ByRef bCancel As Boolean = False)
        m_oOperator.CloseBook(bSave, bCancel, "")
        Try
            SharedState.XlMain.AfterClose(strFullName)
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For case books, printing is cancelled with a message when printing is disabled or when
    ''' CheckPrintTimes returns False. Otherwise AfterPrint is called from this before-print event
    ''' and Excel goes on printing. IsPassEvent lets the operator skip all of these checks.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforePrint(ByVal Wb As Workbook, ByRef Cancel As Boolean) Handles m_oApp.WorkbookBeforePrint
        Try
            If CanOperate(True) = False Then Return
            If m_oOperator.IsPassEvent Then Return
            Dim bPrintEnabled As Boolean = ESClient10.CustomUIState.PrintEnabled
            If Not bPrintEnabled Then
                Cancel = True
                ExcelHost.ShowMsg(ESClient10.ResourceExternal.LoadResString("R24549"), "ESClient10 AddIn")
                Return
            End If
            If Not SharedState.XlMain.CheckPrintTimes() Then
                Cancel = True
                ExcelHost.ShowMsg(ESClient10.ResourceExternal.LoadResString("R27731", "已经超过了打印次数的限制。"), "ESClient10 AddIn")
                Return
            End If
            SharedState.XlMain.AfterPrint()
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gated by the session and any book type. Under Microsoft Excel, Save As on a case book is
    ''' cancelled with no message. Under other hosts, a case book's native save is cancelled before
    ''' OnSave runs. OnSave receives the Cancel flag, and screen updating is switched back on
    ''' whenever the flag is set after it.
    ''' </summary>
    Private Sub m_oApp_WorkbookBeforeSave(ByVal Wb As Workbook, ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles m_oApp.WorkbookBeforeSave
        Try
            If Not CanOperate() Then Return
            If Cancel Then Return
            If Wb Is Nothing Then Return
            If SaveAsUI AndAlso ExcelHost.IsMsExcel AndAlso ESClient10.CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Cancel = True
                Return
            End If
            m_oApp.DisplayAlerts = False
            If Not ExcelHost.IsMsExcel AndAlso ESClient10.CustomUIState.BookType = CESEnum_BookType.BkCase Then
                Cancel = True
            End If
            SharedState.XlMain.OnSave(Wb.FullName, Cancel)
            If Cancel Then
                ExcelHost.ExcelApplication.Application.ScreenUpdating = True
            End If
        Catch excep As COMException
            m_oOperator.logout()
        Catch ex As Exception
            ExcelHost.ShowMsg(ex, "ESClient10 AddIn")
        Finally
            m_oApp.DisplayAlerts = True
        End Try
    End Sub

    ''' <summary>
    ''' Overload without the case-only restriction.
    ''' </summary>
    Private Function CanOperate() As Boolean
        Return CanOperate(False)
    End Function

    ''' <summary>
    ''' True when a session is open and the current book type is above 0; with bCaseOnly it must
    ''' also be a case book. Any exception while reading the UI state counts as False.
    ''' </summary>
    Private Function CanOperate(ByVal bCaseOnly As Boolean) As Boolean
        Try
            If m_bLibOpened = False Then Return False
            If ESClient10.CustomUIState.BookType <= 0 Then Return False
            If bCaseOnly AndAlso ESClient10.CustomUIState.BookType <> CESEnum_BookType.BkCase Then Return False
            CanOperate = True
        Catch ex As Exception
            CanOperate = False
        End Try
    End Function

    ''' <summary>
    ''' Pumps pending messages and restores the window when its style value has the tested bit set.
    ''' It then re-orders the window with two SetWindowPos calls that use different insert-after
    ''' values, and finally asks for it to become the foreground window.
    ''' </summary>
    Private Sub SetForegroundWindowForWPS(ByVal hwnd As Integer)
        System.Windows.Forms.Application.DoEvents()
        Dim nStyle As Integer = ESClient10.NativeMethods.GetWindowLong(CType(hwnd, IntPtr), -16)
        If (nStyle And 536870912) = 536870912 Then
            ESClient10.NativeMethods.ShowWindow(CType(hwnd, IntPtr), ESClient10.NativeMethods.ShowWindowCommands.Restore)
        End If
        ESClient10.NativeMethods.SetWindowPos(CType(hwnd, IntPtr), CType(-1, IntPtr), 0, 0, 0, 0, 3UI)
        ESClient10.NativeMethods.SetWindowPos(CType(hwnd, IntPtr), CType(-2, IntPtr), 0, 0, 0, 0, 3UI)
        ESClient10.NativeMethods.SetForegroundWindow(CType(hwnd, IntPtr))
    End Sub

    ''' <summary>
    ''' Has no gate; errors, including a missing session, are ignored.
    ''' </summary>
    Friend Sub OnFormControlEvent(ByVal nIndex As Integer, ByVal strName As String)
        Try
            SharedState.XlMain.FormControlEvent(nIndex, strName)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub OnShapeAction(ByVal nIndex As Integer, ByVal strName As String)
        Try
            SharedState.XlMain.ShapeAction(nIndex, strName)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Holds the values parsed from InitParams in ConnectExcelMain; the initializer there assigns
    ''' every field, so these field defaults are replaced.
    ''' </summary>
    Public Class ConnectionSettings
        Public Connection As CESTypeConnState
        Public CmdXml As String = ""
        Public XlHost As Integer = 1
        Public XlFormat As Integer = 0
        Public AppPath As String = ""
        Public Scax As String = ""
        Public UseDpi As Boolean = False
        Public Dpi As Single = 1.0F
    End Class
End Class
