' Acts as the Excel COM add-in entry point. It handles the host's load, startup and unload events,
' supplies the ribbon markup along with its label, visibility and image callbacks, and exposes
' public methods that other COM clients can reach through the add-in's COMAddIn.Object. Nearly
' every method forwards to the single EsXlAddInHost held in _xlOperator, which the constructor
' creates and OnDisconnection releases. OnConnection stores the Application in ExcelHost, and
' OnStartupComplete and outerLogin later read it from there. GetCustomUI fills the Ribbons
' document that getImage searches, and it sets the flag that makes OnStartupComplete skip its
' auto-login workbook step.
Imports Microsoft.Office.Core
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

''' <summary>
''' The Guid and ProgId give the COM identity Excel uses to find and load the add-in, so changing
''' either one requires registering the add-in again. Because the class inherits
''' StandardOleMarshalObject, COM callers in other apartments reach it through the standard OLE
''' marshaler.
''' </summary>
<Guid("2A42F236-B075-4cfd-A0FC-1415DAE1E253"), ProgId("ESClient10.EsExcelAddIn")> _
Public Class Connect
    Inherits StandardOleMarshalObject
    Implements Extensibility.IDTExtensibility2
    Implements Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' Win32 entry point that installs a COM message filter for the calling thread. OLE uses the
    ''' second argument to hand back the filter that was installed before.
    ''' </summary>
    <DllImport("ole32.dll")> _
    Public Shared Function CoRegisterMessageFilter(ByVal lpMessageFilter As System.Windows.Forms.IMessageFilter, ByVal lplpMessageFilter As System.Windows.Forms.IMessageFilter) As Integer
    End Function

#Region " IDTExtensibility2 Members "

    ''' <summary>
    ''' Parsed copy of the ribbon XML. getImage searches it by control id to read each control's
    ''' _imageMso and size attributes. Only GetCustomUI builds it.
    ''' </summary>
    Private Ribbons As System.Xml.XmlDocument

    ''' <summary>
    ''' Control ids whose image getImage has already returned. A repeat request for one of these ids
    ''' returns Nothing and does not load the bitmap again.
    ''' </summary>
    Private dictImg As New HashSet(Of String)
    '宏是否已加载
    Dim m_bConnected As Boolean = False
    ''' <summary>
    ''' The host object that nearly all ribbon callbacks and public methods delegate to. The
    ''' constructor creates it, and OnDisconnection sets it to Nothing.
    ''' </summary>
    Dim _xlOperator As EsXlAddInHost
    ''' <summary>
    ''' 供DB模块使用，获取XlOperator句柄，以便通迅模块自动登陆后回填Excel
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetXlOperator()
        ' The function has no As clause, so it returns an untyped Object and callers use late
        ' binding on whatever GetClientOperator returns.
        Return _xlOperator.GetClientOperator()
    End Function

    Sub New()
        MyBase.New()
        ' The host is created here rather than in OnConnection, so it already exists when Excel
        ' calls OnConnection, which then calls Initialize on it.
        _xlOperator = New EsXlAddInHost
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        ' Runs when Excel begins shutting down, before OnDisconnection, while _xlOperator still
        ' holds the host.
        _xlOperator.CloseExcelSafely()
    End Sub

    ''' <summary>
    ''' IDTExtensibility2 requires this method, and a change in the set of loaded add-ins needs no
    ''' action here.
    ''' </summary>
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    '标识Excel打开时插件是否已加载完毕
    Dim m_isRibbonLoaded As Boolean = False
    ''' <summary>
    ''' Set when OnStartupComplete opened a blank workbook for the auto-login case. outerLogin reads
    ''' it once to close that window and then clears it.
    ''' </summary>
    Dim m_isExternLoad As Boolean = False
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        ' If OnConnection has not stored an Application, there is nothing to inspect, so the
        ' startup work is skipped.
        If ExcelHost.ExcelApplication Is Nothing Then Exit Sub
        '2016-08-02 修改自动登陆
        Dim _isSilent As Boolean = Not ExcelHost.ExcelApplication.Visible
        ' The workbook step applies only when auto-login is on and GetCustomUI has not run yet.
        ' Once the ribbon has been requested, this whole block is skipped.
        If Not m_isRibbonLoaded AndAlso ExcelHost.m_blnAutoLogin Then
            '不可见时
            If _isSilent AndAlso ExcelHost.ExcelApplication.Workbooks.Count = 0 Then
                ' A hidden Excel with no open workbooks is scanned for one particular other
                ' connected COM add-in before anything is opened.
                Dim hasKt As Boolean = False
                Dim cnt = ExcelHost.ExcelApplication.COMAddIns.Count
                ' COMAddIns is a 1-based Office collection, so the loop runs from 1 to Count
                ' inclusive.
                For i = 1 To cnt
                    Dim ci As Office.COMAddIn = ExcelHost.ExcelApplication.COMAddIns.Item(i)
                    ' Only add-ins that are currently connected count. The description is
                    ' lowercased, so the prefix match ignores case.
                    If ci.Connect AndAlso ci.Description.ToLower.StartsWith("kutools") Then
                        hasKt = True
                        Exit For
                    End If
                Next
                ' If no such add-in was found, Excel stays with zero workbooks and m_isExternLoad
                ' stays False.
                If hasKt Then
                    '自动开启新工作簿,错开卡顿检测时间
                    ExcelHost.ExcelApplication.Workbooks.Add()
                    m_isExternLoad = True
                End If
            End If

        End If
        '防止第三方软件先初始化WF组件引发, 2018-6-27
        Try
            ' Windows Forms throws if this default is set after the process has created its first
            ' window, for example when another add-in created one first. The exception is
            ' swallowed so startup continues either way.
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(False)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

        Try
            ' The menus are torn down before the reference is dropped. Any failure here is ignored
            ' so the cleanup below still runs.
            _xlOperator.ShutdownMenus()
            _xlOperator = Nothing
        Catch ex As Exception

        End Try

        '清空
        Try
            ' Clearing the shared connection state and the stored Application removes this
            ' add-in's managed references to Excel's objects.
            SharedState.ConnectionState = Nothing
            ExcelHost.ExcelApplication = Nothing
            ' Two collect-and-wait rounds are needed. Objects whose finalizers ran in the first
            ' round can only be reclaimed in the second, and this lets runtime callable wrappers
            ' release their COM references before Excel unloads the add-in.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch ex As Exception

        End Try
        ' This line is reached even if the cleanup above threw, so Connected reports False after
        ' any disconnection.
        m_bConnected = False
    End Sub

    ''' <summary>
    ''' Assigning this instance to the COMAddIn's Object property exposes the public methods of this
    ''' class to VBA and other COM clients that look the add-in up in Application.COMAddIns.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        '这里可获取Application
        '新增于2018-5-9，以Com的方式加载，es不再可直接访问Application对象，可通过OnConnection返回的application获取
        DirectCast(addInInst, Office.COMAddIn).Object = Me
        ' The Application is stored before Initialize is called, so ExcelHost already holds it
        ' while the host initializes.
        ExcelHost.ExcelApplication = application
        _xlOperator.Initialize()
        ' The flag is set only after Initialize returns. If Initialize throws, Connected keeps
        ' reporting False.
        m_bConnected = True

    End Sub

#End Region


    Function GetCustomUI(ByVal RibbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' Marks the ribbon as loaded, so OnStartupComplete no longer opens its auto-login
        ' workbook.
        m_isRibbonLoaded = True
        Dim _rxContent = CustomUIBuilder.BuildCustomUIXml
        ' Ribbons is parsed only when ExcelHost.FullCalcOnStart is set, and getImage reads its
        ' control attributes from this document.
        If ExcelHost.FullCalcOnStart Then
            Ribbons = New System.Xml.XmlDocument
            Ribbons.LoadXml(_rxContent)
        End If

        ' Office receives the same string that was parsed, so the ids found in Ribbons match the
        ' controls Office builds.
        Return _rxContent
    End Function
    ''' <summary>
    ''' IRibbonUI Ribbon界面的回调函数
    ''' </summary>
    ''' <param name="ribbon"></param>
    ''' <remarks></remarks>
    Sub rxIRibbonUI_OnLoad(ByVal ribbon As IRibbonUI)
        ' The IRibbonUI passed in is what allows controls to be invalidated so Office calls the
        ' get* callbacks again. RibbonHost keeps it.
        RibbonHost.SetRibbon(ribbon)
    End Sub



#Region "菜单控作回调"
    ''' <summary>
    ''' 获取Tmp内容
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getTmpContent(ByVal control As Office.IRibbonControl) As String
        ' Dynamic menu callback that returns menu XML built by CustomUIBuilder. The control
        ' argument is not used.
        Return CustomUIBuilder.GetDesignMenuXml
    End Function
    ''' <summary>
    ''' 获取案件内容
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getCaseContent(ByVal control As Office.IRibbonControl) As String
        ' Same pattern as getTmpContent, but returns the reports menu XML.
        Return CustomUIBuilder.GetReportsMenuXml
    End Function

    Function getLabel(ByVal control As Office.IRibbonControl) As String
        ' Labels are looked up by control id, so this one callback serves every control that names
        ' it in the ribbon XML.
        Dim _label = CustomUIState.Label(control.Id)
        Return _label
    End Function

    Function getLabelRibbonX(ByVal control As Office.IRibbonControl) As String
        Dim _label = CustomUIState.LabelRibbonX(control.Id)
        Return _label
    End Function
    Function getVisible(ByVal control As Office.IRibbonControl) As Boolean
        Dim _v = CustomUIState.Visible(control.Id)
        ' "Menu_" & 53 concatenates to the id "Menu_53", and only that control gets the extra
        ' login check.
        If control.Id = "Menu_" & 53 Then
            ' The menu is hidden only when the state table shows it, a login has succeeded, and
            ' feature is zero or below. For example, loginOk True with feature 0 hides it, while
            ' feature 1 leaves it visible.
            If _v AndAlso SharedState.ConnectionState.loginInfo.loginOk AndAlso SharedState.ConnectionState.loginInfo.feature <= 0 Then '控制单机版不显示创建案件
                _v = False
            End If
        End If
        Return _v
    End Function

    Function getImage(ByVal control As Office.IRibbonControl) As System.Drawing.Image
        Dim _name = control.Id
        ' Each id is served once. Any later call for the same id returns Nothing.
        If dictImg.Contains(_name) Then Return Nothing

        Dim _doc = Ribbons

        ' The id is placed inside single quotes in the XPath, which matches any element whose id
        ' attribute equals it.
        Dim _cNode = DirectCast(_doc.SelectSingleNode("//*[@id = '" & _name & "']"), System.Xml.XmlElement)

        ' The resource name is the _imageMso attribute plus a size suffix. For _imageMso="Save"
        ' with size="large" the name is "Save_24", and any other size, or no size attribute, gives
        ' "Save_16".
        Dim _imgName = _cNode.Attributes("_imageMso").Value & "_" & IIf(_cNode.GetAttribute("size") = "large", 24, 16)


        ' Loaded from the localized resource manager, whose GetObject returns Nothing when no
        ' resource has that name.
        Dim _img As System.Drawing.Bitmap = LocalizedResources.Manager.GetObject(_imgName)

        ' The id is recorded only after the lookup above has finished without throwing.
        dictImg.Add(_name)
        Return _img
    End Function

    Function getShtVisible(ByVal control As Office.IRibbonControl) As Boolean
        ' Unlike getVisible, this ignores the control id, so every control bound to it shares one
        ' value.
        Dim _v = CustomUIState.ShtVisible
        Return _v
    End Function

    ''' <summary>
    ''' 规则菜单控制
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getShtRultCutVisible(ByVal control As Office.IRibbonControl) As Boolean
        Dim _v = CustomUIState.ShtRuleCutVisible
        Return _v
    End Function

    Function getSecurity(ByVal control As Office.IRibbonControl) As Boolean
        ' Inverted: this returns True when CustomUIState.Security is False.
        Return Not CustomUIState.Security
    End Function

    Function getNotCaseBook(ByVal control As Office.IRibbonControl) As Boolean
        Dim _v = CustomUIState.NotCaseBook
        Return _v
    End Function

    Function getPasteVisible(ByVal control As Office.IRibbonControl) As Boolean
        Return CustomUIState.PasteVisible
    End Function

    Function getPasteVOnly(ByVal control As Office.IRibbonControl) As Boolean
        ' NotCaseBook True gives True. Otherwise, PasteVisible True gives PasteVOnly, and
        ' PasteVisible False gives False. For example, NotCaseBook False, PasteVisible True and
        ' PasteVOnly False return False.
        Dim bNotCase = CustomUIState.NotCaseBook
        If bNotCase Then Return bNotCase
        Dim bPasteV = CustomUIState.PasteVisible
        If bPasteV Then
            bNotCase = CustomUIState.PasteVOnly
        End If
        Return bNotCase
    End Function
    Function getNotPasteVOnly(ByVal control As Office.IRibbonControl) As Boolean
        ' Mirror of getPasteVOnly with PasteVOnly negated. For NotCaseBook False, PasteVisible
        ' True and PasteVOnly False it returns True, and with PasteVisible False it still returns
        ' False.
        Dim bNotCase = CustomUIState.NotCaseBook
        If bNotCase Then Return bNotCase
        Dim bPasteV = CustomUIState.PasteVisible
        If bPasteV Then
            bNotCase = Not CustomUIState.PasteVOnly
        End If
        Return bNotCase
    End Function

    Function getTabVisible(ByVal control As Office.IRibbonControl) As Boolean
        Dim _v = CustomUIState.TabVisible
        Return _v
    End Function
    Function getShtLabel(ByVal control As Office.IRibbonControl) As String
        ' Sheet labels are looked up by control id in the same way as getLabel.
        Dim _label = CustomUIState.ShtLabel(control.Id)
        Return _label
    End Function

    Function getShtRuleLabel(ByVal control As Office.IRibbonControl) As String
        Dim _label = CustomUIState.ShtRuleLabel(control.Id)
        Return _label
    End Function

    Sub login_Click(ByVal control As Office.IRibbonControl)
        ' Calls the host directly, not through SharedState.XlMain.Invoke like the case and cut
        ' click handlers.
        _xlOperator.LaunchLoginProcess()
    End Sub
    ''' <summary>
    ''' 粘贴
    ''' </summary>
    ''' <param name="control"></param>
    ''' <remarks></remarks>
    Sub onClickPaste(ByVal control As Office.IRibbonControl, ByRef CancelDefault As Boolean)
        ' Callback for a repurposed built-in command. CancelDefault starts False, so Excel's own
        ' paste runs unless GetRibbonControlState sets it to True.
        CancelDefault = False
        _xlOperator.GetRibbonControlState(control, CancelDefault)
    End Sub

    ''' <summary>
    ''' 通用的Button_Click回调,不通用，需要逐一实现回调
    ''' </summary>
    ''' <param name="control"></param>
    ''' <remarks></remarks>
    Sub Button_Click(ByVal control As Office.IRibbonControl)
        ' The click goes through SharedState.XlMain.Invoke rather than straight to the host. The
        ' id is passed with an empty name and 0 as the remaining arguments.
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.ClickMenuItem(control.Id, "", 0)
                                  End Sub, Nothing, False)

    End Sub


    ''' <summary>
    ''' 新案件
    ''' </summary>
    ''' <param name="control"></param>
    ''' <remarks></remarks>
    Sub newCase_Click(ByVal control As Office.IRibbonControl)
        ' Uses the same Invoke pattern as Button_Click and sends the control id to the new-case
        ' handler.
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.OnNewCaseClick(control.Id)
                                  End Sub, Nothing, False)
    End Sub
    ''' <summary>
    ''' 打开临时文件目录
    ''' </summary>
    ''' <param name="control"></param>
    ''' <remarks></remarks>
    Sub openTmp_Click(ByVal control As Office.IRibbonControl)
        ' Uses the same Invoke pattern and passes only the control id.
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.OnOpenTmpClick(control.Id)
                                  End Sub, Nothing, False)
    End Sub


    Sub shortCut_Click(ByVal control As Office.IRibbonControl)
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.OnShortCutClick(control.Id)
                                  End Sub, Nothing, False)
    End Sub
    Sub ruleCut_Click(ByVal control As Office.IRibbonControl)
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.OnRuleCutClick(control.Id)
                                  End Sub, Nothing, False)
    End Sub

    Sub Help_Click(ByVal control As Office.IRibbonControl)
        ' Help and About go straight to the host without Invoke.
        _xlOperator.ShowHelp()
    End Sub
    Sub About_Click(ByVal control As Office.IRibbonControl)
        _xlOperator.ShowAboutDialog()
    End Sub

#End Region

    Function Connected() As Boolean
        ' True between a successful OnConnection and the next OnDisconnection.
        Return m_bConnected
    End Function

    ''' <summary>
    ''' 自动登陆方法,自动登陆时，如果用户名密码有变化，则同步更新到配置文件，
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function login(ByVal server As String, ByVal port As Integer, ByVal appDb As String, ByVal uid As String, ByVal pwd As String) As Boolean
        ' Runs the same host login routine as login_Click, but with True as the first argument and
        ' explicit connection values. The Boolean result reports the outcome.
        Return _xlOperator.LaunchLoginProcess(True, server, port, appDb, uid, pwd)
    End Function

    ''' <summary>
    ''' 合并单元格,如果是合并单元格的一部分，只取一次数
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="split">用split分割字段，默认为 ,</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_combine(ByVal rng As Microsoft.Office.Interop.Excel.Range, Optional ByVal split As String = ",") As String
        ' Any COM or conversion error while walking the range makes the function return an empty
        ' string instead of raising.
        Try
            Dim res As String = ""
            ' rng.Cells enumerates every cell, so a merged block appears once for each cell it
            ' covers. isMergeCell filters out the repeats, which leaves only the block's top-left
            ' value.
            For Each _c As Microsoft.Office.Interop.Excel.Range In rng.Cells
                If Not isMergeCell(_c) Then
                    ' Empty cells are skipped, so they contribute nothing to the result.
                    If Not _c.Value Is Nothing AndAlso Not String.IsNullOrEmpty(_c.Value) Then
                        ' Each non-empty value goes to PubFunc.AppItemToList together with res,
                        ' the separator and True.
                        PubFunc.AppItemToList(_c.Value.ToString(), res, split, True)
                    End If
                End If
            Next
            Return res

        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' 文字型单元格判断  如果pattern不正常，将返回null
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="pattern"></param>
    ''' <param name="match_case"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function RegExpMatch(ByVal rng As Microsoft.Office.Interop.Excel.Range, ByVal pattern As String, Optional ByVal match_case As Boolean = True)
        ' Returns Object: a 2-D array of Booleans on success, or Nothing when anything throws, for
        ' example an invalid pattern.
        Try
            Dim res(,) As Object = Nothing
            ' Multiline is always added, so ^ and $ match at every line break inside a cell.
            ' IgnoreCase is added only when match_case is False.
            Dim matchFlag As System.Text.RegularExpressions.RegexOptions = IIf(match_case, System.Text.RegularExpressions.RegexOptions.None, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Or System.Text.RegularExpressions.RegexOptions.Multiline

            Dim y As Long = rng.Rows.Count
            Dim x As Long = rng.Columns.Count
            ' ReDim takes upper bounds, so a 2-row, 3-column range gives a 3 by 4 array (indices
            ' 0..2 and 0..3). Only rows 1..2 and columns 1..3 are filled, and row 0 and column 0
            ' stay Nothing.
            ReDim res(y, x)

            For i = 1 To y
                For j = 1 To x
                    ' Concatenating with "" turns an empty cell into an empty string. Cells(i, j)
                    ' counts from the top-left cell of rng, not from the sheet's A1.
                    Dim _m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(rng.Cells(i, j).Value & "", pattern, matchFlag)
                    ' Only whether the pattern matched somewhere in the text is kept, not the
                    ' matched substring.
                    res(i, j) = _m.Success
                Next
            Next
            Return res
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function isMergeCell(ByVal b As Microsoft.Office.Interop.Excel.Range) As Boolean

        Try
            ' True only for a cell inside a merged area that is not the area's top-left cell. For
            ' merged A1:B2, A1 gives False, while B1, A2 and B2 give True. An unmerged cell's
            ' MergeArea is the cell itself, so it gives False.
            If Not b.MergeArea Is Nothing AndAlso (b.Row <> b.MergeArea.Row OrElse b.Column <> b.MergeArea.Column) Then
                Return True
            End If
        Catch ex As Exception

        End Try
        ' An error while reading the merge area counts as not merged, so ESF_combine still
        ' includes that cell.
        Return False
    End Function

    ''' <summary>
    ''' 金额大写
    ''' </summary>
    ''' <param name="mny"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_mnyToCap(ByVal mny As Decimal) As String
        ' Passes the decimal unchanged to the Chinese capital-amount conversion.
        Return TextConversionHelper.ToChineseCapitalAmount(mny)
    End Function
    ''' <summary>
    ''' 美元大写美金
    ''' </summary>
    ''' <param name="mny"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_mnyToUSCap(ByVal mny As Decimal) As String
        ' Passes the decimal unchanged to the English currency-words conversion.
        Return TextConversionHelper.ToEnglishCurrencyWords(mny)
    End Function
    ''' <summary>
    ''' 根据中文获取拼音
    ''' </summary>
    ''' <param name="s">数据源</param>
    ''' <param name="Num">结果集,默认为0,表示一个入口，如果n表示头字母，f表示全字母</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_pinyin(ByVal s As String, Optional ByVal num As Integer = 0) As String
        ' num is passed through unchanged, and ToPinyinInitials decides how to use it.
        Return TextConversionHelper.ToPinyinInitials(s, num)
    End Function

    ''' <summary>
    ''' BAse64编码
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ESF_Base64(ByVal s As String) As String
        ' Passes the string unchanged to the Base64 conversion.
        Return TextConversionHelper.ToBase64(s)
    End Function

    ''' <summary>
    ''' 从剪贴板粘贴图片，用于作为手机粘贴功能的回调函数，Action必须改为ClickFunction
    ''' </summary>
    ''' <remarks></remarks>
    Sub PastePicFromClipboard()
        ' Runs the host's picture paste. It takes no arguments, so the host works on the current
        ' selection and clipboard.
        _xlOperator.PastePicture()
    End Sub

    ''' <summary>
    ''' 粘贴回调
    ''' </summary>
    ''' <remarks></remarks>
    Sub OnCtrlV()
        ' Paste shortcut entry point, forwarded to the host with no arguments.
        _xlOperator.HandleCtrlV()
    End Sub

    Function SaveCase(Optional ByVal beforeClose As Boolean = False, _
                      Optional ByVal noForm As Boolean = False, _
                      Optional ByVal askfillNext As Boolean = True, _
                      Optional ByVal tempSave As Boolean = False, _
                      Optional ByRef errMsg As String = "") As Boolean
        ' Every option is forwarded unchanged. errMsg is ByRef, so the host can hand a message
        ' back to the caller.
        Return _xlOperator.SaveCase(beforeClose, noForm, askfillNext, tempSave, errMsg)

    End Function

    ''' <summary>
    ''' 执行查询,多个查询用分号隔开
    ''' </summary>
    ''' <param name="qryList"></param>
    ''' <remarks></remarks>
    Sub ExecQuery(ByVal qryList As String)
        If qryList.Trim().Length = 0 Then Exit Sub
        ' Input that is empty after trimming never reaches the host, so a blank or all-space
        ' string runs nothing.
        _xlOperator.RunQuery(qryList)
    End Sub

    ''' <summary>
    ''' 弹出树
    ''' </summary>
    ''' <param name="treeName"></param>
    ''' <remarks></remarks>
    Sub PopTree(Optional ByVal treeName As String = "")
        ' An empty treeName is passed through as it is.
        _xlOperator.PopUpTree(treeName)
    End Sub

    Function NewWordReport(ByVal Name As String) As Boolean
        ' NewWordReport passes mode 2 with a name, and NewWordReportByNo passes mode 3 with a
        ' number, both to the same host method.
        Return _xlOperator.CreateWordReport(Name, 2)
    End Function
    ''' <summary>
    ''' 按Word单元编号创建Word案件
    ''' </summary>
    ''' <param name="no"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function NewWordReportByNo(ByVal no As String) As Boolean
        Return _xlOperator.CreateWordReport(no, 3)
    End Function

    ''' <summary>
    ''' 添加Lua函数执行参数
    ''' </summary>
    ''' <param name="paramName"></param>
    ''' <param name="v"></param>
    ''' <remarks></remarks>
    Sub AddWordParam(ByVal paramName As String, ByVal v As Object)
        _xlOperator.AddWordParameter(paramName, v)
    End Sub

    ''' <summary>
    ''' 创建新案件,旗下所有Procedure均视为新案件入口，选择路径后直接创建，不作案号的查检和提示
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <param name="closePre"></param>
    ''' <remarks></remarks>
    Function NewReport(ByVal Name As String, Optional ByVal closePre As Boolean = False) As Boolean
        ' Same split as the Word reports: mode 2 for a name here and mode 3 in NewReportById.
        ' closePre defaults to False.
        Return _xlOperator.CreateReport(Name, closePre, 2)
    End Function
    ''' <summary>
    ''' 通过编号创建案件
    ''' </summary>
    ''' <param name="Id"></param>
    ''' <param name="closePre"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewReportById(ByVal Id As String, Optional ByVal closePre As Boolean = False) As Boolean
        Return _xlOperator.CreateReport(Id, closePre, 3)
    End Function

    ''' <summary>
    ''' 明细数据注入
    ''' </summary>
    ''' <param name="DestFieldName"></param>
    ''' <param name="SrcField"></param>
    ''' <remarks></remarks>
    Sub AddInitData(ByVal DestFieldName As String, ByVal SrcField As Object, Optional ByVal isValue As Boolean = True)
        ' isValue defaults to True and is forwarded with the destination field name and the source
        ' object.
        _xlOperator.AddInitialData(DestFieldName, SrcField, isValue)
    End Sub

    ''' <summary>
    ''' 激活事件，ES.xlExec(...)
    ''' </summary>
    ''' <param name="URuleNames"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ExecUpdate(ByVal URuleNames As String) As Boolean
        Return _xlOperator.RunUpdate(URuleNames)
    End Function
    ''' <summary>
    ''' 插入行
    ''' </summary>
    ''' <param name="shIdx">sheet的索引值，1，2，3</param>
    ''' <param name="base">在base之后插入</param>
    ''' <param name="num"></param>
    ''' <remarks></remarks>
    Sub InsertRow(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        ' shIdx, base and num go straight to the host. The four row and column methods differ only
        ' in which host method they call.
        _xlOperator.InsertCellsDown(shIdx, base, num)
    End Sub
    ''' <summary>
    ''' 只插入列
    ''' </summary>
    ''' <param name="shIdx"></param>
    ''' <param name="base"></param>
    ''' <param name="num"></param>
    ''' <remarks></remarks>
    Sub InsertColumn(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        _xlOperator.InsertCellsRight(shIdx, base, num)
    End Sub
    ''' <summary>
    ''' 删除行
    ''' </summary>
    ''' <param name="shIdx"></param>
    ''' <param name="base"></param>
    ''' <param name="num"></param>
    ''' <remarks></remarks>
    Sub DeleteRow(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        _xlOperator.DeleteCellsUp(shIdx, base, num)
    End Sub

    Sub DeleteColumn(ByVal shIdx As Integer, ByVal base As Integer, ByVal num As Integer)
        _xlOperator.DeleteCellsLeft(shIdx, base, num)
    End Sub

    ''' <summary>
    ''' 执行过程
    ''' </summary>
    ''' <param name="ProcName"></param>
    ''' <param name="arg1"></param>
    ''' <param name="arg2"></param>
    ''' <param name="arg3"></param>
    ''' <param name="arg4"></param>
    ''' <param name="arg5"></param>
    ''' <param name="arg6"></param>
    ''' <param name="arg7"></param>
    ''' <param name="arg8"></param>
    ''' <param name="arg9"></param>
    ''' <param name="arg10"></param>
    ''' <param name="arg11"></param>
    ''' <param name="arg12"></param>
    ''' <param name="arg13"></param>
    ''' <param name="arg14"></param>
    ''' <param name="arg15"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ExecProc(ByVal ProcName As String, _
                         ByRef errMsg As String, _
                         Optional ByVal arg1 As Object = Nothing, _
                         Optional ByVal arg2 As Object = Nothing, _
                         Optional ByVal arg3 As Object = Nothing, _
                         Optional ByVal arg4 As Object = Nothing, _
                         Optional ByVal arg5 As Object = Nothing, _
                         Optional ByVal arg6 As Object = Nothing, _
                         Optional ByVal arg7 As Object = Nothing, _
                         Optional ByVal arg8 As Object = Nothing, _
                         Optional ByVal arg9 As Object = Nothing, _
                         Optional ByVal arg10 As Object = Nothing, _
                         Optional ByVal arg11 As Object = Nothing, _
                         Optional ByVal arg12 As Object = Nothing, _
                         Optional ByVal arg13 As Object = Nothing, _
                         Optional ByVal arg14 As Object = Nothing, _
                         Optional ByVal arg15 As Object = Nothing) As Boolean
        ' The fifteen optional arguments are forwarded by position, and any that are not supplied
        ' stay Nothing. errMsg is ByRef so the host can return its message.
        Return _xlOperator.ExecProcedure(ProcName, errMsg, arg1, arg2, arg3, arg4, _
                                   arg5, arg6, arg7, arg8, arg9, arg10, _
                                   arg11, arg12, arg13, arg14, arg15)
    End Function

    ''' <summary>
    ''' 执行函数
    ''' </summary>
    ''' <param name="ProcName"></param>
    ''' <param name="Rs"></param>
    ''' <param name="arg1"></param>
    ''' <param name="arg2"></param>
    ''' <param name="arg3"></param>
    ''' <param name="arg4"></param>
    ''' <param name="arg5"></param>
    ''' <param name="arg6"></param>
    ''' <param name="arg7"></param>
    ''' <param name="arg8"></param>
    ''' <param name="arg9"></param>
    ''' <param name="arg10"></param>
    ''' <param name="arg11"></param>
    ''' <param name="arg12"></param>
    ''' <param name="arg13"></param>
    ''' <param name="arg14"></param>
    ''' <param name="arg15"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ExecQryProc(ByVal ProcName As String, ByRef Rs As Object, ByRef errMsg As String, _
                         Optional ByVal arg1 As Object = Nothing, _
                         Optional ByVal arg2 As Object = Nothing, _
                         Optional ByVal arg3 As Object = Nothing, _
                         Optional ByVal arg4 As Object = Nothing, _
                         Optional ByVal arg5 As Object = Nothing, _
                         Optional ByVal arg6 As Object = Nothing, _
                         Optional ByVal arg7 As Object = Nothing, _
                         Optional ByVal arg8 As Object = Nothing, _
                         Optional ByVal arg9 As Object = Nothing, _
                         Optional ByVal arg10 As Object = Nothing, _
                         Optional ByVal arg11 As Object = Nothing, _
                         Optional ByVal arg12 As Object = Nothing, _
                         Optional ByVal arg13 As Object = Nothing, _
                         Optional ByVal arg14 As Object = Nothing, _
                         Optional ByVal arg15 As Object = Nothing) As Boolean
        ' Works like ExecProc, but Rs is also ByRef so the host can return a result to the caller.
        Return _xlOperator.ExecProcedureWithValue(ProcName, Rs, errMsg, arg1, arg2, arg3, arg4, _
                                         arg5, arg6, arg7, arg8, arg9, arg10, _
                                         arg11, arg12, arg13, arg14, arg15)
    End Function

    ''' <summary>
    ''' 通过数据库函数查询数据 
    ''' </summary>
    ''' <param name="funcName"></param>
    ''' <param name="Rs"></param>
    ''' <param name="errMsg"></param>
    ''' <param name="arg1"></param>
    ''' <param name="arg2"></param>
    ''' <param name="arg3"></param>
    ''' <param name="arg4"></param>
    ''' <param name="arg5"></param>
    ''' <param name="arg6"></param>
    ''' <param name="arg7"></param>
    ''' <param name="arg8"></param>
    ''' <param name="arg9"></param>
    ''' <param name="arg10"></param>
    ''' <param name="arg11"></param>
    ''' <param name="arg12"></param>
    ''' <param name="arg13"></param>
    ''' <param name="arg14"></param>
    ''' <param name="arg15"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetByDBFunction(ByVal funcName As String, ByRef Rs As Object, ByRef errMsg As String, _
                         Optional ByVal arg1 As Object = Nothing, _
                         Optional ByVal arg2 As Object = Nothing, _
                         Optional ByVal arg3 As Object = Nothing, _
                         Optional ByVal arg4 As Object = Nothing, _
                         Optional ByVal arg5 As Object = Nothing, _
                         Optional ByVal arg6 As Object = Nothing, _
                         Optional ByVal arg7 As Object = Nothing, _
                         Optional ByVal arg8 As Object = Nothing, _
                         Optional ByVal arg9 As Object = Nothing, _
                         Optional ByVal arg10 As Object = Nothing, _
                         Optional ByVal arg11 As Object = Nothing, _
                         Optional ByVal arg12 As Object = Nothing, _
                         Optional ByVal arg13 As Object = Nothing, _
                         Optional ByVal arg14 As Object = Nothing, _
                         Optional ByVal arg15 As Object = Nothing) As Boolean
        ' Same argument layout as ExecQryProc, sent to the host's database-function query.
        Return _xlOperator.QueryDbFunction(funcName, Rs, errMsg, arg1, arg2, arg3, arg4, arg5, _
                                            arg6, arg7, arg8, arg9, arg10, arg11, arg12, arg13, arg14, arg15)
    End Function


    ''' <summary>
    ''' 获取当前锁，这只是一个一定时，不一定靠谱
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetLockState() As Boolean
        ' Returns the host's IsLocked value as it stands at the moment of the call.
        Return _xlOperator.IsLocked
    End Function

    ''' <summary>
    ''' 根据字段名称获取字段的地址，如p101,不返回Sheet1!名称,如果没有找到返回false
    ''' </summary>
    ''' <param name="fieldname"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetFieldAddress(ByVal fieldname As String, Optional ByRef address As String = "", _
                             Optional ByRef r1 As Integer = -1, Optional ByRef c1 As Integer = -1, _
                             Optional ByRef r2 As Integer = -1, Optional ByRef c2 As Integer = -1) As Boolean
        ' address, r1, c1, r2 and c2 are ByRef outputs. If the host leaves them untouched, callers
        ' see the defaults, which are "" and -1.
        Return _xlOperator.ResolveFieldAddress(fieldname, address, r1, c1, r2, c2)
    End Function

    '获取插件所在目录
    Public Function GetInstallPath() As String
        ' The folder that holds this add-in's assembly, taken from My.Application.Info.
        Return My.Application.Info.DirectoryPath
    End Function
#Region "NFS功能"
    Public Sub NFS_OpenDisk(Optional ByRef op As String = "", Optional ByRef errMsg As String = "", Optional remotePath As String = "")
        ' op and errMsg are ByRef so the host can report back. remotePath is passed as given.
        _xlOperator.OpenNfsDisk(op, errMsg, remotePath)
    End Sub


    Public Function NFS_listRemoteDir(ByVal readable As Boolean, ByVal writeable As Boolean, Optional ByRef errMsg As String = "") As String
        ' readable and writeable are forwarded with errMsg, and the listing comes back as one
        ' string.
        Return _xlOperator.ListRemoteDir(readable, writeable, errMsg)
    End Function

    Public Function NFS_uploadFolder(ByVal localFolder As String, ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        ' Each NFS transfer method forwards its paths unchanged, returns the host's Boolean
        ' result, and reports errors through an optional ByRef text.
        Return _xlOperator.UploadFolder(localFolder, remoteFolder, errInfo)
    End Function

    Public Function NFS_uploadFile(ByVal localFile As String, ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Return _xlOperator.UploadFile(localFile, remoteFolder, errInfo)
    End Function

    Public Function NFS_downloadFolder(ByVal remoteFolder As String, ByVal localFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Return _xlOperator.DownloadFolder(remoteFolder, localFolder, errInfo)
    End Function

    Public Function NFS_downloadFile(ByVal remoteFileSpec As String, ByVal localFolder As String, Optional newFileName As String = "", Optional ByRef errInfo As String = "") As Boolean
        ' newFileName defaults to an empty string and is passed through with the remote file spec
        ' and the local folder.
        Return _xlOperator.DownloadFile(remoteFileSpec, localFolder, newFileName, errInfo)
    End Function

    Public Function NFS_createRemoteFolder(ByVal remoteFolder As String, Optional ByRef errInfo As String = "") As Boolean
        Return _xlOperator.CreateRemoteFolder(remoteFolder, errInfo)
    End Function

#End Region

    ''' <summary>
    ''' 保护表单
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ProtectBook(Optional fileName As String = "") As Boolean
        ' An empty fileName is forwarded as it is, and UnProtectBook follows the same rule.
        Return _xlOperator.ProtectBook(fileName)
    End Function

    Function UnProtectBook(Optional fileName As String = "") As Boolean
        Return _xlOperator.UnprotectBook(fileName)
    End Function

    ''' <summary>
    ''' 是否为案件表单
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function IsNotCaseBook(Optional ByVal fileName As String = "") As Boolean
        ' An empty or null fileName asks about the active book. Otherwise the named book is checked.
        Return _xlOperator.IsNotCaseBookSafe(fileName)
    End Function

    ''' <summary>
    ''' 外部登陆,显示登陆框
    ''' </summary>
    ''' <param name="connectBase"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function outerLogin(ByRef connectBase As Object) As Boolean
        '针对独立EXE插件同时加载插件不可用问题，增加判断，如果刚刚退出登陆，关闭新开的EXCEL, 2018-6-7
        If m_isExternLoad AndAlso ExcelHost.ExcelApplication.Windows.Count > 0 Then
            ' The flag is cleared first, so at most one window is closed for the workbook that
            ' OnStartupComplete opened. The close applies to whichever window is Windows(1) at
            ' this point.
            m_isExternLoad = False
            ExcelHost.ExcelApplication.Windows(1).Close()
        End If
        ' connectBase is ByRef, so the host can replace the caller's object.
        Return _xlOperator.ConnectExcelMain(connectBase)
    End Function

    ''' <summary>
    ''' ES插件外的登陆方法
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function checkUserLogin(ByVal server As String, ByVal port As Integer, ByVal appDb As String, ByVal uId As String) As Boolean
        ' Compares the given server, port, database and user with the current connection. This
        ' check takes no password.
        Return _xlOperator.IsSameConnection(server, port, appDb, uId)
    End Function

    ''' <summary>
    ''' 插件外WI转结果,处理完WI后会删除对应wi文件
    ''' </summary>
    ''' <param name="rcId"></param>
    ''' <param name="wiId"></param>
    ''' <remarks></remarks>
    Public Sub dealWi(ByVal rcId As String, ByVal wiId As String)
        ' Both ids are forwarded unchanged to the host's work-item handler.
        _xlOperator.DealWithItem(rcId, wiId)
    End Sub

    ''' <summary>
    ''' 添加锚定点
    ''' </summary>
    ''' <remarks></remarks>
    Sub AddLink(ByVal path As String, Optional sh As Integer = 0, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0)
        ' sh, r and c default to 0 and are passed through unchanged. AddPicture follows the same
        ' pattern.
        _xlOperator.AddLink(path, sh, r, c)
    End Sub

    ''' <summary>
    ''' 添加图片集
    ''' </summary>
    ''' <param name="path"></param>
    ''' <remarks></remarks>
    Sub AddPicture(ByVal path As String, Optional ByVal sh As Integer = 0, Optional ByVal r As Integer = 0, Optional ByVal c As Integer = 0)
        _xlOperator.AddPicture(path, sh, r, c)
    End Sub

    ''' <summary>
    ''' WI转完成
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ReturnWi(Optional ByRef errMsg As String = "") As Boolean
        ' errMsg is ByRef so the host can explain a False result.
        Return _xlOperator.GetWiFromVba(errMsg)
    End Function

    ''' <summary>
    ''' 打印报告
    ''' </summary>
    ''' <remarks></remarks>
    Sub PrintReport(Optional ByVal useExcelPrint As Boolean = False)
        ' useExcelPrint defaults to False and is forwarded unchanged.
        _xlOperator.PrintReport(useExcelPrint)
    End Sub

    ''' <summary>
    ''' 显示工作台
    ''' </summary>
    ''' <param name="tmpName"></param>
    ''' <remarks></remarks>
    Sub ShowWorkBench(Optional ByVal tmpName As String = "", Optional ByVal nodeType As Integer = 0)
        ' Reuses the menu dispatcher with the fixed id "Menu_33" and supplies tmpName and
        ' nodeType, which Button_Click always leaves empty and 0. Unlike Button_Click, it calls
        ' the host directly rather than through XlMain.Invoke.
        _xlOperator.ClickMenuItem("Menu_33", tmpName, nodeType)
    End Sub

    Function GetState(ByRef bookType As Integer, ByRef isReadOnly As Boolean) As Boolean
        ' bookType and isReadOnly are ByRef outputs that the host fills. The Boolean is the host's
        ' own result.
        Return _xlOperator.GetState(bookType, isReadOnly)
    End Function

    Sub SaveLocal(Optional ByVal path As String = "")
        ' An empty path is forwarded as it is.
        _xlOperator.SaveLocalCopy(path)
    End Sub

    ''' <summary>
    ''' 表单控件响应
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="shapeName"></param>
    ''' <remarks></remarks>
    Sub FormControlEvent(sheetId As Integer, shapeName As String)
        ' sheetId and shapeName identify the form control and are forwarded unchanged. ShapeAction
        ' follows the same pattern for shapes.
        _xlOperator.OnFormControlEvent(sheetId, shapeName)
    End Sub
    ''' <summary>
    ''' 图形action响应
    ''' </summary>
    ''' <param name="sheetId"></param>
    ''' <param name="shapeName"></param>
    ''' <remarks></remarks>
    Sub ShapeAction(sheetId As Integer, shapeName As String)
        _xlOperator.OnShapeAction(sheetId, shapeName)
    End Sub

#Region "NewUI命令"

    ''' <summary>
    ''' 分组剪切用例的菜单控制
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getShtGrpCutVisible(ByVal control As Office.IRibbonControl) As Boolean
        ' Another flag that ignores the control id and comes straight from CustomUIState.
        Return CustomUIState.ShtGrpCutVisible
    End Function
    ''' <summary>
    ''' 分组剪切的名称
    ''' </summary>
    ''' <param name="control"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getShtGrpLabel(ByVal control As Office.IRibbonControl) As String
        ' The label is looked up per control id, like getShtLabel.
        Return CustomUIState.ShtGrpLabel(control.Id)
    End Function
    ''' <summary>
    ''' 分组剪切回调
    ''' </summary>
    ''' <param name="control"></param>
    Sub grpCut_Click(ByVal control As Office.IRibbonControl)
        ' Follows the same Invoke pattern as the other cut handlers.
        SharedState.XlMain.Invoke(Sub()
                                      _xlOperator.OnOpGrpClick(control.Id)
                                  End Sub, Nothing, False)
    End Sub
#End Region
End Class
