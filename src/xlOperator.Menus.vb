Imports Microsoft.Office.Core

Partial Public Class xlOperator

    ''' <summary>
    ''' File Open, which Excel disables while a cell is being edited.
    ''' </summary>
    Private Const OpenControlId As Integer = 23

    ''' <summary>
    ''' The host has the ribbon (Excel 2007 or later); older hosts get the add-in's menus as command bars.
    ''' </summary>
    Private ReadOnly Property xlCustomAfterOLE As Boolean
        Get
            Return ExcelHost.IsExcel2007OrGreater
        End Get
    End Property

#Region "登录状态"
    ''' <summary>
    ''' Sets the menus for a user who has logged in (loggedIn True) or out: the host's tabs, the
    ''' protection flag, the login items, the design menu for designers, and the recent templates, cases
    ''' and shortcuts.
    ''' </summary>
    Friend Sub SetLoginState(ByVal tabVisible As Boolean, ByVal security As Boolean, ByVal loggedIn As Boolean, ByVal isDesigner As Boolean,
                             ByVal tmpLists As String, ByVal caseLists As String, ByVal shortCutLists As String)
        CustomUIState.TabVisible = tabVisible
        CustomUIState.Security = security

        CustomUIState.Visible(CESEnum_MenuPara.Login) = Not loggedIn
        CustomUIState.Visible(CESEnum_MenuPara.Logout) = loggedIn
        CustomUIState.Visible(CESEnum_MenuPara.ChgPwd) = loggedIn
        CustomUIState.Visible(CESEnum_MenuPara.ShowAi) = loggedIn
        CustomUIState.Visible(CESEnum_MenuPara.MyWork) = loggedIn
        CustomUIState.Visible(CESEnum_TopMenu.Design) = loggedIn AndAlso isDesigner
        CustomUIState.Visible(CESEnum_MenuPara.TmpNew) = loggedIn AndAlso isDesigner
        CustomUIState.Visible(CESEnum_MenuPara.TmpOpen) = loggedIn AndAlso isDesigner
        CustomUIState.Visible(CESEnum_TopMenu.Reports) = loggedIn
        CustomUIState.Visible(CESEnum_MenuPara.FillSelect) = loggedIn

        createTmpRecent(tmpLists)
        createCaseRecent(caseLists)
        createShortCut(shortCutLists)
    End Sub

    ''' <summary>
    ''' Logout leaves the menus of a logged-out user with the host's tabs shown.
    ''' </summary>
    Private Sub clearCurrentDocInfo(ByVal tabVisible As Boolean, ByVal security As Boolean, ByVal loggedIn As Boolean, ByVal isDesigner As Boolean,
                                    ByVal tmpLists As String, ByVal caseLists As String, ByVal shortCutLists As String)
        SetLoginState(tabVisible, security, loggedIn, isDesigner, tmpLists, caseLists, shortCutLists)
    End Sub

    ''' <summary>
    ''' After logout, and before login: the host's edit settings go back to what they were before login,
    ''' a book is a plain one, and no rule or group buttons are left.
    ''' </summary>
    Friend Sub ResetMenuState()
        RestoreEditMode()
        bookProp(CESEnum_BookType.BkGeneral, True, False, False, False)
        createRuleCut("")
        createGrpCut("")
    End Sub

    ''' <summary>
    ''' At login: the move direction after Enter, the status text and the formula bar of a logged-in user.
    ''' </summary>
    Friend Sub ApplyViewOptions(ByVal moveMode As Int32, ByVal statusText As String, ByVal showFormulaBar As Boolean)
        SetEditMode(moveMode, statusText, showFormulaBar)
    End Sub

    Friend Sub LoadAddIn(ByVal fileName As String, Optional ByVal fileSuffix As String = "xla")
        InstallAddIn(fileName, fileSuffix)
    End Sub

    Friend Sub UnloadAddIn(ByVal fileName As String, Optional ByVal fileSuffix As String = "xla")
        UninstallAddIn(fileName, fileSuffix)
    End Sub
#End Region

#Region "编辑状态"
    ''' <summary>
    ''' True while the user edits a cell: Excel then disables its commands.
    ''' </summary>
    Public Function InEditMode() As Boolean
        Dim ctl As CommandBarControl = ExcelHost.ExcelApplication.CommandBars.FindControl(Id:=OpenControlId)
        Return ctl IsNot Nothing AndAlso Not ctl.Enabled
    End Function

    ''' <summary>
    ''' Ends the editing of a cell before a menu command runs: Enter keeps what was typed; Esc drops it
    ''' and keeps the selection where it is, for the commands that work on the selected cell.
    ''' </summary>
    Friend Sub ProcInEditMode(ByVal keepInput As Boolean)
        If Not InEditMode() Then Exit Sub
        If keepInput Then
            KeyboardHelper.SendKeysKeepingToggles(KeyboardHelper.KeySendTarget.kEnter, "{ENTER}", True)
        Else
            KeyboardHelper.SendKeysKeepingToggles(KeyboardHelper.KeySendTarget.kEsc, "{ESC}", True)
        End If
    End Sub
#End Region

#Region "粘贴"
    ''' <summary>
    ''' The host's Paste command: in a case book that takes values only, the add-in pastes instead of
    ''' Excel (cancelDefault True).
    ''' </summary>
    Friend Sub GetControlVisible(ByVal control As IRibbonControl, ByRef cancelDefault As Boolean)
        If Not PasteValuesOnly() Then Exit Sub
        cancelDefault = True
        RaiseEvent OnPasteVOnly()
    End Sub

    Private Sub m_mnuPaste_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles m_mnuPaste.Click, m_mnuPasteSpecial.Click
        GetControlVisible(Nothing, CancelDefault)
    End Sub

    Private Function PasteValuesOnly() As Boolean
        Return Not CustomUIState.NotCaseBook AndAlso CustomUIState.PasteVisible AndAlso CustomUIState.PasteVOnly
    End Function
#End Region

#Region "菜单"
    ''' <summary>
    ''' Refreshes one menu item after its state changed.
    ''' </summary>
    Friend Sub invalidateControl(ByVal menuPara As CESEnum_MenuPara)
        If xlCustomAfterOLE Then
            RibbonHost.InvalidateControl("Menu_" & CInt(menuPara))
        Else
            SetButtonVisible("Menu_" & CInt(menuPara), CustomUIState.Visible(menuPara))
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the template bar (Bar_0) and the case bar (Bar_1).
    ''' </summary>
    Friend Sub invalidateToolBar()
        If xlCustomAfterOLE Then
            RibbonInvalidator.InvalidateAllBars()
        Else
            RebuildCommandBar("Bar_0")
            RebuildCommandBar("Bar_1")
        End If
    End Sub

    ''' <summary>
    ''' The tool buttons of the book type on the cell menus, after the built-in items' separator.
    ''' </summary>
    Private Sub UpdateSeparators(ByVal bk As CESEnum_BookType)
        RefreshCellMenus(bk)
    End Sub

    ''' <summary>
    ''' Enables or disables the host's built-in menu items.
    ''' </summary>
    Private Sub ExlMenuTip(ByVal enable As Boolean, ByVal ParamArray ids() As CESEnum_ExlMenu)
        ExcelHost.EnableMenuControls(enable, ids)
    End Sub

    Private Sub setupSubMenu_Main()
        AddMenuBarGroup()
    End Sub

    Private Sub setupSubMenu_Fill_Other()
        CreateCommandBars()
    End Sub

    Private Sub reCreateTmpMenu()
        RefreshDesignMenu()
    End Sub

    Private Sub reCreateCaseMenu()
        RefreshTopMenu(CESEnum_TopMenu.Reports)
    End Sub

    Private Sub CreateShortCutMenu()
        RebuildCommandBar("Bar_2")
    End Sub

    Private Sub CreateSubMenuBar(ByVal barId As String)
        RebuildCommandBar(barId)
    End Sub

    Private Sub CreateSubMenu(ByVal menuId As String)
        UpdateButtonState(menuId)
    End Sub

    ''' <summary>
    ''' Brings the menu bar's group (its menus and their items) in line with the menu model.
    ''' </summary>
    Private Sub CreateGrpAddMenu()
        Dim groupNode As System.Xml.XmlElement = CustomUIState.getNode("Group_0")
        For Each node As System.Xml.XmlElement In groupNode.ChildNodes
            If node.HasChildNodes Then
                Dim popup As CommandBarPopup = TryCast(_pendingItems.Item(node.GetAttribute("id")), CommandBarPopup)
                If popup IsNot Nothing Then
                    popup.Visible = CBool(node.GetAttribute("Visible"))
                    popup.Enabled = popup.Visible
                End If
                For Each child As System.Xml.XmlElement In node.ChildNodes
                    UpdateButtonState(child)
                Next
            Else
                UpdateButtonState(node)
            End If
        Next
        RebuildCommandBar("Bar_0")
        RebuildCommandBar("Bar_1")
    End Sub

    ''' <summary>
    ''' Makes a command bar button show a menu item: caption, icon, group line, state, and the tag and
    ''' parameter by which it is found and its click reported.
    ''' </summary>
    Private Sub SetupMenuButton(ByVal button As CommandBarButton, ByVal node As System.Xml.XmlElement, ByVal keyPrefix As String)
        Dim id As String = node.GetAttribute("id")
        Dim menuPara As String = node.GetAttribute("MenuPara")
        With button
            ' Menu items carry a resource number; recent items and shortcuts their own text.
            .Caption = If(id.Contains("Menu_"), CustomUIState.Label(id), node.GetAttribute("Label"))
            If menuPara <> "" Then .FaceId = CustomUIState.faceId(CInt(menuPara))
            .Tag = keyPrefix & If(menuPara = "", id, menuPara)
            .Parameter = id
            .BeginGroup = node.Attributes.GetNamedItem("beginGroup") IsNot Nothing
            .Visible = CBool(node.GetAttribute("Visible"))
            .Enabled = .Visible
        End With
        _pendingItems(keyPrefix & id) = button
        AddHandler button.Click, AddressOf OnButtonClick
    End Sub

    ''' <summary>
    ''' Removes the add-in's command bar controls that carry tag.
    ''' </summary>
    Private Sub DeleteControlsByTag(ByVal tag As String)
        If tag = "" Then Exit Sub
        Dim ctl As CommandBarControl = ExcelHost.ExcelApplication.CommandBars.FindControl(Tag:=tag)
        Do While ctl IsNot Nothing
            For Each key As Object In New ArrayList(_pendingItems.Keys)
                If _pendingItems(key) Is ctl Then _pendingItems.Remove(key)
            Next
            ctl.Delete()
            ctl = ExcelHost.ExcelApplication.CommandBars.FindControl(Tag:=tag)
        Loop
    End Sub
#End Region

End Class
