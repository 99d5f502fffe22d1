''' <summary>
''' Refreshes groups of ribbon controls through RibbonHost. Custom bars and menus are looked up by
''' id in CustomUIState and invalidated together with their direct children. Built-in controls are
''' invalidated by fixed ids. On hosts before version 14 the top-menu and all-bars methods
''' invalidate the whole ribbon once and return, because RibbonHost would fall back to a full
''' refresh for every single control anyway.
''' </summary>
Friend Class RibbonInvalidator
    Friend Shared Sub InvalidateBar2()
        Dim node As Xml.XmlElement = CustomUIState.getNode("Bar_2")
        InvalidateElement(node)
    End Sub
    Friend Shared Sub InvalidateBar3()
        Dim node As Xml.XmlElement = CustomUIState.getNode("Bar_3")
        InvalidateElement(node)
    End Sub
    Friend Shared Sub InvalidateBar4()
        Dim node As Xml.XmlElement = CustomUIState.getNode("Bar_4")
        InvalidateElement(node)
    End Sub
    Friend Shared Sub InvalidateTopMenu3()
        Call RibbonHost.InvalidateControl("TopMenu_" & CStr(3))
    End Sub
    Friend Shared Sub InvalidateTopMenu2()
        Call RibbonHost.InvalidateControl("TopMenu_" & CStr(2))
    End Sub
    Friend Shared Sub InvalidateTopMenu()
        If Not ExcelHost.IsVer14AndAbove Then
            ' An empty id makes RibbonHost invalidate the whole ribbon once, instead of repeating
            ' a full refresh for each control below.
            Call RibbonHost.InvalidateControl("")
            Exit Sub
        End If
        Dim node As Xml.XmlElement

        ' The order is top menu, Menu_33, bars 0 and 1, then the built-in tabs.
        node = CustomUIState.getNode("TopMenu_1")
        InvalidateElement(node)
        node = CustomUIState.getNode("Menu_33")
        InvalidateElement(node)

        InvalidateAllBars()
        InvertStdIDs()
    End Sub
    ''' <summary>
    ''' These tab ids take RibbonHost's built-in branch whenever CustomUIState has no node with that
    ''' id.
    ''' </summary>
    Private Shared Sub InvertStdIDs()
        Call RibbonHost.InvalidateControl("TabHome")
        Call RibbonHost.InvalidateControl("TabInsert")
        Call RibbonHost.InvalidateControl("TabPageLayoutExcel")
        Call RibbonHost.InvalidateControl("TabFormulas")
        Call RibbonHost.InvalidateControl("TabData")
        Call RibbonHost.InvalidateControl("TabReview")
        Call RibbonHost.InvalidateControl("TabView")
        Call RibbonHost.InvalidateControl("TabDeveloper")
        Call RibbonHost.InvalidateControl("TabAddIns")
    End Sub
    Friend Shared Sub InvalidateAllBars()
        If Not ExcelHost.IsVer14AndAbove Then
            Call RibbonHost.InvalidateControl("")
            Exit Sub
        End If

        Dim t_intBarCount As Integer
        ' Only Bar_0 and Bar_1 are covered here; Bar_2 to Bar_4 are refreshed through their own
        ' methods.
        For t_intBarCount = 0 To 1
            InvalidateBar(t_intBarCount)
        Next
    End Sub
    Friend Shared Sub InvalidateBar(ByVal i_INT_PageIndex As Integer)
        ' Index 1 looks up the node with id "Bar_1".
        Dim node As Xml.XmlElement = CustomUIState.getNode("Bar_" & CStr(i_INT_PageIndex))
        InvalidateElement(node)
    End Sub
    ''' <summary>
    ''' Only one level is refreshed: the node and its direct children, not deeper descendants. node
    ''' must not be Nothing, because HasChildNodes is read on it directly.
    ''' </summary>
    Friend Shared Sub InvalidateElement(ByVal node As Xml.XmlElement)
        Call RibbonHost.InvalidateControl(node)
        If Not node.HasChildNodes Then
            Exit Sub
        End If
        Dim child As Xml.XmlElement
        For Each child In node.ChildNodes
            Call RibbonHost.InvalidateControl(child)
        Next

    End Sub
    ''' <summary>
    ''' The id overload lets RibbonHost decide between a custom control and a built-in one.
    ''' </summary>
    Friend Shared Sub InvalidateElement(ByVal i_str_ID As String)
        Call RibbonHost.InvalidateControl(i_str_ID)
    End Sub
    ''' <summary>
    ''' All of these are built-in paste controls, so they are invalidated by their built-in ids
    ''' unless CustomUIState holds a node with the same id.
    ''' </summary>
    Friend Shared Sub InvalidatePasteControls()
        Call RibbonHost.InvalidateControl("Paste")
        Call RibbonHost.InvalidateControl("PasteMenu")
        Call RibbonHost.InvalidateControl("PasteGallery")
        Call RibbonHost.InvalidateControl("PasteGalleryMini")

        Call RibbonHost.InvalidateControl("PasteSpecialDialog")
        Call RibbonHost.InvalidateControl("PasteFormulas")
        Call RibbonHost.InvalidateControl("PasteNoBorders")
        Call RibbonHost.InvalidateControl("PasteTranspose")
        Call RibbonHost.InvalidateControl("PasteLink")
        Call RibbonHost.InvalidateControl("PasteAsHyperlink")
        Call RibbonHost.InvalidateControl("PasteAsPicture")
        Call RibbonHost.InvalidateControl("PastePictureLink")
        Call RibbonHost.InvalidateControl("PasteValues")
    End Sub
    Friend Shared Sub InvalidateCutSheetControls()
        Call RibbonHost.InvalidateControl("Cut")
        Call RibbonHost.InvalidateControl("SheetInsert")
        Call RibbonHost.InvalidateControl("SheetDelete")
        Call RibbonHost.InvalidateControl("SheetRename")

        Call RibbonHost.InvalidateControl("SheetMoveOrCopy")
        Call RibbonHost.InvalidateControl("SheetHide")
        Call RibbonHost.InvalidateControl("SheetUnhide")
        Call RibbonHost.InvalidateControl("VisualBasic")
        Call RibbonHost.InvalidateControl("MacroPlay")
        Call RibbonHost.InvalidateControl("MacroRecord")
        Call RibbonHost.InvalidateControl("MacroSecurity")
        Call RibbonHost.InvalidateControl("ControlsGallery")
        Call RibbonHost.InvalidateControl("DesignMode")
        Call RibbonHost.InvalidateControl("ControlProperties")
        Call RibbonHost.InvalidateControl("ViewCode")
        Call RibbonHost.InvalidateControl("SheetProtect")
        Call RibbonHost.InvalidateControl("Lock")
        ' The id chosen here matches the rename that BuildCustomUIXml makes on older hosts, so the
        ' control that is actually present gets refreshed.
        If Not ExcelHost.IsVer14AndAbove Then
            Call RibbonHost.InvalidateControl("ReviewProtectWorkbookMenu")
        Else
            Call RibbonHost.InvalidateControl("ReviewProtectWorkbook")
        End If
        Call RibbonHost.InvalidateControl("ReviewShareWorkbook")
        Call RibbonHost.InvalidateControl("ReviewProtectAndShareWorkbook")
        Call RibbonHost.InvalidateControl("ReviewAllowUsersToEditRanges")
    End Sub
End Class
