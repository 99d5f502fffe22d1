' Keeps an in-memory XML description of custom menu and ribbon controls, loaded from an embedded
' resource, and a shared record of the active workbook's state, and answers label, visibility and
' id queries from both. getUIState must run first: it parses the resource into m_oXml and m_oRoot
' and indexes every element that has an id attribute in m_hMenu. getNode checks that index before
' falling back to an XPath search. The create methods rewrite the child elements of fixed bar or
' top-menu nodes from pipe-and-comma encoded lists, and the properties read those attributes back.
' The book properties read and write the single shared BookState value, and BookType and
' SetBookProp keep NotCaseBook in line with the book type.
Imports System.Xml

Friend Class CustomUIState
    ''' <summary>
    ''' These prefixes are joined to an id or an enum value to form element ids, while the two Click
    ''' names are written as onAction values on generated recent-item buttons.
    ''' </summary>
    Const casePrefix As String = "Case_"
    Const tmpPrefix As String = "Tmp_"
    Const topPrefix As String = "TopMenu_"
    Const menuPrefix As String = "Menu_"
    Const buttonClick As String = "Button_Click"
    Const newCase As String = "newCase_Click"
    Const openTmp As String = "openTmp_Click"

    ''' <summary>
    ''' BookState is a value type, so the properties below change this shared field in place rather
    ''' than a copy of it.
    ''' </summary>
    Private Shared m_oBookState As BookState
    Structure BookState
        Dim TabVisible As Boolean
        Dim NotCaseBook As Boolean
        Dim Paste As Boolean
        Dim PasteVOnly As Boolean
        Dim Security As Boolean
        Dim Bk As CESEnum_BookType
        Dim TmpPropLockFormula As Boolean
        Dim PasteKeepFormula As Boolean

        ''' <summary>
        ''' The constructor leaves PasteKeepFormula at its default of False.
        ''' </summary>
        Sub New(bTabVisible As Boolean, bNotCaseBook As Boolean, bPaste As Boolean, bPasteVOnly As Boolean, bSecurity As Boolean, bookType As CESEnum_BookType, bTmpPropLockFormula As Boolean)
            TabVisible = bTabVisible
            NotCaseBook = bNotCaseBook
            Paste = bPaste
            PasteVOnly = bPasteVOnly
            Security = bSecurity
            Bk = bookType
            TmpPropLockFormula = bTmpPropLockFormula
        End Sub
    End Structure

    ''' <summary>
    ''' Maps an id attribute to its element. getUIState fills it, getNode adds search results to it,
    ''' and createRecent removes and re-adds entries for the buttons it rebuilds.
    ''' </summary>
    Private Shared m_hMenu As New Dictionary(Of String, XmlElement)

    ''' <summary>
    ''' m_oXml owns the parsed document, and m_oRoot is its document element, which is Nothing until
    ''' getUIState has run.
    ''' </summary>
    Private Shared m_oXml As New XmlDocument
    Private Shared m_oRoot As XmlElement

    ''' <summary>
    ''' Reads an embedded resource from this assembly whose name is the class namespace, a dot,
    ''' fileName and ".xml", and returns its whole text. For example, "CustomUIState" is looked up
    ''' as the namespace plus ".CustomUIState.xml".
    ''' </summary>
    Friend Shared Function readFile(fileName As String) As String
        'reference: http://www.codeproject.com/KB/WPF/writable-ribbon.aspx?display=Print

        Dim a As System.Reflection.Assembly
        a = GetType(CustomUIState).Assembly
        Dim s As IO.Stream
        s = a.GetManifestResourceStream(GetType(CustomUIState).Namespace & "." & fileName & ".xml")
        Dim reader As New IO.StreamReader(s)
        Dim xmldoc As String
        xmldoc = reader.ReadToEnd()
        reader.Close()
        reader = Nothing
        s.Close()
        s = Nothing
        a = Nothing
        Return xmldoc

    End Function
    ''' <summary>
    ''' Reparses the resource into the shared document, so any attributes changed by earlier calls
    ''' are discarded and all cached elements are replaced.
    ''' </summary>
    Friend Shared Sub getUIState()
        Dim xml As String
        xml = readFile("CustomUIState")
        m_oXml.LoadXml(xml)
        m_oRoot = m_oXml.DocumentElement

        ' Clearing first stops the cache from pointing at elements of the previously loaded
        ' document.
        m_hMenu.Clear()
        Dim hMenus As XmlNodeList
        ' The XPath selects every descendant element that carries an id attribute, at any depth.
        hMenus = m_oRoot.SelectNodes(".//*[@id]")
        For Each n As XmlNode In hMenus
            Dim el As XmlElement
            el = n

            ' Dictionary.Add throws if two elements share an id, so ids in the resource must be
            ' unique.
            m_hMenu.Add(el.GetAttribute("id"), el)
        Next
    End Sub

    ''' <summary>
    ''' Resolves an id to its element, first from the cache, then by an XPath search from the root,
    ''' and caches what the search returns.
    ''' </summary>
    Friend Shared Function getNode(Id As String) As XmlElement
        Dim value As XmlElement

        ' For example, "Bar_Shape_5" becomes "Bar_5", so the shape or picture variant resolves to
        ' the same element.
        If Id.Contains("_Shape_") OrElse Id.Contains("_Picture_") Then       '对于Shape类获取Ribbon控件
            Id = Id.Replace("_Shape_", "_").Replace("_Picture_", "_")
        End If

        If m_hMenu.ContainsKey(Id) Then
            value = m_hMenu.Item(Id)
        Else
            ' SelectSingleNode gives Nothing when no element matches, and that Nothing is cached
            ' and returned.
            value = CType(m_oRoot.SelectSingleNode(".//*[@id = '" & Id & "']"), XmlElement)
            m_hMenu.Add(Id, value)
        End If

        Return value
    End Function
    ''' <summary>
    ''' In VB, joining an enum to a String with &amp; gives its numeric value, so the id is
    ''' "TopMenu_" followed by the number.
    ''' </summary>
    Friend Shared Function getDynamicMenuNode(Id As CESEnum_TopMenu) As XmlElement
        Return getNode(topPrefix & Id)
    End Function
    ''' <summary>
    ''' Template recents go under the Design top menu, with Tmp_ ids and the openTmp handler.
    ''' </summary>
    Friend Shared Sub createTmpRecent(strLists As String)
        createRecent(CESEnum_TopMenu.Design, tmpPrefix, strLists, openTmp)
    End Sub

    ''' <summary>
    ''' Case recents go under the Reports top menu, with Case_ ids and the newCase handler.
    ''' </summary>
    Friend Shared Sub createCaseRecent(strLists As String)
        createRecent(CESEnum_TopMenu.Reports, casePrefix, strLists, newCase)
    End Sub
    ''' <summary>
    ''' Fills the fixed children of Bar_2 from "ids|labels", pairing the comma-separated parts by
    ''' position. For example, "7,9|A,B" on a bar with four children makes the first two visible
    ''' with rtId 7 and 9, and blanks the other two with Visible "0".
    ''' </summary>
    Friend Shared Sub createShortCut(strLists As String)
        Dim menu As XmlElement
        menu = getNode("Bar_2")
        Dim iCount As Integer
        iCount = 0
        Dim arrstr, arrDm, cm As Array
        arrstr = Nothing
        arrDm = Nothing
        cm = Nothing
        If Not String.IsNullOrEmpty(strLists) Then
            If strLists.Length > 0 Then
                If Not strLists = "|" Then
                    arrstr = Split(strLists, "|")
                    arrDm = Split(arrstr.GetValue(0).ToString, ",")
                    cm = Split(arrstr.GetValue(1).ToString, ",")
                    iCount = arrDm.Length
                End If
            End If
        End If
        ' The bar's own Visible attribute holds the item count, not 0 or 1, and ShtVisible tests
        ' it for a value above zero.
        menu.SetAttribute("Visible", CStr(iCount))
        Dim icno As Integer
        icno = 0
        Dim rtid, Label, visible As String
        rtid = ""
        Label = ""
        visible = "0"
        ' Children past the list are blanked so entries from an earlier call do not stay visible,
        ' and list items beyond the number of children are dropped. Every child must be an
        ' element, because of the loop's cast.
        For Each n As Xml.XmlElement In menu.ChildNodes
            rtid = ""
            Label = ""
            visible = "0"
            If icno < iCount Then
                rtid = arrDm.GetValue(icno).ToString
                Label = cm.GetValue(icno).ToString
                visible = "1"
            End If

            With n
                .SetAttribute("Label", Label)
                .SetAttribute("rtId", rtid)
                .SetAttribute("Visible", visible)
            End With

            icno = icno + 1
        Next
    End Sub

    ''' <summary>
    ''' Follows the same pattern as createShortCut for Bar_3, with a third pipe part giving each
    ''' item's ruleType, as in "r1,r2|L1,L2|t1,t2". The count comes from the first part only.
    ''' </summary>
    Friend Shared Sub createRuleCut(strLists As String)
        Dim menu As XmlElement
        menu = getNode("Bar_3")
        Dim iCount As Integer
        iCount = 0
        Dim arrstr, arrDm, arrCm, arrType As Array
        arrstr = Nothing
        arrDm = Nothing
        arrCm = Nothing
        arrType = Nothing
        If Not String.IsNullOrEmpty(strLists) Then
            If strLists.Length > 0 Then
                If Not strLists = "|" Then
                    arrstr = Split(strLists, "|")
                    arrDm = Split(arrstr.GetValue(0).ToString, ",")
                    arrCm = Split(arrstr.GetValue(1).ToString, ",")
                    arrType = Split(arrstr.GetValue(2).ToString, ",")
                    iCount = arrDm.Length
                End If
            End If
        End If
        menu.SetAttribute("Visible", CStr(iCount))
        Dim icno As Integer
        icno = 0
        Dim ruleid, Label, ruletype, visible As String
        ruleid = ""
        Label = ""
        ruletype = ""
        visible = "0"
        For Each n As Xml.XmlElement In menu.ChildNodes
            ruleid = ""
            Label = ""
            ruletype = ""
            visible = "0"
            If icno < iCount Then
                ruleid = arrDm.GetValue(icno).ToString
                Label = arrCm.GetValue(icno).ToString
                ruletype = arrType.GetValue(icno).ToString()
                visible = "1"
            End If

            With n
                .SetAttribute("Label", Label)
                .SetAttribute("ruleId", ruleid)
                .SetAttribute("ruleType", ruletype)
                .SetAttribute("Visible", visible)
            End With

            icno = icno + 1
        Next
    End Sub

    ''' <summary>
    ''' Follows the same pattern as createShortCut for Bar_4, writing grpId instead of rtId.
    ''' </summary>
    Friend Shared Sub createGrpCut(strLists As String)
        Dim menu As XmlElement
        menu = getNode("Bar_4")
        Dim iCount As Integer
        iCount = 0
        Dim arrstr, arrDm, arrCm As Array
        arrstr = Nothing
        arrDm = Nothing
        arrCm = Nothing
        If Not String.IsNullOrEmpty(strLists) Then
            If strLists.Length > 0 Then
                If Not strLists = "|" Then
                    arrstr = Split(strLists, "|")
                    arrDm = Split(arrstr.GetValue(0).ToString, ",")
                    arrCm = Split(arrstr.GetValue(1).ToString, ",")
                    iCount = arrDm.Length
                End If
            End If
        End If
        menu.SetAttribute("Visible", CStr(iCount))
        Dim icno As Integer
        icno = 0
        Dim grpId, Label, visible As String
        grpId = ""
        Label = ""
        visible = "0"
        For Each n As Xml.XmlElement In menu.ChildNodes
            grpId = ""
            Label = ""
            visible = "0"
            If icno < iCount Then
                grpId = arrDm.GetValue(icno).ToString
                Label = arrCm.GetValue(icno).ToString
                visible = "1"
            End If

            With n
                .SetAttribute("Label", Label)
                .SetAttribute("grpId", grpId)
                .SetAttribute("Visible", visible)
            End With

            icno = icno + 1
        Next
    End Sub

    ''' <summary>
    ''' True when createGrpCut last stored a count above zero on Bar_4.
    ''' </summary>
    Friend Shared ReadOnly Property ShtGrpCutVisible As Boolean
        Get
            Return CInt(getNode("Bar_4").GetAttribute("Visible")) > 0
        End Get
    End Property
    ''' <summary>
    ''' Uses the element's own Label and falls back to Bar_4's resolved label, either custom or from
    ''' a resource, when it is empty.
    ''' </summary>
    Friend Shared ReadOnly Property ShtGrpLabel(Id As String) As String
        Get
            Dim el As XmlElement
            el = getNode(Id)

            Dim l As String
            l = el.GetAttribute("Label")
            If l.Length = 0 Then
                l = Label("Bar_4")
            End If

            Return l
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds a top menu's recent-item buttons. It removes every child after the fixed leading
    ''' ones, which is two children, or three under Reports, and uncaches their ids. It then appends
    ''' one button per id in the list.
    ''' </summary>
    Private Shared Sub createRecent(menuId As CESEnum_TopMenu, prefix As String, strLists As String, onAction As String)
        Dim c1MenuNode As XmlElement
        c1MenuNode = getNode(topPrefix & menuId)

        Dim btn As XmlElement
        '应该在前两个固定按钮后加入，而不是在最后(2012-07-28)
        Dim iFixedChildNodeCount As Integer = 2
        If menuId = CESEnum_TopMenu.Reports Then
            iFixedChildNodeCount = 3
        End If
        ' Removing from the end leaves the fixed leading children in place and in order.
        While c1MenuNode.ChildNodes.Count > iFixedChildNodeCount
            btn = c1MenuNode.ChildNodes.Item(c1MenuNode.ChildNodes.Count - 1)
            If m_hMenu.ContainsKey(btn.GetAttribute("id")) Then
                m_hMenu.Remove(btn.GetAttribute("id"))
            End If
            c1MenuNode.RemoveChild(btn)
        End While

        ' Emptying the menu happens before these early exits, so an empty list or a bare "|"
        ' leaves only the fixed children.
        If String.IsNullOrEmpty(strLists) Then
            Exit Sub
        End If

        If strLists.Length = 0 OrElse strLists = "|" Then
            Exit Sub
        End If

        Dim arrstr As Array
        Dim arrDm As Array
        Dim arrCm As Array
        arrstr = Split(strLists, "|")
        arrDm = Split(arrstr.GetValue(0).ToString, ",")
        arrCm = Split(arrstr.GetValue(1).ToString, ",")


        ' With more than two pipe parts, only the first pipe separates ids from labels, so labels
        ' keep any later pipes. For example, "1,2|a|b,c" gives ids 1 and 2 and labels "a|b" and
        ' "c".
        If arrstr.Length > 2 Then
            Dim idx As Integer
            idx = strLists.IndexOf("|")
            arrDm = Split(strLists.Substring(0, idx), ",")
            arrCm = Split(strLists.Substring(idx + 1), ",")
        End If

        Dim Ino As Integer
        Ino = 0
        Dim dmBtn As String
        ' Each id needs a label at the same position. For example, prefix "Tmp_" and id "12" give
        ' a button with id "Tmp_12" and rtId "12".
        For Each dm As String In arrDm
            btn = m_oXml.CreateElement("button")
            c1MenuNode.AppendChild(btn)
            dmBtn = prefix & dm
            With btn
                .SetAttribute("id", dmBtn)
                .SetAttribute("Label", arrCm(Ino).Replace("&", "-"))
                .SetAttribute("rtId", dm)
                .SetAttribute("Visible", "1")
                .SetAttribute("onAction", onAction)
                ' Only the first appended button gets beginGroup, which marks the start of the
                ' recent items after the fixed children.
                If Ino = 0 Then
                    .SetAttribute("beginGroup", "1")
                End If
            End With

            Ino = Ino + 1
            ' Removing before Add lets a rebuilt id replace its old cache entry instead of
            ' throwing.
            If m_hMenu.ContainsKey(dmBtn) Then
                m_hMenu.Remove(dmBtn)
            End If
            m_hMenu.Add(dmBtn, btn)
        Next
    End Sub

    ''' <summary>
    ''' The getter returns a non-empty CustomLabel if there is one. Otherwise it loads the resource
    ''' string keyed by "R" plus the Label attribute, so Label "105" loads "R105". The setter writes
    ''' CustomLabel, and setting "" brings back the resource lookup.
    ''' </summary>
    Friend Shared Property Label(Id As String) As String
        Get
            Dim sLabel As String

            sLabel = ""

            Dim el As XmlElement
            el = getNode(Id)

            If Not el.Attributes.GetNamedItem("CustomLabel") Is Nothing Then
                sLabel = el.GetAttribute("CustomLabel")
            End If

            If sLabel.Length = 0 Then
                sLabel = ResourceExternal.LoadResString("R" & el.GetAttribute("Label"))
            End If

            Return sLabel
        End Get
        Set(value As String)
            getNode(Id).SetAttribute("CustomLabel", value)
        End Set
    End Property

    ''' <summary>
    ''' Loads the resource keyed by "R" plus the LabelRibbonX attribute and always appends a CRLF.
    ''' </summary>
    Friend Shared ReadOnly Property LabelRibbonX(Id As String) As String
        Get
            Dim sLabel As String

            sLabel = ""

            Dim el As XmlElement
            el = getNode(Id)

            sLabel = ResourceExternal.LoadResString("R" & el.GetAttribute("LabelRibbonX"))
            sLabel += vbCrLf

            Return sLabel
        End Get
    End Property


    ''' <summary>
    ''' The id here puts CESApp.GetESLRMFileNum_Mp between menuPrefix and the numeric enum value,
    ''' while Visible(CESEnum_MenuPara) uses menuPrefix and the number only.
    ''' </summary>
    Friend Shared Property Label(Id As CESEnum_MenuPara) As String
        Get
            Dim menuPrefix_MenuPara As String = menuPrefix & CESApp.GetESLRMFileNum_Mp & CStr(Id)
            Return Label(menuPrefix_MenuPara)
        End Get
        Set(value As String)
            Dim menuPrefix_MenuPara As String = menuPrefix & CESApp.GetESLRMFileNum_Mp & CStr(Id)
            Label(menuPrefix_MenuPara) = value
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the String overload with "TopMenu_" plus the enum's number.
    ''' </summary>
    Friend Shared Property Visible(Id As CESEnum_TopMenu) As Boolean
        Get
            Return Visible(topPrefix & Id)
        End Get
        Set(value As Boolean)
            Visible(topPrefix & Id) = value
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the String overload with "Menu_" plus the enum's number.
    ''' </summary>
    Friend Shared Property Visible(Id As CESEnum_MenuPara) As Boolean
        Get
            Return Visible(menuPrefix & Id)
        End Get
        Set(value As Boolean)
            Visible(menuPrefix & Id) = value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the attribute text to Boolean, so "1" or a count such as "3" gives True
    ''' and "0" gives False. The setter writes "1" or "0" and shows a message instead of throwing
    ''' when the id has no element.
    ''' </summary>
    Friend Shared Property Visible(Id As String) As Boolean
        Get
            Dim el As XmlElement
            el = getNode(Id)
            Return el.GetAttribute("Visible")
        End Get
        Set(value As Boolean)
            Dim el As XmlElement
            el = getNode(Id)
            If el Is Nothing Then
                MsgBox(Id & " not exists")
            Else
                el.SetAttribute("Visible", CStr(IIf(value, 1, 0)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True when createShortCut last stored a count above zero on Bar_2.
    ''' </summary>
    Friend Shared ReadOnly Property ShtVisible As Boolean
        Get
            Return CInt(getNode("Bar_2").GetAttribute("Visible")) > 0
        End Get
    End Property
    ''' <summary>
    ''' True when createRuleCut last stored a count above zero on Bar_3.
    ''' </summary>
    Friend Shared ReadOnly Property ShtRuleCutVisible As Boolean
        Get
            Return CInt(getNode("Bar_3").GetAttribute("Visible")) > 0
        End Get
    End Property
    ''' <summary>
    ''' Uses the element's own Label and falls back to Bar_2's resolved label when it is empty.
    ''' </summary>
    Friend Shared ReadOnly Property ShtLabel(Id As String) As String
        Get
            Dim el As XmlElement
            el = getNode(Id)

            Dim l As String
            l = el.GetAttribute("Label")
            If l.Length = 0 Then
                l = Label("Bar_2")
            End If

            Return l
        End Get
    End Property
    ''' <summary>
    ''' Uses the element's own Label and falls back to Bar_3's resolved label when it is empty.
    ''' </summary>
    Friend Shared ReadOnly Property ShtRuleLabel(Id As String) As String
        Get
            Dim el As XmlElement
            el = getNode(Id)

            Dim l As String
            l = el.GetAttribute("Label")
            If l.Length = 0 Then
                l = Label("Bar_3")
            End If

            Return l
        End Get
    End Property

    ''' <summary>
    ''' Returns "" for slots the create methods blanked with Visible "0", so a cleared shortcut
    ''' gives no stale id.
    ''' </summary>
    Friend Shared ReadOnly Property rtId(Id As String) As String
        Get
            Dim el As XmlElement
            el = getNode(Id)

            If Not CBool(el.GetAttribute("Visible")) Then
                Return ""
            End If

            Return el.GetAttribute("rtId")
        End Get

    End Property

    ''' <summary>
    ''' Maps each listed menu entry to a fixed numeric face id, where several entries share a value,
    ''' and returns 0 for any entry not listed.
    ''' </summary>
    Friend Shared Function faceId(Id As CESEnum_MenuPara) As Integer

        Dim fid As Integer
        fid = 0
        Select Case Id
            Case CESEnum_MenuPara.Help

                fid = 3998

            Case CESEnum_MenuPara.TmpNew
                fid = 18
            Case CESEnum_MenuPara.TmpOpen
                fid = 23
            Case CESEnum_MenuPara.FillSelect
                fid = 23
            Case CESEnum_MenuPara.MyWork
                fid = 1992
            Case CESEnum_MenuPara.TmpProp
                fid = 917
            Case CESEnum_MenuPara.TmpAuth
                fid = 2131
            Case CESEnum_MenuPara.FldSingle
                fid = 586
            Case CESEnum_MenuPara.FldMulti
                fid = 501
            Case CESEnum_MenuPara.Table
                fid = 523
            Case CESEnum_MenuPara.Rule
                fid = 215
            Case CESEnum_MenuPara.OperationGroup
                fid = 215
            Case CESEnum_MenuPara.Workflow
                fid = 1048
            Case CESEnum_MenuPara.PrtProp
                fid = 4
            Case CESEnum_MenuPara.CaseSave
                fid = 3
            Case CESEnum_MenuPara.ApplyRule
                fid = 215
            Case CESEnum_MenuPara.FillInsRow
                fid = 296
            Case CESEnum_MenuPara.FillDelRow
                fid = 293
            Case CESEnum_MenuPara.FillInsColumn
                fid = 297
            Case CESEnum_MenuPara.FillDelColumn
                fid = 294
            Case CESEnum_MenuPara.FillLink
                fid = 1576
            Case CESEnum_MenuPara.FillPicture
                fid = 2619
            Case CESEnum_MenuPara.FillDate
                fid = 1106
            Case CESEnum_MenuPara.FillPopup
                fid = 1553
            Case CESEnum_MenuPara.FillPrevPage
                fid = 1017
            Case CESEnum_MenuPara.FillNextPage
                fid = 1018
            Case CESEnum_MenuPara.FillTempSave
                fid = 271
            Case CESEnum_MenuPara.FillUntreadWI
                fid = 326
            Case CESEnum_MenuPara.FillPrint
                fid = 4
            Case CESEnum_MenuPara.FillMerge
                fid = 798
            Case CESEnum_MenuPara.FillUnMerge

                fid = 800
            Case CESEnum_MenuPara.FillRelatedDocs
                fid = 1048
            Case CESEnum_MenuPara.GatherFingerprint
                fid = 2619
            Case Else
                fid = 0
        End Select

        Return fid
    End Function

    ''' <summary>
    ''' Sets every book flag except Security in one call and derives NotCaseBook from bk. TabVisible
    ''' is only ever switched on here, for template books, so an earlier True remains for other book
    ''' types.
    ''' </summary>
    Friend Shared Sub SetBookProp(bk As CESEnum_BookType, paste As Boolean, pasteVOnly As Boolean, tmpPropLockFormula As Boolean, Optional bPasteKeepFormula As Boolean = False)
        m_oBookState.Bk = bk
        m_oBookState.Paste = paste
        m_oBookState.PasteVOnly = pasteVOnly
        m_oBookState.TmpPropLockFormula = tmpPropLockFormula
        m_oBookState.NotCaseBook = (bk <> CESEnum_BookType.BkCase)
        m_oBookState.PasteKeepFormula = bPasteKeepFormula
        If bk = CESEnum_BookType.BkTmp Then
            TabVisible = True
        End If
    End Sub

    ''' <summary>
    ''' Only turns TabVisible on for a template book and never turns it off.
    ''' </summary>
    Friend Shared Sub SetTabVisible(bk As CESEnum_BookType)
        If bk = CESEnum_BookType.BkTmp Then
            TabVisible = True
        End If
    End Sub

    ''' <summary>
    ''' True for any book that is not a case book. For a case book, it follows the visibility of the
    ''' FillPrint menu entry.
    ''' </summary>
    Friend Shared ReadOnly Property PrintEnabled() As Boolean
        Get
            Dim bRet As Boolean
            bRet = m_oBookState.NotCaseBook
            If Not bRet Then
                bRet = Visible(CESEnum_MenuPara.FillPrint)
            End If

            Return bRet
        End Get
    End Property

    Friend Shared ReadOnly Property TmpPropLockFormula() As Boolean
        Get
            Return m_oBookState.TmpPropLockFormula
        End Get
    End Property
    ''' <summary>
    ''' The getter is True only for a case book whose Security flag is set. The setter stores the
    ''' flag whatever the book type.
    ''' </summary>
    Friend Shared Property Security() As Boolean
        Get
            If m_oBookState.NotCaseBook OrElse Not m_oBookState.Security Then
                Return False
            End If
            Return True
        End Get
        Set(value As Boolean)
            m_oBookState.Security = value
        End Set
    End Property
    Friend Shared Property TabVisible() As Boolean
        Get
            Return m_oBookState.TabVisible
        End Get
        Set(value As Boolean)
            m_oBookState.TabVisible = value
        End Set
    End Property

    Friend Shared Property PasteVisible() As Boolean
        Get
            Return m_oBookState.Paste
        End Get
        Set(value As Boolean)
            m_oBookState.Paste = value
        End Set
    End Property
    Friend Shared Property PasteVOnly() As Boolean
        Get
            Return m_oBookState.PasteVOnly
        End Get
        Set(value As Boolean)
            m_oBookState.PasteVOnly = value
        End Set
    End Property

    Friend Shared Property PasteKeepFormula() As Boolean
        Get
            Return m_oBookState.PasteKeepFormula
        End Get
        Set(value As Boolean)
            m_oBookState.PasteKeepFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the type also recomputes NotCaseBook, so both fields stay consistent.
    ''' </summary>
    Friend Shared Property BookType As CESEnum_BookType
        Get
            Return m_oBookState.Bk
        End Get
        Set(value As CESEnum_BookType)
            m_oBookState.Bk = value
            NotCaseBook = (value <> CESEnum_BookType.BkCase)
        End Set
    End Property

    ''' <summary>
    ''' Setting this directly can make it disagree with Bk until the next BookType or SetBookProp
    ''' call.
    ''' </summary>
    Friend Shared Property NotCaseBook As Boolean
        Get
            Return m_oBookState.NotCaseBook
        End Get

        Set(value As Boolean)
            m_oBookState.NotCaseBook = value
        End Set
    End Property

End Class
