''' <summary>
''' Builds the ribbon markup string for the host and the contents of two dynamic top menus.
''' BuildCustomUIXml reads the stored markup and adapts it to the host version: older hosts get a
''' renamed protect-workbook control, newer ones get the 2009/07 namespace plus shape and picture
''' context menus. It then swaps numeric labels for resource strings. When FullCalcOnStart is set,
''' it moves built-in image names behind a getImage callback. The two public menu getters share
''' getDynamicItems, which turns the child nodes that CustomUIState keeps for a top menu into button
''' and separator XML.
''' </summary>
Friend Class CustomUIBuilder
    Friend Shared Function BuildCustomUIXml() As String
        Dim xmlstr As String = CustomUIState.readFile("CustomUI")
        ' Older hosts get the id ReviewProtectWorkbookMenu;
        ' RibbonInvalidator.InvalidateCutSheetControls applies the same version test, so it
        ' refreshes the matching id.
        If Not ExcelHost.IsVer14AndAbove Then
            xmlstr = xmlstr.Replace("ReviewProtectWorkbook", "ReviewProtectWorkbookMenu")
        End If
        If ExcelHost.IsVer14AndAbove Then
            ' The labels "28878" and "28879" are numeric on purpose, so the label loop below
            ' replaces them with resource strings like any other numeric label.
            Const strShapeTemplateSpace As String = "<contextMenu idMso=""ContextMenuShape""><menuSeparator id=""Sep_s{0}"" insertBeforeMso=""Cut""/>" & _
                                        "<button id=""Menu_Shape_{1}"" label=""28878"" tag=""addAct"" getVisible=""getVisible"" insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                                        "<button id=""Menu_Shape_{2}"" label=""28879"" tag=""allAct"" getVisible=""getVisible"" " & _
                                        " insertBeforeMso=""Cut"" onAction=""Button_Click"" /><menuSeparator id=""Sep_s{3}"" insertBeforeMso=""Cut""/></contextMenu>"
            Const strPicTemplateSpace As String = "<contextMenu idMso=""ContextMenuPicture""><menuSeparator id=""Sep_p{0}"" insertBeforeMso=""Cut""/>" & _
                                        "<button id=""Menu_Picture_{1}"" label=""28878"" tag=""addAct"" getVisible=""getVisible"" insertBeforeMso=""Cut"" onAction=""Button_Click"" />" & _
                                        "<button id=""Menu_Picture_{2}"" label=""28879"" tag=""allAct"" getVisible=""getVisible""" & _
                                        " insertBeforeMso=""Cut"" onAction=""Button_Click"" /><menuSeparator id=""Sep_p{3}"" insertBeforeMso=""Cut""/></contextMenu>"
            ' Arguments 70, 70, 71, 71 produce separators Sep_s70 and Sep_s71 and buttons
            ' Menu_Shape_70 and Menu_Shape_71; the picture menu uses the same numbers under the
            ' Sep_p and Menu_Picture_ prefixes, so the ids stay distinct.
            Dim strShape As String = String.Format(strShapeTemplateSpace, 70, 70, 71, 71)
            Dim strPicture As String = String.Format(strPicTemplateSpace, 70, 70, 71, 71)
            Dim str As String = String.Format("<contextMenus>{0}{1}</contextMenus>", strShape, strPicture)
            Dim xmlTemplate As String = "http://schemas.microsoft.com/office/{0}/customui"
            ' contextMenus belongs to the 2009/07 customUI schema, so the namespace must be
            ' switched before that element is added, or the markup would not match its schema.
            xmlstr = xmlstr.Replace(String.Format(xmlTemplate, "2006/01"), String.Format(xmlTemplate, "2009/07"))
            ' Inserting just before the closing tag makes contextMenus the last child of the root.
            xmlstr = xmlstr.Replace("</customUI>", str & "</customUI>")

        End If

        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xmlstr)
        ' The XPath matches every descendant whose label attribute is present and not empty.
        Dim list As Xml.XmlNodeList = doc.DocumentElement.SelectNodes(".//*[@label!='']")
        Dim t_str_Label As String = ""
        Dim node As Xml.XmlElement

        For Each node In list
            t_str_Label = node.GetAttribute("label")
            ' Only numeric labels are resource keys: "28878" is looked up as "R28878". Any other
            ' label text is kept as written.
            If IsNumeric(t_str_Label) Then
                t_str_Label = ResourceExternal.LoadResString("R" & t_str_Label)
                node.SetAttribute("label", t_str_Label)
            End If
        Next

        If ExcelHost.FullCalcOnStart Then
            Dim ctrlNode As Xml.XmlElement
            list = doc.DocumentElement.SelectNodes(".//*[@imageMso!='']")
            For Each ctrlNode In list
                ' The image name is copied into _imageMso before imageMso is removed; reversing
                ' these steps would lose the name.
                ctrlNode.SetAttribute("_imageMso", ctrlNode.Attributes("imageMso").Value)
                ctrlNode.SetAttribute("getImage", "getImage")
                ctrlNode.RemoveAttribute("imageMso")
            Next

        End If

        Return doc.OuterXml
    End Function

    Friend Shared Function GetReportsMenuXml() As String
        Return CustomUIBuilder.getDynamicItems(CESEnum_TopMenu.Reports)
    End Function
    Friend Shared Function GetDesignMenuXml() As String
        Return CustomUIBuilder.getDynamicItems(CESEnum_TopMenu.Design)
    End Function

    ''' <summary>
    ''' Returns an empty string when CustomUIState has no node for the menu, so the caller gets no
    ''' menu XML at all.
    ''' </summary>
    Private Shared Function getDynamicItems(ByVal menuID As CESEnum_TopMenu) As String
        Dim result As String = ""
        Dim subMenuNode As Xml.XmlElement = CustomUIState.getDynamicMenuNode(menuID)
        If subMenuNode Is Nothing Then
            Return result
        End If
        Const menuTemplate As String = "<menu xmlns=""http://schemas.microsoft.com/office/2006/01/customui"">" & vbCrLf
        result = menuTemplate
        Const btnTemplate As String = "<button id=""{0}"" label=""{1}""  onAction=""{2}"" />" & vbCrLf
        Const btnSaveAsTemplate As String = "<button id=""{0}"" label=""{1}"" " & _
                " getEnabled=""getVisible"" getVisible=""getVisible"" tag=""caseSaveAs"" imageMso=""FileSaveAs""" & _
                " onAction=""{2}"" />" & vbCrLf
        Const btnCopyNewTemplate As String = "<button id=""{0}"" label=""{1}"" " & _
        " getEnabled=""getVisible"" getVisible=""getVisible"" tag=""caseCopyNew"" imageMso=""Copy""" & _
        " onAction=""{2}"" />" & vbCrLf
        Const separatorTemplate As String = "<menuSeparator id=""Sep{0}"" />" & vbCrLf
        Dim str As String = ""
        Dim str2 As String = ""
        For Each node As Xml.XmlElement In subMenuNode.ChildNodes
            With node
                ' Any beginGroup attribute, whatever its value, puts a separator before the
                ' button; its id is "Sep" plus the node id, so node "Menu_5" gives "SepMenu_5".
                If (.Attributes.GetNamedItem("beginGroup") IsNot Nothing) Then
                    result &= String.Format(separatorTemplate, .GetAttribute("id"))
                End If
                ' Ids containing "Menu_" hold a resource number in the capitalised "Label"
                ' attribute; other ids carry the display text directly.
                If .GetAttribute("id").Contains("Menu_") Then
                    str2 = ResourceExternal.LoadResString("R" & .GetAttribute("Label"))
                Else
                    str2 = .GetAttribute("Label")
                End If
                ' The label goes inside an attribute value, so characters such as & and " are
                ' escaped before formatting.
                str2 = System.Security.SecurityElement.Escape(str2)
                str = .GetAttribute("onAction")
                ' The tip attribute chooses the template; the save-as and copy-new variants add
                ' the getVisible callback for visibility and enabling, a tag and a built-in image.
                If .GetAttribute("tip") = "caseSaveAs" Then
                    result &= String.Format(btnSaveAsTemplate, .GetAttribute("id"), str2, str)
                ElseIf .GetAttribute("tip") = "caseCopyNew" Then
                    result &= String.Format(btnCopyNewTemplate, .GetAttribute("id"), str2, str)
                Else
                    result &= String.Format(btnTemplate, .GetAttribute("id"), str2, str)
                End If

            End With
        Next
        result &= "</menu>"
        Return result
    End Function
End Class
