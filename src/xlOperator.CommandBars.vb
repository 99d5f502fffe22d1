' Builds and refreshes the add-in's Excel command bars, menu popups and cell context-menu buttons
' from XML nodes returned by CustomUIState.getNode, and records created bars and popups in
' _pendingItems under their keys so later calls can find, update or delete them. Creation runs
' from CreateCommandBars or RebuildCommandBar through AddCommandBar and AddBarControls into the
' AddControl overloads, which end in ConfigureButton or SetupMenuButton. Refreshes gather control
' tags first and then delete by tag before rebuilding from the XML. The file also saves and
' restores some Excel application settings around an edit mode, installs and uninstalls add-ins,
' and writes row, column and cross field ranges of a sheet selection as XML elements.
Option Strict Off
Option Explicit On

Imports ESDm_x64
Imports CLDBCommon_x64
Imports CLESNFS_x64
Imports EsBarcode_x64
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports ESFpCore_x64
Imports ChnCharInfo
Imports EsXlUI_x64
Imports System.Drawing

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject

    '用于Excel菜单集合


    Private Sub UpdateButtonState(ByVal node As System.Xml.XmlElement)
        ' Finds the button stored under the node's id and sets Visible and Enabled together from
        ' the Visible attribute. A visible button with a CustomLabel attribute takes that text as
        ' its caption, or the resource "R" plus Label when the text is empty. Without the
        ' attribute, the caption is left as it is. Any failure, such as a missing key or an
        ' unparsable Visible value, is swallowed and leaves the button unchanged.
        Try
            Dim button As CommandBarButton
            button = CType(_pendingItems.Item(node.GetAttribute("id")), CommandBarButton)
            Dim isVisible As Boolean
            isVisible = CBool(node.GetAttribute("Visible"))
            button.Visible = isVisible
            button.Enabled = isVisible
            If isVisible = True Then
                If node.Attributes.GetNamedItem("CustomLabel") Is Nothing = False Then
                    If node.GetAttribute("CustomLabel").Length > 0 Then
                        button.Caption = node.GetAttribute("CustomLabel")
                    Else
                        button.Caption = ResourceExternal.LoadResString("R" & node.GetAttribute("Label"))
                    End If
                End If
            End If
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Resolves the id to its XML node and delegates to the element overload. Errors from the
    ''' lookup are ignored.
    ''' </summary>
    Private Sub UpdateButtonState(ByVal nodeId As String)
        Try
            Dim node As System.Xml.XmlElement
            node = CustomUIState.getNode(nodeId)
            UpdateButtonState(node)
        Catch ex As Exception

        End Try

    End Sub
    Private Sub RefreshDesignMenu()
        RefreshTopMenu(CESEnum_TopMenu.Design)
    End Sub
    ''' <summary>
    ''' The same key string is used for both the _pendingItems lookup and CustomUIState.getNode, so
    ''' the menu control and its XML node must be registered under matching names.
    ''' </summary>
    Private Sub RefreshTopMenu(ByVal topMenu As CESEnum_TopMenu)
        '1、获取菜单
        Dim menuKey As String
        menuKey = "TopMenu_" & topMenu
        Dim popup As CommandBarPopup
        popup = CType(_pendingItems.Item(menuKey), CommandBarPopup)
        '2、删除子菜单
        Dim tags As ArrayList
        tags = New ArrayList()
        Dim control As CommandBarControl
        control = Nothing
        Dim n As Integer
        ' Only controls from the third onward are collected. The first two stay on the menu and
        ' are refreshed in place below. Tags are gathered before DeleteControlsByTag is called, so Controls is not
        ' walked while items are being taken off.
        For n = 3 To popup.Controls.Count
            control = popup.Controls.Item(n)
            tags.Add(control.Tag)
        Next n
        Dim tag As String
        For Each tag In tags
            DeleteControlsByTag(tag)
        Next

        '3.遍历数据Custom.xml，获取子菜单节点，根据子菜单的父节点ID和子菜单的控件ID获取菜单
        Dim menuNode As System.Xml.XmlElement
        menuNode = CustomUIState.getNode(menuKey)
        ' Visible and Enabled of the whole popup both follow the menu node's Visible attribute.
        popup.Enabled = CBool(menuNode.GetAttribute("Visible"))
        popup.Visible = CBool(menuNode.GetAttribute("Visible"))
        Dim childNode As System.Xml.XmlElement = Nothing
        Dim i As Integer
        ' XML children are matched to controls by position. Children 1 and 2 update the two kept
        ' buttons in place, and every later child is appended to the end of the popup. This relies
        ' on the first two XML children describing the first two controls.
        For i = 1 To menuNode.ChildNodes.Count
            childNode = menuNode.ChildNodes(i - 1)
            If i < 3 Then
                '前两个子菜单
                UpdateButtonState(childNode)
            Else
                AddControl(popup, childNode)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates two hidden temporary bars, Bar_0 and Bar_1. Each is filled with every child of its
    ''' XML node, whatever that child's Visible attribute says, because AddBarControls is called
    ''' without visibleOnly.
    ''' </summary>
    Private Sub CreateCommandBars()
        Dim barNode As System.Xml.XmlElement = Nothing
        '1、首先获取配置XML的所有子节点
        Dim barKey As String
        barKey = ""
        Dim commandBar As CommandBar = Nothing
        For i As Int32 = 0 To 1
            barKey = "Bar_" & i
            commandBar = AddCommandBar(barKey, False)

            barNode = CustomUIState.getNode(barKey)
            AddBarControls(commandBar, barNode)
        Next i
    End Sub
    ''' <summary>
    ''' Adds a temporary bar (position 1, top) named by ESKey, sets Visible and Enabled to the same
    ''' flag, and registers the bar under ESKey. Being temporary, the bar is not kept by Excel after
    ''' the session ends.
    ''' </summary>
    Private Function AddCommandBar(ByVal ESKey As String, ByVal Visible As Boolean) As CommandBar

        Dim commandBar As CommandBar
        commandBar = ExcelHost.ExcelApplication.CommandBars.Add(ESKey, 1, , True)
        With commandBar
            .Visible = Visible
            .Enabled = Visible
        End With
        _pendingItems.Add(ESKey, commandBar)
        AddCommandBar = commandBar
    End Function
    ''' <summary>
    ''' Tears down any existing bar under barId: tags are collected first and then deleted, the
    ''' entry is removed from _pendingItems, and the bar itself is deleted. Errors here are ignored,
    ''' so the rebuild below still runs. The bar is then recreated visible, with only its visible
    ''' children, unless the node's Visible attribute is 0.
    ''' </summary>
    Private Sub RebuildCommandBar(ByVal barId As String)
        Dim commandBar As CommandBar
        commandBar = Nothing
        ' 删除查找菜单
        Try
            If _pendingItems.ContainsKey(barId) = True Then
                commandBar = CType(_pendingItems.Item(barId), CommandBar)
                '删除子菜单
                Dim tags As ArrayList
                tags = New ArrayList()
                For Each control As CommandBarControl In commandBar.Controls
                    tags.Add(control.Tag)
                Next
                Dim tag As String
                For Each tag In tags
                    DeleteControlsByTag(tag)
                Next
                ' The key is removed before AddCommandBar registers it again below, so the new bar
                ' can take the same key.
                _pendingItems.Remove(barId)
                commandBar.Delete()
            End If

        Catch ex As Exception

        End Try

        '通过CustomXML获取菜单
        Dim barNode As System.Xml.XmlElement
        Try
            barNode = CustomUIState.getNode(barId)
            ' CInt needs numeric text here. Any other value raises an error that the Catch
            ' swallows, and in that case no bar is created.
            If CInt(barNode.GetAttribute("Visible")) = 0 Then
                Exit Sub
            End If
            commandBar = AddCommandBar(barId, True)
            AddBarControls(commandBar, barNode, True)
        Catch ex As Exception

        End Try

        commandBar = Nothing
    End Sub
    Private Sub AddBarControls(ByVal commandBar As CommandBar, ByVal parentNode As System.Xml.XmlElement)
        AddBarControls(commandBar, parentNode, False)
    End Sub
    ''' <summary>
    ''' When visibleOnly is False, every child is added. When it is True, only children whose
    ''' Visible converts to True are added. OrElse skips parsing Visible in the first case.
    ''' </summary>
    Private Sub AddBarControls(ByVal commandBar As CommandBar, ByVal parentNode As System.Xml.XmlElement, ByVal visibleOnly As Boolean)
        Dim childNode As System.Xml.XmlElement
        For Each childNode In parentNode.ChildNodes
            If visibleOnly = False OrElse CBool(childNode.GetAttribute("Visible")) = True Then
                AddControl(commandBar, childNode)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Appends the children of Group_0 to Excel's active menu bar. AddControl marks each one
    ''' temporary.
    ''' </summary>
    Private Sub AddMenuBarGroup()
        Dim commandBar As CommandBar = ExcelHost.ExcelApplication.CommandBars.ActiveMenuBar
        Dim groupNode As System.Xml.XmlElement
        Dim childNode As System.Xml.XmlElement
        groupNode = CustomUIState.getNode("Group_0")
        For Each childNode In groupNode.ChildNodes
            AddControl(commandBar, childNode)
        Next
    End Sub
    ''' <summary>
    ''' A node with children becomes a popup whose Tag and Parameter are its id, and the popup is
    ''' registered under that id. Its children go through the CommandBarPopup overload, which always
    ''' makes buttons, so only one popup level is built below a bar. A leaf node becomes an
    ''' icon-and-caption button. Errors are swallowed, so one bad node doesn't stop its siblings.
    ''' </summary>
    Private Sub AddControl(ByVal commandBar As CommandBar, ByVal node As System.Xml.XmlElement)
        Try
            If node.HasChildNodes = True Then
                Dim popup As CommandBarPopup = TryCast(commandBar.Controls.Add(Type:=CESControlType.CESControlPopup, Before:=System.Reflection.Missing.Value, Temporary:=True), CommandBarPopup)
                With popup
                    .Caption = ResourceExternal.LoadResString("R" & node.GetAttribute("Label"))
                    .Tag = node.GetAttribute("id")
                    ' BeginGroup is True whenever the attribute exists, whatever its value.
                    .BeginGroup = (Not (node.Attributes.GetNamedItem("beginGroup") Is Nothing))
                    .Visible = CBool(node.GetAttribute("Visible"))
                    .Enabled = .Visible
                    .Parameter = node.GetAttribute("id")
                End With
                _pendingItems.Add(popup.Parameter, popup)
                Dim childNode As System.Xml.XmlElement
                For Each childNode In node.ChildNodes
                    AddControl(popup, childNode)
                Next
            Else
                Dim button As CommandBarButton
                button = TryCast(commandBar.Controls.Add(Type:=CESControlType.CESControlButton, Before:=System.Reflection.Missing.Value, Temporary:=True), CommandBarButton)
                button.Style = MsoButtonStyle.msoButtonIconAndCaption

                ConfigureButton(button, node)

            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Inserts the button at the given position instead of at the end, and passes keyPrefix to
    ''' SetupMenuButton so that each bar's copy is set up with its own prefix.
    ''' </summary>
    Private Sub AddControl(ByVal commandBar As CommandBar, ByVal node As System.Xml.XmlElement, ByVal keyPrefix As String, ByVal position As Int32)
        Try
            Dim button As CommandBarButton
            button = TryCast(commandBar.Controls.Add(Type:=CESControlType.CESControlButton, Before:=position, Temporary:=True), CommandBarButton)
            SetupMenuButton(button, node, keyPrefix)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes controls whose tag is each prefix in _toolPrefixes followed by menuPara. This
    ''' removes one tool entry from every context bar it may have been added to.
    ''' </summary>
    Private Sub DeleteToolButtons(ByVal menuPara As String)
        Dim prefix As String
        For Each prefix In _toolPrefixes
            DeleteControlsByTag(prefix & menuPara)
        Next

    End Sub
    ''' <summary>
    ''' The bar identifiers are looked up once and cached, and the lookup is skipped while
    ''' _cachedValue1 is set. Every tool button added before is deleted first, so repeated calls
    ''' don't stack duplicates. General books stop after that clean-up.
    ''' </summary>
    Private Sub RefreshCellMenus(ByVal bookType As CESEnum_BookType)
        If _cachedValue1 Is Nothing Then
            OfficeAddInHelper.FindCellMenuIndexes(_cachedValue1, _cachedValue2, _cachedValue3, _cachedValue4)
        End If

        Dim toolRoot As System.Xml.XmlElement = Nothing
        toolRoot = CustomUIState.getNode("Tool")
        Dim toolNode As System.Xml.XmlElement
        For Each toolNode In toolRoot.ChildNodes
            DeleteToolButtons(toolNode.GetAttribute("MenuPara"))
        Next


        If bookType = CESEnum_BookType.BkGeneral Then Exit Sub

        Dim hasSecondBar As Boolean
        hasSecondBar = Not (_cachedValue2 Is Nothing)
        Dim hasTemplateBars As Boolean
        ' The second bar is used whenever it was found. The third and fourth are used only for
        ' template books, and only when the third was found.
        hasTemplateBars = Not (_cachedValue3 Is Nothing) AndAlso bookType = CESEnum_BookType.BkTmp
        Dim firstBar As CommandBar
        Dim secondBar As CommandBar
        Dim thirdBar As CommandBar
        Dim fourthBar As CommandBar
        firstBar = ExcelHost.ExcelApplication.CommandBars(_cachedValue1)
        ' Set before any insertion, so Controls(1) is still the bar's original first item. Once
        ' the new buttons are inserted above it, this separator divides them from the original
        ' items.
        firstBar.Controls(1).BeginGroup = True

        secondBar = Nothing
        thirdBar = Nothing
        fourthBar = Nothing

        If hasSecondBar = True Then
            secondBar = ExcelHost.ExcelApplication.CommandBars(_cachedValue2)
            secondBar.Controls(1).BeginGroup = True
        End If
        If hasTemplateBars = True Then
            thirdBar = ExcelHost.ExcelApplication.CommandBars(_cachedValue3)
            thirdBar.Controls(1).BeginGroup = True
            fourthBar = ExcelHost.ExcelApplication.CommandBars(_cachedValue4)
            fourthBar.Controls(1).BeginGroup = True
        End If

        Dim position As Integer
        position = 1
        Dim isCaseValue As String

        ' Non-template books take buttons with isCase 1, and template books those with isCase 0.
        isCaseValue = "1"
        If bookType = CESEnum_BookType.BkTmp Then isCaseValue = "0"
        Dim buttonNodes As System.Xml.XmlNodeList
        buttonNodes = toolRoot.SelectNodes("button[@isCase = '" & isCaseValue & "']")

        Dim menuNode As System.Xml.XmlElement
        menuNode = Nothing

        Dim buttonNode As System.Xml.XmlElement
        For Each buttonNode In buttonNodes
            ' Each button's MenuPara names a Menu_ node that supplies the button. Shape entries
            ' (isShape 1) are skipped without advancing position. For example, entries A (0), B
            ' (1) and C (0) land at positions 1 and 2 as A then C. Every bar receives the same
            ' position, so the order matches across bars.
            menuNode = CustomUIState.getNode("Menu_" & buttonNode.GetAttribute("MenuPara"))
            If menuNode.GetAttribute("isShape") = "1" Then

            Else
                AddControl(firstBar, menuNode, _toolPrefixes(0), position)
                If hasSecondBar = True Then
                    AddControl(secondBar, menuNode, _toolPrefixes(1), position)
                End If
                If hasTemplateBars = True Then
                    AddControl(thirdBar, menuNode, _toolPrefixes(2), position)
                    AddControl(fourthBar, menuNode, _toolPrefixes(3), position)
                End If
                position += 1
            End If

        Next
    End Sub
    ''' <summary>
    ''' Children of a popup are always added as buttons at its end, with an empty key prefix through
    ''' ConfigureButton, even when the node has children of its own.
    ''' </summary>
    Private Sub AddControl(ByVal popup As CommandBarPopup, ByVal node As System.Xml.XmlElement)
        Dim button As CommandBarButton
        button = TryCast(popup.Controls.Add(Type:=CESControlType.CESControlButton, Before:=System.Reflection.Missing.Value, Temporary:=True, Id:=System.Reflection.Missing.Value), CommandBarButton)
        ConfigureButton(button, node)
    End Sub

    ''' <summary>
    ''' Forwards to SetupMenuButton with an empty prefix, which is the form used for bar and popup
    ''' buttons outside the cell menus.
    ''' </summary>
    Private Sub ConfigureButton(ByRef button As CommandBarButton, ByVal node As System.Xml.XmlElement)
        SetupMenuButton(button, node, "")
    End Sub

    ''' <summary>
    ''' Builds the resource key from imageMso plus _24 for "large" and _16 for any other size. For
    ''' example, ("Save", "large") gives Save_24. A missing resource yields Nothing.
    ''' </summary>
    Function getCustomImage(imageMso As String, Optional size As String = "small") As Image
        Dim resourceKey As String = imageMso & "_" & IIf(size = "large", 24, 16)
        Return CType(LocalizedResources.Manager.GetObject(resourceKey), Bitmap)
    End Function

    ''' <summary>
    ''' Keeps Visible and Enabled equal and ignores unknown ids. Each property is written only when
    ''' it differs, which saves redundant COM calls.
    ''' </summary>
    Private Sub SetButtonVisible(ByVal buttonId As String, ByVal isVisible As Boolean)
        Try
            If _pendingItems.ContainsKey(buttonId) = False Then Exit Sub
            Dim button As CommandBarButton
            button = CType(_pendingItems.Item(buttonId), CommandBarButton)
            If button.Visible <> isVisible Then
                button.Visible = isVisible
            End If
            If button.Enabled <> isVisible Then
                button.Enabled = isVisible
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Raises ButtonClick with the Parameter string of the clicked button. cancelDefault is left
    ''' untouched.
    ''' </summary>
    Private Sub OnButtonClick(ByVal button As CommandBarButton, ByRef cancelDefault As Boolean)
        RaiseEvent ButtonClick(button.Parameter)
    End Sub

    ''' <summary>
    ''' Saves the status bar text, move direction and formula bar setting, then applies the
    ''' requested ones. moveMode 0 moves right after Enter and 1 moves down. Any other value leaves
    ''' the direction as it is, though it is still saved. Merged marks the saved values as valid for
    ''' RestoreEditMode.
    ''' </summary>
    Friend Sub SetEditMode(ByVal moveMode As Int32, ByVal statusText As String, ByVal showFormulaBar As Boolean)

        With ExcelHost.ExcelApplication.Application
            ' The existing fields are reused to hold the saved settings. Address holds the status
            ' bar text (Nothing when Excel shows its own, StatusBar False), Direction the move
            ' direction, and Locked the formula bar setting.
            _toolbarState.Address = If(TypeOf .StatusBar Is String, .StatusBar, Nothing)
            .StatusBar = statusText
            _toolbarState.Direction = .MoveAfterReturnDirection
            If moveMode = 0 Then
                .MoveAfterReturnDirection = Excel.XlDirection.xlToRight
            ElseIf moveMode = 1 Then
                .MoveAfterReturnDirection = Excel.XlDirection.xlDown
            End If
            _toolbarState.Merged = True '暂时修改了EXCEL参数来实现简单更新
            _toolbarState.Locked = .DisplayFormulaBar
            .DisplayFormulaBar = showFormulaBar
        End With
    End Sub

    ''' <summary>
    ''' Acts only after SetEditMode has run. A saved Nothing becomes False, which hands the status
    ''' bar back to Excel. Merged is not reset, so later calls reapply the same saved values.
    ''' </summary>
    Friend Sub RestoreEditMode()
        If _toolbarState.Merged = True Then
            With ExcelHost.ExcelApplication
                .StatusBar = If(_toolbarState.Address, CObj(False))
                .MoveAfterReturnDirection = _toolbarState.Direction
                .DisplayFormulaBar = _toolbarState.Locked
            End With
        End If
    End Sub

    ''' <summary>
    ''' Under Excel 2013 or later, or WPS, only the function add-in is installed. Otherwise errors
    ''' are ignored line by line, and a workbook is added when none is open and closed at the end.
    ''' </summary>
    Friend Sub InstallAddIn(ByVal fileName As String, Optional ByVal fileSuffix As String = "xla")
        If ExcelHost.Excel2013OrLater = True OrElse Me.IsWps Then
            InstallFunctionAddIn()
            Exit Sub
        End If
        On Error Resume Next
        Dim addedWorkbook As Boolean = (ExcelHost.ExcelApplication.Workbooks.Count = 0)

        If ExcelHost.Excel2013OrLater = True Then addedWorkbook = False
        If addedWorkbook = True Then ExcelHost.ExcelApplication.Workbooks.Add()
        Dim needsAdd As Boolean
        Dim index As Int32
        Dim addInCount As Int32
        Dim addInFileName As String
        addInFileName = fileName & "." & fileSuffix
        Dim addInPath As String
        addInPath = My.Application.Info.DirectoryPath & "\" & addInFileName

        addInCount = ExcelHost.ExcelApplication.AddIns.Count
        needsAdd = True
        ' Looks for the first add-in whose name matches fileName.fileSuffix, ignoring case. A copy
        ' from another folder is uninstalled and the local file is added. A copy already in the
        ' application folder is kept.
        For index = 1 To addInCount
            If UCase(ExcelHost.ExcelApplication.AddIns.Item(index).Name) = UCase(addInFileName) Then
                If ExcelHost.ExcelApplication.AddIns.Item(index).Path <> My.Application.Info.DirectoryPath Then
                    ExcelHost.ExcelApplication.AddIns.Item(index).Installed = False
                    needsAdd = True
                Else
                    needsAdd = False
                End If
                Exit For
            End If
        Next
        ' Only when a temporary workbook was opened, an installed solver.xlam is turned off and on
        ' again.
        If addedWorkbook = True Then
            For index = 1 To addInCount
                Dim addIn As Excel.AddIn
                addIn = ExcelHost.ExcelApplication.AddIns.Item(index)
                If addIn.Installed = True Then
                    If LCase(addIn.Name) = "solver.xlam" Then
                        addIn.Installed = False
                        addIn.Installed = True
                    End If
                End If
                addIn = Nothing
            Next
        End If

        If needsAdd = True Then
            ExcelHost.ExcelApplication.AddIns.Add(addInPath).Installed = True
        End If
        ' Turning the add-in off and on again makes it load afresh even when it was already
        ' installed.
        ExcelHost.ExcelApplication.AddIns(fileName).Installed = False
        ExcelHost.ExcelApplication.AddIns(fileName).Installed = True
        If addedWorkbook = True Then
            ExcelHost.ExcelApplication.Workbooks(1).Close()
        End If

    End Sub
    ''' <summary>
    ''' Registers the automation add-in EsXlFunc.MyFunctions when it is not listed, then installs it
    ''' and toggles it off and on again. A temporary workbook is opened and closed when none is
    ''' open.
    ''' </summary>
    Private Sub InstallFunctionAddIn()

        On Error Resume Next
        Dim addedWorkbook As Boolean = (ExcelHost.ExcelApplication.Workbooks.Count = 0)

        If addedWorkbook = True Then ExcelHost.ExcelApplication.Workbooks.Add()
        If ExcelHost.ExcelApplication.AddIns.Item("EsXlFunc.MyFunctions") Is Nothing Then ExcelHost.ExcelApplication.AddIns.Add("EsXlFunc.MyFunctions")
        ExcelHost.ExcelApplication.AddIns.Item("EsXlFunc.MyFunctions").Installed = True
        ExcelHost.ExcelApplication.AddIns("EsXlFunc.MyFunctions").Installed = False
        ExcelHost.ExcelApplication.AddIns("EsXlFunc.MyFunctions").Installed = True

        If addedWorkbook = True Then
            ExcelHost.ExcelApplication.Workbooks(1).Close()
        End If
    End Sub
    ''' <summary>
    ''' Turns the function add-in off when it is listed. Errors are ignored.
    ''' </summary>
    Private Sub UninstallFunctionAddIn()
        Try
            If ExcelHost.ExcelApplication.AddIns("EsXlFunc.MyFunctions") Is Nothing = False Then
                ExcelHost.ExcelApplication.AddIns("EsXlFunc.MyFunctions").Installed = False
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Unlike InstallAddIn, this continues after the function add-in and also turns off the first
    ''' add-in named fileName.fileSuffix.
    ''' </summary>
    Friend Sub UninstallAddIn(ByVal fileName As String, Optional ByVal fileSuffix As String = "xla")
        On Error Resume Next
        If ExcelHost.Excel2013OrLater = True OrElse Me.IsWps Then
            UninstallFunctionAddIn()
        End If
        Dim index As Int32
        Dim addInCount As Int32
        addInCount = ExcelHost.ExcelApplication.AddIns.Count
        For index = 1 To addInCount
            If UCase(ExcelHost.ExcelApplication.AddIns.Item(index).Name) = UCase(fileName & "." & fileSuffix) Then
                ExcelHost.ExcelApplication.AddIns.Item(index).Installed = False
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds a byRow element with one fld per column field of each area. A field spans from the
    ''' area's first row to its last row and across the width of a merged header. Columns that
    ''' continue a merge fail the Column check and are skipped. For example, in area B2:D5 with
    ''' B2:C2 merged, the fields are B2:C5 and D2:D5, and C2 is skipped.
    ''' </summary>
    Private Sub AppendRowFields(ByVal sheet As Excel.Worksheet, ByVal range As Excel.Range, ByVal parentNode As System.Xml.XmlElement)
        Dim cell As Excel.Range
        Dim index As Integer
        Dim j As Integer
        Dim areaCount As Integer
        Dim n As Integer
        Dim area As Excel.Range
        Dim fieldNode As System.Xml.XmlElement

        Dim rowNode As System.Xml.XmlElement
        rowNode = _xmlDocument.CreateElement("byRow")
        parentNode.AppendChild(rowNode)
        areaCount = range.Areas.Count
        For j = 1 To areaCount
            area = range.Areas(j)
            n = area.Columns.Count
            Dim address As String

            For index = 1 To n
                address = ""
                cell = area.Cells(1, index)
                If cell.Column <= cell.MergeArea.Column Then
                    address = sheet.Range(cell, area.Cells(area.Rows.Count, index + cell.MergeArea.Columns.Count - 1)).Address()
                    address = Replace(address, "$", "")
                    If address <> "" Then
                        fieldNode = _xmlDocument.CreateElement("fld")
                        rowNode.AppendChild(fieldNode)
                        With fieldNode
                            .SetAttribute("rng", address)
                            ' Five RowFieldHeading values are joined with the separator "##@+__+@##", so the
                            ' separator must not occur inside any of them.
                            .SetAttribute("top", RowFieldHeading(sheet, cell.Row, cell.Column, 1) _
                            & "##@+__+@##" & RowFieldHeading(sheet, cell.Row, cell.Column, 2) _
                            & "##@+__+@##" & RowFieldHeading(sheet, cell.Row, cell.Column, 3) _
                            & "##@+__+@##" & RowFieldHeading(sheet, cell.Row, cell.Column, 4) _
                            & "##@+__+@##" & RowFieldHeading(sheet, cell.Row, cell.Column, 5))
                        End With
                    End If
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Mirrors AppendRowFields for columns. Each field starts at a cell in the area's first column,
    ''' spans the full area width and covers the merged rows. For example, in area A3:F6 with A3:A4
    ''' merged, the fields are A3:F4, A5:F5 and A6:F6. Unlike the row version, errors here are
    ''' swallowed.
    ''' </summary>
    Private Sub AppendColumnFields(ByVal sheet As Excel.Worksheet, ByVal range As Excel.Range, ByVal parentNode As System.Xml.XmlElement)
        Dim index As Integer
        Dim j As Integer
        Dim areaCount As Integer
        Dim i As Integer
        Dim area As Excel.Range
        Dim cell As Excel.Range
        Dim fieldNode As System.Xml.XmlElement
        Try
            Dim columnNode As System.Xml.XmlElement
            columnNode = _xmlDocument.CreateElement("byCol")
            parentNode.AppendChild(columnNode)
            areaCount = range.Areas.Count
            For j = 1 To areaCount
                area = range.Areas(j)
                i = area.Rows.Count
                Dim address As String

                For index = 1 To i
                    address = ""
                    cell = area.Cells(index, 1)
                    If cell.Row <= cell.MergeArea.Row Then

                        address = sheet.Range(cell, area.Cells(index + cell.MergeArea.Rows.Count - 1, area.Columns.Count)).Address()

                        address = Replace(address, "$", "")
                        If address <> "" Then
                            fieldNode = _xmlDocument.CreateElement("fld")
                            columnNode.AppendChild(fieldNode)
                            With fieldNode
                                .SetAttribute("rng", address)
                                .SetAttribute("top", ColumnFieldHeading(sheet, cell.Row, cell.Column, 1) _
                                & "##@+__+@##" & ColumnFieldHeading(sheet, cell.Row, cell.Column, 2) _
                                & "##@+__+@##" & ColumnFieldHeading(sheet, cell.Row, cell.Column, 3) _
                                & "##@+__+@##" & ColumnFieldHeading(sheet, cell.Row, cell.Column, 4) _
                                & "##@+__+@##" & ColumnFieldHeading(sheet, cell.Row, cell.Column, 5))
                            End With
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes a cross element holding the full address without dollar signs. r1 and c1 come from
    ''' the range's first area, and r2 and c2 are the bottom-right of its last area. For example,
    ''' B2:D5,F7:G9 gives r1 2, c1 2, r2 9 and c2 7.
    ''' </summary>
    Private Sub AppendCrossRange(ByVal sheet As Excel.Worksheet, ByVal range As Excel.Range, ByVal parentNode As System.Xml.XmlElement)

        Dim crossNode As System.Xml.XmlElement
        Try
            crossNode = _xmlDocument.CreateElement("cross")
            parentNode.AppendChild(crossNode)
            With crossNode
                .SetAttribute("rng", Replace(range.Address(), "$", ""))

                .SetAttribute("r1", CStr(range.Row))
                .SetAttribute("c1", CStr(range.Column))
                .SetAttribute("r2", CStr(range.Areas(range.Areas.Count).Row + range.Areas(range.Areas.Count).Rows.Count - 1))
                .SetAttribute("c2", CStr(range.Areas(range.Areas.Count).Column + range.Areas(range.Areas.Count).Columns.Count - 1))

            End With
        Catch ex As Exception

        End Try
    End Sub

End Class
