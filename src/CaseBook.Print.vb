' Gathers everything a case print job needs and hands it back through four ByRef strings: the data
' XML, the table XML, the page setup XML and the shape XML. PrepareCasePrint drives the flow. It
' checks save state and the printer, builds page setup through BuildPageSetup and LoadSheetProps,
' and checks custom paper via ValidatePaperSizes. It then fetches the template through
' GetTemplateElement, strips sections and shifts ranges of non-simple tables. Last it fills cell
' values, page breaks, watermarks and shapes. The helpers parse into the shared Document and cache
' their results in _cachedTemplate and RootElement, so later calls reuse the first result instead
' of reloading from the server.
#Region "Imports"

Imports System.IO
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Runtime.InteropServices.ComTypes
Imports System.Drawing.Printing
Imports System.Windows.Forms

Imports ADODB

#End Region

Partial Class CaseBook
    Inherits SheetExporterBase

#Region "Members"

#End Region

#Region "Interface"

    ''' <summary>
    ''' 暂存用于打印的数据
    ''' </summary>
    ''' <param name="argPrintinfo"></param>
    ''' <param name="argXml"></param>
    ''' <param name="argTsXml"></param>
    ''' <param name="argXl"></param>
    ''' <param name="argShape"></param>
    ''' <returns></returns>
    Friend Function PrepareCasePrint(argPrintinfo As String, ByRef argXml As String, ByRef argTsXml As String, ByRef argXl As String, ByRef argShape As String) As Boolean
        ' Any runtime error goes to ErrorHandler, which reports it and resumes at ExitHere, so the
        ' function then returns False because the success assignment is never reached.
        On Error GoTo ErrorHandler

        ' Printing is refused until the default save has happened; the user gets a warning and the
        ' result stays False.
        If _isDefaultSaved = False Then
            EchoMessage(Localizer.GetMessage(24615), MessageBoxIcon.Warning)
            GoTo ExitHere
        End If
        ' A new PrinterSettings describes the default printer, and IsValid is False when no usable
        ' printer is available.
        Dim aPs As PrinterSettings = New PrinterSettings
        If aPs.IsValid = False Then
            EchoMessage(Localizer.GetMessage(28616), MessageBoxIcon.Warning)
            GoTo ExitHere
        End If

        ' Page setup is built before anything else because ValidatePaperSizes and every later
        ' sheet loop read its RT/Sheet nodes.
        Dim prntInfoNode As XmlElement = BuildPageSetup()
        If Me.ValidatePaperSizes(prntInfoNode) = False Then
            GoTo ExitHere
        End If

        Dim fmtEle As XmlElement = GetTemplateElement()
        If fmtEle Is Nothing Then
            EchoMessage(Localizer.GetMessage(28617), MessageBoxIcon.Warning)
            GoTo ExitHere
        End If
        Dim fmtDoc As XmlDocument = fmtEle.OwnerDocument
        ' The sections are stripped before the clone below, so the working copy never contains
        ' them either.
        StripWebContentSections(fmtEle)

        Dim sheet As Integer
        Dim prtInfo As String()

        ' argPrintinfo is comma separated and only its third item is read: "1" limits the job to
        ' the active sheet, anything else leaves sheet at -1, meaning all sheets. An input with
        ' fewer than three items raises an error that the handler catches.
        prtInfo = Split(argPrintinfo, ",")

        sheet = -1
        If prtInfo(2) = "1" Then
            '只打印当前工作表
            sheet = [Operator].activeSheetId
        End If

        ' Range shifting only runs when the report has unsaved changes; a failure there aborts the
        ' print.
        If Dirty = True Then
            If ExpandReportRows(fmtEle, prntInfoNode) = False Then
                GoTo ExitHere
            End If
        End If


        Dim shCss As XmlElement, cCss As XmlElement
        Dim nodeList As XmlNodeList
        Dim shList As XmlNodeList
        Dim tmpXmlDoc As XmlDocument

        ' A deep clone is filled with print data so the template element itself is left untouched.
        Dim fmtEle_DataVal As XmlElement = CType(fmtEle.CloneNode(True), XmlElement)

        ApplyPrintAreas(prntInfoNode, sheet)

        tmpXmlDoc = New XmlDocument

        ' When sheet is -1 the test "-1=-1" is true for every sheet; for sheet 3 it becomes "3=-1
        ' or @sh='3'", so only that sheet matches.
        shList = prntInfoNode.SelectNodes("RT/Sheet[(" & sheet & "=-1 or @sh='" & sheet & "')]")
        For Each shCss In shList
            Dim valueText As String = ""
            Dim valueExtra As String = ""
            ' For each sheet whose KeepRowColSize property is 1, Operator rewrites the data XML
            ' with that sheet's row and column sizes and the result is reparsed. Each pass starts
            ' from the previous pass's output, so sizes from several sheets accumulate.
            If CDbl(PrinterFormHelpers.GetPropValue(shCss, PrinterFormHelpers.PageSetupProp.KeepRowColSize, valueText, valueExtra, "0")) = 1 Then
                Dim dataXml As String = fmtEle_DataVal.OuterXml
                [Operator].GetRowColSize(dataXml, CInt(shCss.GetAttribute("sh")))
                tmpXmlDoc.LoadXml(dataXml)
                fmtEle_DataVal = tmpXmlDoc.DocumentElement
            End If
        Next

        shList = prntInfoNode.SelectNodes("RT/Sheet[(" & sheet & "=-1 or @sh='" & sheet & "')]")
        For Each shCss In shList
            Dim hp As String
            Dim nd As XmlNode
            Dim shId As Integer

            shId = CType(shCss.GetAttribute("sh"), Integer)

            ' Each selected sheet gets exactly one PageBreaks child, created on first need, whose
            ' HPageBreaks attribute holds what Operator reports.
            hp = [Operator].GetPageBreaks(shId)

            nd = shCss.SelectSingleNode("./PageBreaks")
            If nd Is Nothing Then
                nd = shCss.OwnerDocument.CreateElement("PageBreaks")
                shCss.AppendChild(nd)
            End If

            DirectCast(nd, XmlElement).SetAttribute("HPageBreaks", hp)
        Next

        'end of expand

        RemoveHiddenSheets(fmtEle_DataVal, sheet)

        ' 是否有单元格自动缩放
        Dim isAutoShrink As Boolean = False

        ' Auto shrink counts as on only when at least one matching property exists and none has
        ' PropValue1 "0". For example, values "1" and "0" turn it off, and no matching nodes also
        ' leave it off.
        nodeList = prntInfoNode.SelectNodes("RT/Sheet/Prop[(" & sheet & "=-1 or ../@sh='" & sheet & "') and @PropName='" & PrinterFormHelpers.PropNames(18) & "']")
        If nodeList.Count > 0 Then
            isAutoShrink = True
            For Each ppsNode As XmlElement In nodeList
                If ppsNode.GetAttribute("PropValue1") = "0" Then
                    isAutoShrink = False
                    Exit For
                End If
            Next
        End If

        Dim watermarking As XmlNode
        Dim watermarkingDoc As XmlDocument
        watermarkingDoc = New XmlDocument

        Dim xtWM As ESWaterMarking
        ' The system watermark is fetched once and used only by the "2" case below; it may be
        ' Nothing, in which case nothing is added.
        xtWM = DataLoader.GetWaterMarking("", 0)

        '处理水印

        shList = prntInfoNode.SelectNodes("RT/Sheet")

        ' Every sheet is handled here, regardless of the sheet selection. "0" or a missing
        ' watermarkingenabled property removes any watermark. "2" adds the system one only if none
        ' exists, and any other value keeps what is there.
        For i As Integer = 0 To shList.Count - 1
            shCss = CType(shList.Item(i), XmlElement)

            Dim tmpSh As XmlNode
            tmpSh = shCss.SelectSingleNode("Prop[@PropName='watermarkingenabled']")

            If Not tmpSh Is Nothing Then
                Select Case tmpSh.Attributes.GetNamedItem("PropValue1").InnerText
                    Case "0" '删除
                        watermarking = shCss.SelectSingleNode("WaterMarking")
                        If Not watermarking Is Nothing Then
                            shCss.RemoveChild(watermarking)
                        End If
                    Case "2" '自动添加
                        watermarking = shCss.SelectSingleNode("WaterMarking")
                        If watermarking Is Nothing AndAlso Not xtWM Is Nothing Then
                            watermarkingDoc.LoadXml(xtWM.ToXml(False))
                            shCss.AppendChild(shCss.OwnerDocument.ImportNode(watermarkingDoc.DocumentElement, True))
                        End If
                End Select
            Else '不存在 watermarkingenabled 节点
                watermarking = shCss.SelectSingleNode("WaterMarking")
                If Not watermarking Is Nothing Then
                    shCss.RemoveChild(watermarking)
                End If
            End If
        Next

        ' Without auto shrink, each c node with fs=1 and inf absent or 0 receives v and txt from
        ' Operator. The lookup uses the parent's i attribute plus r1 and c1. An error value clears
        ' both attributes rather than leaving stale text.
        If isAutoShrink = False Then
            Dim it As String = ""
            Dim nr1 As Integer = 0
            Dim nc1 As Integer = 0, dispCol As Integer
            Dim str As Object

            nodeList = fmtEle_DataVal.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")

            For Each cCss In nodeList
                dispCol = CType(cCss.ParentNode.Attributes.GetNamedItem("i").Value, Integer)
                nr1 = CType(cCss.GetAttribute("r1"), Integer)
                nc1 = CType(cCss.GetAttribute("c1"), Integer)

                str = [Operator].GetCellVal(dispCol, nr1, nc1, it)

                If IsError(str) = False Then
                    cCss.SetAttribute("v", CStr(str))
                    cCss.SetAttribute("txt", it)
                Else
                    cCss.SetAttribute("v", "")
                    cCss.SetAttribute("txt", "")
                End If
            Next

        End If


        nodeList = fmtEle_DataVal.SelectNodes("WebContent/cs/cssh/c[(not(@inf) or @inf=0) and @fs=1 ]")

        If sheet > -1 Then
            ' Table nodes are limited to the chosen sheet, or all of them when sheet is -1.
            nodeList = fmtEle_DataVal.SelectNodes("ts/t[@sh=" & sheet & "]")
        Else
            nodeList = fmtEle_DataVal.SelectNodes("ts/t")
        End If


        Dim res As String
        res = String.Empty
        Me.BuildTableXml(res, nodeList)
        ' An empty result becomes "<d/>", so the LoadXml into cesdoc below always gets a root
        ' element.
        If String.IsNullOrEmpty(res) Then
            res = "<d/>"
        End If
        argXml = fmtEle_DataVal.OuterXml
        argTsXml = res

        Dim dicParams As New Dictionary(Of String, Object)
        ' User info for the logged-in user fills dicParams, whose keys become watermark
        ' placeholders.
        SharedState.ServerManager.getUserInfo(dicParams, SharedState.ConnectionState.loginInfo.userId, True)

        Dim cesdoc As XmlDocument

        cesdoc = New XmlDocument()
        cesdoc.XmlResolver = Nothing
        cesdoc.LoadXml(res)

        Dim wm As XmlElement


        ' Placeholders in each watermark's word attribute are replaced in place. "<key>" takes a
        ' user info value, and "<T5.F2>" takes the txt of the first f node with i='2' under table
        ' t[@i='5'] in the table XML. Placeholders with no match are left as written.
        nodeList = prntInfoNode.SelectNodes("RT/Sheet")
        For i As Integer = 0 To nodeList.Count - 1
            shCss = CType(nodeList.Item(i), XmlElement)

            wm = CType(shCss.SelectSingleNode("WaterMarking"), XmlElement)
            If wm Is Nothing Then
                Continue For
            End If
            Dim waterMarkCSS As String

            waterMarkCSS = PubFunc.getNodeAttr(wm, "word", "")
            If String.IsNullOrEmpty(waterMarkCSS) Then
                Continue For
            End If

            'User Info
            For Each key As String In dicParams.Keys
                waterMarkCSS = waterMarkCSS.Replace("<" & key & ">", dicParams(key).ToString())
            Next

            'Table.field
            For Each tbl As XlTable In _tables
                ' Only simple-style tables supply field placeholders.
                If tbl.Style <> CESEnum_TabStyle.simple Then
                    Continue For
                End If
                Dim fld As XlField
                Dim fldKey As String
                For j As Integer = 1 To tbl.FieldCount
                    fld = tbl.Item(j)
                    fldKey = "T" & tbl.TabId & ".F" & fld.fldId
                    fldKey = "<" & fldKey & ">"
                    Dim vNode As XmlElement
                    vNode = CType(cesdoc.DocumentElement.SelectSingleNode("t[@i='" & tbl.TabId & "']/r/f[@i='" & fld.fldId & "']"), XmlElement)
                    If vNode Is Nothing Then
                        Continue For
                    End If
                    waterMarkCSS = waterMarkCSS.Replace(fldKey, PubFunc.getNodeAttr(vNode, "txt", ""))
                Next
            Next

            wm.SetAttribute("word", waterMarkCSS)
        Next

        ' end of 水印


        argXl = prntInfoNode.OuterXml

        Dim IsWholeFile As Boolean
        ' Sheet -1 means the whole workbook's shapes are requested, otherwise only those relevant
        ' to one sheet.
        If sheet = -1 Then
            IsWholeFile = True
        Else
            IsWholeFile = False
        End If

        argShape = [Operator].GetShapeXml(IsWholeFile)
        ' Shape handles in argShape are converted after Operator returns it.
        ConvertShapeHandles(argShape)

        PrepareCasePrint = True

' Cleanup runs with errors ignored, so a failure here cannot jump back into ErrorHandler.
ExitHere:
        On Error Resume Next
        fmtDoc = Nothing
        tmpXmlDoc = Nothing
        Exit Function

ErrorHandler:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "CasePrint", True, False)
        Resume ExitHere
    End Function

    ''' <summary>
    '''  打印信息
    ''' 会从服务器上取,如果有模板信息,取到模板信息即停止.
    ''' </summary>
    ''' <returns></returns>
    Private Function GetTemplateElement() As XmlElement
        ' The template is built once and cached; later calls skip the server round trip.
        If Not _cachedTemplate Is Nothing Then
            Return _cachedTemplate
        End If

        Dim obj As New cTmpRepo

        obj.Connect(SharedState.ConnectionState, "", "")

        Dim tmpCss As XmlElement
        Dim tmpHtml As String

        ' The template text comes from the repository for Path. An empty reply raises error 28618,
        ' and the marker reply "a" raises a format error.
        tmpHtml = obj.GetCss(Path, False)

        If Len(tmpHtml) = 0 Then
            ErrorControl.RaiseError(28618, "")
        End If
        If tmpHtml = "a" Then
            Err.Raise(-1, , "web 格式有误 (-2)。")
        End If

        Document.XmlResolver = Nothing
        Try
            Document.LoadXml(tmpHtml)
        Catch ex As Exception
            Err.Raise(-1, , "web 格式有误 (-3), " & ex.Message)
        End Try

        tmpCss = Document.DocumentElement


        ' The cached element is a new tp root whose first child is the parsed template and whose
        ' second is the RtTables page property XML, loaded afterwards into the same Document.
        _cachedTemplate = Document.CreateElement("tp")
        _cachedTemplate.AppendChild(tmpCss)

        '页面属性
        Document.LoadXml(RtTables.GenerateXML(False, "", "", Nothing))
        tmpCss = Document.DocumentElement
        _cachedTemplate.AppendChild(tmpCss)

        Return _cachedTemplate
    End Function


    ''' <summary>
    ''' 打印页面设置信息
    ''' </summary>
    ''' <returns></returns>
    Private Function BuildPageSetup() As XmlElement

        Dim ret As Boolean

        Dim spp As ESSheetProp
        Dim retElement As XmlElement

        spp = New ESSheetProp

        On Error GoTo ErrorHandler

        ' Stored sheet properties are loaded first, and each property read from Operator's page
        ' setup is saved into them.
        Dim pps As XmlElement = LoadSheetProps()

        Dim shNode As XmlElement
        Dim propNode As XmlElement

        Dim webInfo As String
        webInfo = [Operator].Print_GetPageSetup()

        ' An empty page setup string leaves the stored properties unchanged and they are returned
        ' as they are.
        If Len(webInfo) = 0 Then
            GoTo ExitHere
        End If

        Document.XmlResolver = Nothing
        Document.LoadXml(webInfo)
        SheetElement = Document.DocumentElement

        retElement = SheetElement

        ' Each child of the page setup root is a sheet identified by its i attribute. Each child
        ' of that node becomes one property named after the element, with its v attribute as
        ' PropValue1. Reset runs before every property so earlier values do not carry over.
        For Each shNode In retElement.ChildNodes
            ret = False
            With spp
                .PropType = 0
                .RtId = Path
                .Sh = CType(shNode.GetAttribute("i"), Integer)

                For Each propNode In shNode.ChildNodes
                    .Reset()

                    .PropName = propNode.Name
                    .PropValue1 = propNode.GetAttribute("v")

                    ReportHelpers.SaveSheetProp(pps, spp)
                Next propNode
            End With
        Next shNode


ExitHere:
        ' The stored properties element is returned both on success and after an error, so callers
        ' always get pps.
        BuildPageSetup = pps
        On Error Resume Next

        spp = Nothing
        Exit Function

ErrorHandler:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "print", True, False)
        Resume ExitHere
    End Function

    ''' <summary>
    ''' RootElement caches the repository's property XML for Path; only the first call connects and
    ''' loads.
    ''' </summary>
    Private Function LoadSheetProps() As XmlElement
        If Not RootElement Is Nothing Then
            Return RootElement
        End If

        PropRepository = New ESSheetPropRepo
        PropRepository.Connect(SharedState.ConnectionState, "", "")
        PropRepository.Init(Path, 0)

        PropRepository.Load(False)

        Document.XmlResolver = Nothing
        Document.LoadXml(PropRepository.Prop())
        RootElement = Document.DocumentElement

        Return RootElement
    End Function

#End Region

    ''' <summary>
    ''' Expects a WebContent child; each of the four sections is removed only if present, so
    ''' repeated calls are harmless.
    ''' </summary>
    Private Sub StripWebContentSections(ByRef aRoot As XmlElement)
        Dim ele As XmlElement
        Dim wcNode As XmlElement

        wcNode = CType(aRoot.SelectSingleNode("WebContent"), XmlElement)
        ele = CType(wcNode.SelectSingleNode("fs"), XmlElement)
        If Not ele Is Nothing Then
            wcNode.RemoveChild(ele)
        End If
        ele = CType(wcNode.SelectSingleNode("sts"), XmlElement)
        If Not ele Is Nothing Then
            wcNode.RemoveChild(ele)
        End If
        ele = CType(wcNode.SelectSingleNode("charts"), XmlElement)
        If Not ele Is Nothing Then
            wcNode.RemoveChild(ele)
        End If

        ele = CType(wcNode.SelectSingleNode("fcsall"), XmlElement)
        If Not ele Is Nothing Then
            wcNode.RemoveChild(ele)
        End If

    End Sub

    ''' <summary>
    ''' 对特定缩放模式的table进行缩放<br/>
    ''' 方便自动计算公式,打印缩放后的报表
    ''' </summary>
    ''' <returns></returns>
    Private Function ExpandReportRows(ByVal fmt As XmlElement, ByVal pps As XmlElement) As Boolean
        ' For each non-simple table, the live range end is compared with the stored r2 or c2 and
        ' the sheet is shifted by the difference. For example, stored r2=10 with a current Row2 of
        ' 14 gives 4 and a row shift of 4, while equal values skip the shift.
        Dim sheetNodes As XmlNodeList, shNode As XmlElement
        Dim tabId As String, tbl As XlTable

        sheetNodes = fmt.SelectNodes("ts/t[@s!=" & CESEnum_TabStyle.simple & "]")
        For Each shNode In sheetNodes
            tabId = shNode.GetAttribute("i")
            tbl = _tables.Item("T" & tabId)

            Select Case shNode.GetAttribute("s")
                Case CESEnum_TabStyle.byRow
                    Dim shRws As Integer
                    shRws = CType(tbl.CurrentRange.Row2 - shNode.GetAttribute("r2"), Integer)
                    If shRws <> 0 Then
                        ShiftSheetRange(fmt, shNode, pps, shRws, "r", 0)
                    End If
                Case CESEnum_TabStyle.byCol
                    Dim shCols As Integer
                    shCols = CType(tbl.CurrentRange.Column2 - shNode.GetAttribute("c2"), Integer)
                    If shCols <> 0 Then
                        ShiftSheetRange(fmt, shNode, pps, shCols, "c", 0)
                    End If
                Case CESEnum_TabStyle.cross

                    ' Cross tables are looked up under the "_0" key and may shift in both rows and
                    ' columns, using the same row variable for the column difference.
                    tbl = _tables.Item("T" & shNode.GetAttribute("i") & "_0")
                    Dim shRws As Integer
                    shRws = CType(tbl.CurrentRange.Row2 - shNode.GetAttribute("r2"), Integer)
                    If shRws <> 0 Then
                        ShiftSheetRange(fmt, shNode, pps, shRws, "r", 0)
                    End If

                    shRws = CType(tbl.CurrentRange.Column2 - shNode.GetAttribute("c2"), Integer)
                    If shRws <> 0 Then
                        ShiftSheetRange(fmt, shNode, pps, shRws, "c", 0)
                    End If

            End Select
        Next

        ExpandReportRows = True
        Exit Function

ErrorHandler:
        ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "expand report", True, False)
        Resume ExitHere
ExitHere:
    End Function

    ''' <summary>
    ''' Returns False on the first sheet whose named paper exists with different dimensions, after
    ''' warning the user. Unknown names are registered as custom forms instead.
    ''' </summary>
    Private Function ValidatePaperSizes(ByVal prntInfo As XmlElement) As Boolean
        Dim shNodes As XmlNodeList, shNode As XmlElement
        Dim errMsg As String
        Dim tmpSize As String
        Dim tmpName As String
        Dim tmpWidth As String
        Dim tmpHeight As String
        Dim tmpCapInfoExists As Boolean, capInfoIdx As Integer

        Dim ret As Boolean = False


        shNodes = prntInfo.SelectNodes("RT/Sheet")

        For Each shNode In shNodes
            Dim valueText As String = ""
            Dim valueExtra As String = ""
            tmpSize = PrinterFormHelpers.GetPropValue(shNode, PrinterFormHelpers.PageSetupProp.ePaperNo, valueText, valueExtra, "")
            If String.IsNullOrEmpty(tmpSize) Then
                Continue For
            End If

            ' Paper numbers up to 41, and exactly 256, are left alone; only other numbers with a
            ' paper name go on to be checked.
            If CType(tmpSize, Integer) <= 41 OrElse CType(tmpSize, Integer) = 256 Then
                Continue For
            End If

            valueText = ""
            valueExtra = ""
            tmpName = PrinterFormHelpers.GetPropValue(shNode, PrinterFormHelpers.PageSetupProp.ePaperName, valueText, valueExtra, "")
            If tmpName = "" Then
                Continue For
            End If

            valueText = ""
            valueExtra = ""
            tmpWidth = PrinterFormHelpers.GetPropValue(shNode, PrinterFormHelpers.PageSetupProp.ePaperWidth, valueText, valueExtra, "")
            valueText = ""
            valueExtra = ""
            tmpHeight = PrinterFormHelpers.GetPropValue(shNode, PrinterFormHelpers.PageSetupProp.ePaperHeight, valueText, valueExtra, "")

            ' The name is searched among PaperNames values. The matching position indexes
            ' PaperSizes, so the two collections must stay in the same order.
            tmpCapInfoExists = PrinterFormHelpers.PaperNames.Values.Cast(Of Object).Contains(tmpName)

            If tmpCapInfoExists = False Then
                PrinterFormHelpers.AddCustomForm(tmpName, CType(tmpWidth, Integer), CType(tmpHeight, Integer))
            Else
                capInfoIdx = PrinterFormHelpers.PaperNames.Values.Cast(Of Object).ToList.IndexOf(tmpName) + 1
                If PrinterFormHelpers.PaperSizes(capInfoIdx - 1).Width <> CType(tmpWidth, Double) OrElse PrinterFormHelpers.PaperSizes(capInfoIdx - 1).Height <> CType(tmpHeight, Double) Then
                    errMsg = Localizer.GetMessage(28623)
                    ' Sizes are stored in hundredths of a centimetre; for example 2100 prints as
                    ' 21.00cm in the warning, which shows the sheet's size and then the existing
                    ' form's size.
                    EchoMessage(ErrorControl.GetErrMsg(errMsg, tmpName, (CType(tmpWidth, Double) / 100).ToString("######0.00") & "cm x " & (CType(tmpHeight, Double) / 100).ToString("######0.00") & "cm", (PrinterFormHelpers.PaperSizes(capInfoIdx - 1).Width / 100).ToString("######0.00") & "cm x " & (PrinterFormHelpers.PaperSizes(capInfoIdx - 1).Height / 100).ToString("######0.00") & "cm"), MessageBoxIcon.Warning)
                    GoTo ExitHere
                    '不再查看更多
                End If
            End If
        Next


        ret = True
ExitHere:
        ValidatePaperSizes = ret
    End Function

End Class
