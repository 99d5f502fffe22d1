' Exports the active Excel workbook as one XML string rooted at a WebContent element, building
' every node through the module-level XmlDocument. ExportWorkbook switches the thread culture to
' en-US and records defined-name suffixes. It creates the fixed section elements and, when rcs is
' given, reloads a cell list from it to refresh styles and formulas. It then walks each
' worksheet's range from A1, writing merged ranges, formulas, conditional formats, validation
' rules and autofilter columns, followed by charts and pictures. StyleCounter and
' ValidationRangeCounter restart at 1 per export, so their ids run across all sheets of one
' export. A shared CleanUp block restores culture, active sheet, selection and reference style
' after both success and failure.
Imports Microsoft.Office.Interop
Imports System.Xml

Partial Module ChartXmlExporter
    ''' <summary>
    ''' Every element below is created from this one document, and ExportWorkbook also reloads it
    ''' with the rcs text, so its content changes between exports.
    ''' </summary>
    Private _xmlDocument As XmlDocument = New XmlDocument
    Private ValueBuffer(3, 73) As Object
    ''' <summary>
    ''' Reset to 1 at the start of each ExportWorkbook call.
    ''' </summary>
    Private StyleCounter As Integer
    ''' <summary>
    ''' Reset to 1 per export; each validation formula's rc node takes the current value and then
    ''' increments it, so ids stay unique across every sheet in one export.
    ''' </summary>
    Private ValidationRangeCounter As Integer
    ''' <summary>
    ''' Each name is enclosed in pipes on both sides, including the first and the last.
    ''' </summary>
    Private Const ReservedFunctionNames As String = "|ESF_NEWID|ESF_GETFLDVALUE|"
    Private StandardFontName As String
    Private Const DefaultDecimals As Integer = 10
    Private ExcelVersion As String
    ''' <summary>
    ''' Rebuilt on each export; keys are defined-name text after the "!", and values are always 1.
    ''' </summary>
    Private SheetNames As Hashtable = New Hashtable()

    ''' <summary>
    ''' Pipe-delimited tokens, including two-character operators and a single space as its own
    ''' token.
    ''' </summary>
    Private Const OperatorTokens As String = "|(|)|,|+|-|/|\|*|=|>|<|&|%|^|>=|<=|<>| |*=|=*|"

    ''' <summary>
    ''' On success cs receives the finished XML and the result is True; on any trapped error cs
    ''' becomes "" and errText holds a message. cls goes to the settings, chart and picture
    ''' exporters, and mw is both written as an attribute and passed to the picture exporter.
    ''' </summary>
    Public Function ExportWorkbook(ByRef cs As String, ByVal cls As String, ByVal rcs As String, Optional ByVal mw As String = "", Optional ByRef errText As String = "") As Boolean
        Dim str1 = ""
        Dim i, j, shi, r1, c2, c1 As Integer
        Dim ishSrc, idx, curShi, actShi, r, cc, x, tC As Integer
        Dim allRng As Excel.Range
        Dim fltRng As Excel.Range
        Dim SelRange As Excel.Range
        Dim c As Excel.Range
        Dim sht As Excel.Worksheet
        Dim node, nodecs, nodest, nodefs, nodecharts, nodecss, nodefcs, nodepic, nodeifst, nodedvs, nodeopt, nodeAutofilter, nodecssh, nodef As XmlElement
        Dim nodecls, n As XmlElement
        Dim nodeops As XmlElement = Nothing
        Dim nodeclss As XmlElement = Nothing
        Dim fvalid As Boolean
        Dim f2valid As Boolean
        Dim oldi, strColumn, s As String
        ' Captured before the culture switch so CleanUp can put it back on every exit path.
        Dim oldcul As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        On Error GoTo trap1

        ' Implicit string-to-number conversions, such as comparing the Version string with 12,
        ' then parse "." as the decimal separator whatever the user's locale.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")

        SheetNames = New Hashtable()
        For i = 1 To ExcelHost.ExcelApplication.Names.Count
            ' Keeps the text after the first "!", e.g. "Sheet1!Total" gives "Total"; with no "!",
            ' InStr returns 0 and Mid from 1 keeps the whole name.
            oldi = Mid(ExcelHost.ExcelApplication.Names.Item(i).Name, InStr(ExcelHost.ExcelApplication.Names.Item(i).Name, "!") + 1)
            If Not SheetNames.ContainsKey(oldi) Then
                SheetNames.Add(oldi, 1)
            End If
        Next
        ExcelVersion = ExcelHost.ExcelApplication.Version

        node = _xmlDocument.CreateElement("WebContent")
        node.SetAttribute("culture", System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' shi stays fixed for CleanUp to reactivate; actShi follows whichever sheet this method
        ' has activated.
        shi = ExcelHost.ExcelApplication.ActiveSheet.Index
        actShi = shi

        ' When the selection is not a Range, A1 is selected so SelRange can be read; j and c2 are
        ' the selection's top-left row and column, later used as offsets for conditional formats.
        If Not TypeOf ExcelHost.ExcelApplication.Selection Is Excel.Range Then
            ExcelHost.ExcelApplication.ActiveSheet.Range("A1").Select()
        End If
        SelRange = ExcelHost.ExcelApplication.Selection
        j = SelRange.Row
        c2 = SelRange.Column

        node.SetAttribute("mw", mw)
        node.SetAttribute("ver", "1.1")
        StandardFontName = ExcelHost.ExcelApplication.Application.StandardFont

        ' Sections are appended in this fixed order under WebContent.
        ExportSheetSettings(nodeops, cls, errText)
        node.AppendChild(nodeops)
        nodecs = _xmlDocument.CreateElement("cs")
        node.AppendChild(nodecs)
        nodefs = _xmlDocument.CreateElement("fs")
        node.AppendChild(nodefs)
        nodest = _xmlDocument.CreateElement("sts")
        node.AppendChild(nodest)
        nodecharts = _xmlDocument.CreateElement("charts")
        node.AppendChild(nodecharts)
        nodecss = _xmlDocument.CreateElement("css")
        node.AppendChild(nodecss)
        nodefcs = _xmlDocument.CreateElement("fcsall")
        node.AppendChild(nodefcs)
        nodepic = _xmlDocument.CreateElement("pics")
        node.AppendChild(nodepic)

        nodeifst = _xmlDocument.CreateElement("ifsts")
        node.AppendChild(nodeifst)

        nodedvs = _xmlDocument.CreateElement("dvsall")
        node.AppendChild(nodedvs)

        nodeopt = _xmlDocument.CreateElement("options")
        node.AppendChild(nodeopt)

        nodeAutofilter = _xmlDocument.CreateElement("autofilter")
        node.AppendChild(nodeAutofilter)

        StyleCounter = 1
        ValidationRangeCounter = 1

        AddWindowViews(nodeopt)

        ' Each child of rcs names a sheet by index in "sh" and a mode in "s"; each grandchild
        ' gives a cell by r1/c1 and a style index in "i".
        If Not String.IsNullOrEmpty(rcs) Then
            _xmlDocument.XmlResolver = Nothing
            _xmlDocument.LoadXml(rcs)
            nodeclss = _xmlDocument.DocumentElement
            For Each nodecls In nodeclss.ChildNodes
                ' Resume Next covers only the sheet lookup, so an index with no sheet skips that
                ' entry instead of aborting; both paths restore trap1 before continuing.
                On Error Resume Next
                ishSrc = CInt(nodecls.GetAttribute("sh"))
                sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(ishSrc)
                If Err.Number Then
                    Err.Clear()   ' it is because that sheet (key=sh) is deleted in web mode
                    On Error GoTo trap1
                    GoTo nextcls
                End If
                On Error GoTo trap1

                ' Mode 1 rewrites the single formula of the cell's merge-area anchor; any other
                ' mode hands the whole entry to WriteRangeFormulas. i is reused later as the sheet
                ' loop counter.
                i = CInt(nodecls.GetAttribute("s"))
                For Each n In nodecls.ChildNodes
                    r1 = CInt(n.GetAttribute("r1"))
                    c1 = CInt(n.GetAttribute("c1"))
                    c = sht.Cells(r1, c1)
                    idx = CInt(n.GetAttribute("i"))
                    ExportCellStyle(c, str1, nodecss, errText, idx, 0, Nothing)
                    ' The xl attribute takes whatever str1 holds after ExportCellStyle returns.
                    n.SetAttribute("xl", str1)

                    AddNumberFormatStyle(c, nodest, idx, Nothing)

                    If i = 1 Then
                        c = sht.Cells(CInt(n.GetAttribute("r1")), CInt(n.GetAttribute("c1")))
                        ' Only the top-left cell of a merge area can hold the formula, so that
                        ' cell is tested.
                        If c.MergeArea.Cells(1, 1).HasFormula Then
                            WriteCellFormula(ishSrc, c, nodefs)
                        End If
                    Else
                        WriteRangeFormulas(sht, n, i, nodefs, errText)
                    End If
                Next

nextcls:
            Next
        End If

        On Error GoTo trap1
        Dim bhasRS As Boolean = False

        ' i is the position within Worksheets and is written as the sheet id, while curShi is the
        ' sheet's Index, compared with actShi to decide activation.
        Dim icell As Integer = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets.Count
        For i = 1 To icell
            sht = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(i)
            If sht.Name = "_workflow" Then Continue For

            curShi = sht.Index
            nodecssh = _xmlDocument.CreateElement("cssh")
            nodecs.AppendChild(nodecssh)
            nodecssh.SetAttribute("i", i)

            allRng = sht.UsedRange
            ' r and cc are 1 only when the used range spans every row or column. For UsedRange
            ' B3:D12 they are 0, giving A1:E13, one row and column past the used range. A
            ' full-height range keeps r=1, so its end stays at the sheet's last row.
            r = IIf(sht.Rows.Count = allRng.Rows.Count, 1, 0)
            cc = IIf(sht.Columns.Count = allRng.Columns.Count, 1, 0)
            allRng = sht.Range(sht.Cells(1, 1), sht.Cells(allRng.Row + allRng.Rows.Count - r, allRng.Column + allRng.Columns.Count - cc))

            For Each c In allRng
                fvalid = False
                f2valid = False
                ' f2valid is True only when the first cell's value is not an error, not Nothing,
                ' not DBNull, and its trimmed Value2 is neither "" nor "0".
                If Not IsError((c.Cells(1, 1).Value)) Then
                    If Not c.Cells(1, 1).Value Is Nothing Then
                        If Not IsDBNull(c.Cells(1, 1).Value) Then
                            If Trim(c.Cells(1, 1).Value2) <> "" AndAlso Trim(c.Cells(1, 1).Value2) <> "0" Then
                                f2valid = True
                            End If
                        End If
                    End If
                End If
                ' On hidden sheets, only merged cells, formula cells or cells with f2valid go
                ' through AddMergedCellRange; on visible sheets every cell does.
                If Not sht.Visible.Equals(Excel.XlSheetVisibility.xlSheetVisible) Then
                    If c.MergeCells.Equals(True) Then GoTo cexp
                    If c.Cells(1, 1).HasFormula().Equals(True) Then GoTo cexp
                    If f2valid = False Then GoTo cexp2
                End If
cexp:
                ' fvalid is reset to False for each cell and read after this call, so formula and
                ' validation export depend on its value once this returns.
                AddMergedCellRange(i, c, nodecssh, nodecss, fvalid, nodeclss, errText, str1)

cexp2:
                If c.Cells(1, 1).HasFormula().Equals(True) AndAlso fvalid = False Then
                    WriteCellFormula(i, c, nodefs, errText)
                End If
                If sht.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    If c.Cells(1, 1).FormatConditions.Count > 0 Then
                        If Not c.MergeCells.Equals(True) OrElse (c.Row <= c.MergeArea.Row AndAlso c.Column <= c.MergeArea.Column) Then
                            ' Selection belongs to the active sheet, so the sheet is activated and
                            ' j/c2 are re-read. Offsets are then taken from that sheet's
                            ' selection: with the selection at C5, cell E7 gets offsets 2 and 2.
                            If curShi <> actShi Then
                                sht.Activate()
                                actShi = sht.Index
                                SelRange = ExcelHost.ExcelApplication.Selection
                                j = SelRange.Row
                                c2 = SelRange.Column
                            End If
                            ' Hosts older than version 12 use the merged-format writer; others get
                            ' the full conditional-format export.
                            If ExcelHost.ExcelApplication.Version < 12 Then
                                WriteMergedCellFormats(i, c, str1, nodefcs, nodecss, c.Row - j, c.Column - c2, errText)  '' 2003
                            Else
                                WriteFormatConditions(i, c, str1, nodefcs, nodecss, nodeifst, nodeclss, c.Row - j, c.Column - c2, errText)
                            End If
                        End If
                    End If
                End If
                If fvalid Then
                    If HasListValidation(c) Then
                        ' Switches to R1C1 at most once per export; bhasRS records the switch so
                        ' CleanUp returns to A1.
                        If Not bhasRS AndAlso ExcelHost.ExcelApplication.ReferenceStyle = Excel.XlReferenceStyle.xlA1 Then
                            ExcelHost.ExcelApplication.ReferenceStyle = Excel.XlReferenceStyle.xlR1C1
                            bhasRS = True
                        End If
                        AddValidationRules(i, c, nodedvs)
                    End If
                End If
            Next
            ' Autofilter
            If sht.AutoFilterMode Then
                ' Hidden columns are skipped. Each remaining column contributes the merge-area
                ' column of its header cell, and strColumn holds the columns already written, so a
                ' header merged across C:D yields tC=3 twice but only one rc node.
                fltRng = sht.AutoFilter.Range
                strColumn = ""
                For x = 1 To fltRng.Columns.Count
                    If CType(fltRng.Columns(x), Excel.Range).EntireColumn.Hidden.Equals(True) Then GoTo nextcol
                    tC = CType(fltRng.Cells(1, x), Excel.Range).MergeArea.Column
                    If Not ESClient10.PubFunc.ItemExists(tC, strColumn, ",") Then
                        nodef = _xmlDocument.CreateElement("rc")
                        nodeAutofilter.AppendChild(nodef)

                        nodef.SetAttribute("i", i)
                        nodef.SetAttribute("r", fltRng.Row)
                        nodef.SetAttribute("c", tC)
                    End If
                    ESClient10.PubFunc.AppItemToList(tC, strColumn, ",", False)
nextcol:
                Next
            End If
        Next

        c = Nothing

        ExportCharts(nodecharts, cls, errText)
        ExportPictures(nodepic, cls, mw, errText)
        ' Depths are computed only when at least one formula was written.
        If nodefs.HasChildNodes Then SheetLayoutHelper.ComputeAllDepths(nodefs, errText)

        cs = node.OuterXml
        ExportWorkbook = True

' Reached both on success and through Resume from trap1; the culture is restored before Resume
' Next, so later restore failures cannot reach the trap again.
CleanUp:
        System.Threading.Thread.CurrentThread.CurrentCulture = oldcul
        On Error Resume Next
        If ExcelHost.ExcelApplication.ActiveSheet.Index <> shi Then
            Dim sh1 As Object = ExcelHost.ExcelApplication.ActiveWorkbook.Sheets(shi)
            sh1.Activate()
        End If
        ' Reselects the original range only when the selection has changed.
        If (SelRange.Address <> (ExcelHost.ExcelApplication.Selection).Address) Then SelRange.Select()
        If Not c Is Nothing Then c = Nothing
        sht = Nothing
        nodeclss = Nothing
        nodest = Nothing
        nodecs = Nothing
        nodefs = Nothing
        nodecharts = Nothing

        ' The reference style is put back only when this export changed it.
        If bhasRS Then
            If ExcelHost.ExcelApplication.ReferenceStyle <> Excel.XlReferenceStyle.xlA1 Then
                ExcelHost.ExcelApplication.ReferenceStyle = Excel.XlReferenceStyle.xlA1
            End If
        End If
        Exit Function
trap1:
        ExportWorkbook = False
        cs = ""
        s = "tmp_createCS: "
        ' The failing cell's address is prefixed to the message when c is still set.
        If Not c Is Nothing Then
            s = "tmp_createCS: " & c.Address & " error :"
        End If
        errText = s & Err.Description
        Resume CleanUp

    End Function

    ''' <summary>
    ''' Appends one view/window pair for each workbook-type window of the active workbook, recording
    ''' DisplayZeros. It returns False when the application has no windows or when any error is
    ''' trapped.
    ''' </summary>
    Private Function AddWindowViews(ByRef node As XmlElement) As Boolean
        On Error GoTo trap

        Dim nodeV, nodeS As XmlElement
        If ExcelHost.ExcelApplication.Windows.Count <= 0 Then Exit Function

        For Each w As Excel.Window In ExcelHost.ExcelApplication.ActiveWorkbook.Windows
            If w.Type = Excel.XlWindowType.xlWorkbook Then
                nodeV = _xmlDocument.CreateElement("view")
                node.AppendChild(nodeV)
                nodeS = _xmlDocument.CreateElement("window")
                nodeV.AppendChild(nodeS)
                nodeS.SetAttribute("DisplayZeros", CStr(w.DisplayZeros))
            End If
        Next
        AddWindowViews = True
CleanUp:
        Exit Function
trap:
        AddWindowViews = False
        Resume CleanUp
    End Function

    ''' <summary>
    ''' True for any validation type other than 0, not just lists; any exception while reading the
    ''' type yields False.
    ''' </summary>
    Private Function HasListValidation(ByVal r As Excel.Range) As Boolean
        Try
            HasListValidation = r.Cells(1, 1).Validation.Type <> 0
        Catch e As Exception
            HasListValidation = False
        End Try
    End Function

    ''' <summary>
    ''' A merged cell exports only from its top-left cell. Each non-empty Formula1/Formula2 becomes
    ''' an fm node: t is 1 or 2, txt holds the raw text, rcs holds one rc with the next
    ''' ValidationRangeCounter, pas is filled by ParseFormulaSpec, and txt1 holds the text
    ''' afterwards. The dvs node is attached to nodeDvs only at the end, so an error leaves nothing
    ''' attached.
    ''' </summary>
    Private Function AddValidationRules(ByVal iShtI As Integer, ByVal myRange As Excel.Range, ByRef nodeDvs As XmlElement, Optional ByRef err As String = "") As Boolean
        Dim nodeF As XmlElement
        Dim nodeFT, nodeFT0 As XmlElement
        Dim rr1, cc1 As Integer
        If Not IsDBNull(myRange.MergeCells) Then
            If CBool(myRange.MergeCells) Then
                If myRange.Row > myRange.MergeArea.Row Then
                    Exit Function
                End If
                If myRange.Column > myRange.MergeArea.Column Then
                    Exit Function
                End If
            End If
        End If

        Dim nodeDvs1 As XmlElement
        Dim nodeRng As XmlElement

        On Error GoTo trap
        ' No validation on the cell means nothing is written.
        If myRange.Validation.Type = 0 Then Exit Function
        nodeDvs1 = _xmlDocument.CreateElement("dvs")

        rr1 = myRange.Row
        cc1 = myRange.Column

        Dim nodeD As XmlElement
        nodeRng = _xmlDocument.CreateElement("rng")
        nodeD = _xmlDocument.CreateElement("dv")
        nodeDvs1.AppendChild(nodeD)
        nodeD.SetAttribute("i", "1")
        nodeD.SetAttribute("t", myRange.Validation.Type)
        nodeD.SetAttribute("op", myRange.Validation.Operator)

        If (myRange.Validation.ShowInput) Then
            nodeD.SetAttribute("it", myRange.Validation.InputTitle)
            nodeD.SetAttribute("im", myRange.Validation.InputMessage)
        End If
        If myRange.Validation.ShowError Then
            nodeD.SetAttribute("as", myRange.Validation.AlertStyle)
            nodeD.SetAttribute("et", myRange.Validation.ErrorTitle)
            nodeD.SetAttribute("em", myRange.Validation.ErrorMessage)
        End If
        nodeD.SetAttribute("ib", myRange.Validation.IgnoreBlank)
        nodeD.SetAttribute("si", myRange.Validation.ShowInput)
        nodeD.SetAttribute("se", myRange.Validation.ShowError)
        nodeD.SetAttribute("ime", myRange.Validation.IMEMode)

        Dim nodeFtexts As XmlElement
        Dim nodeFT1 As XmlElement
        Dim str As String

        If (myRange.Validation.Formula1 <> "") Then
            str = myRange.Validation.Formula1
            nodeF = _xmlDocument.CreateElement("fm")
            nodeD.AppendChild(nodeF)
            nodeF.SetAttribute("t", 1)
            nodeF.SetAttribute("sh", iShtI)
            nodeFtexts = _xmlDocument.CreateElement("txt")
            nodeF.AppendChild(nodeFtexts)
            nodeFtexts.InnerText = str
            nodeFT0 = _xmlDocument.CreateElement("rcs")
            nodeF.AppendChild(nodeFT0)
            nodeFT = _xmlDocument.CreateElement("rc")
            nodeFT0.AppendChild(nodeFT)
            With nodeFT
                .SetAttribute("sh", iShtI)
                .SetAttribute("i", ValidationRangeCounter)
                ValidationRangeCounter = ValidationRangeCounter + 1
                .SetAttribute("r1", rr1)
                .SetAttribute("c1", cc1)
                .SetAttribute("r2", rr1)
                .SetAttribute("c2", cc1)
            End With

            nodeFT0 = _xmlDocument.CreateElement("pas")
            nodeF.AppendChild(nodeFT0)
            If (str <> "") Then
                ' The leading "=" is dropped and the text wrapped in commas, so ParseFormulaSpec
                ' sees a delimiter at both ends. The Mid call then strips them again, e.g.
                ' "=A1+B2" becomes ",A1+B2," and then "A1+B2".
                If (Left(str, 1) = "=") Then str = Mid(str, 2)
            End If
            str = "," & str & ","
            ParseFormulaSpec(str, nodeFT0, nodeFT, iShtI, rr1, cc1, err, 0, 0, True)

            ' str is read back after ParseFormulaSpec, so any rewriting it applied ends up in
            ' txt1.
            str = Mid(str, 2, Len(str) - 2)
            nodeFT1 = _xmlDocument.CreateElement("txt1")
            nodeF.AppendChild(nodeFT1)
            nodeFT1.InnerText = str
        End If
        If (myRange.Validation.Formula2 <> "") Then
            str = myRange.Validation.Formula2
            nodeF = _xmlDocument.CreateElement("fm")
            nodeD.AppendChild(nodeF)
            nodeF.SetAttribute("t", 2)
            nodeF.SetAttribute("sh", iShtI)
            nodeFtexts = _xmlDocument.CreateElement("txt")
            nodeF.AppendChild(nodeFtexts)
            nodeFtexts.InnerText = str
            nodeFT0 = _xmlDocument.CreateElement("rcs")
            nodeF.AppendChild(nodeFT0)
            nodeFT = _xmlDocument.CreateElement("rc")
            nodeFT0.AppendChild(nodeFT)
            With nodeFT
                .SetAttribute("sh", iShtI)
                .SetAttribute("i", ValidationRangeCounter)
                ValidationRangeCounter = ValidationRangeCounter + 1
                .SetAttribute("r1", rr1)
                .SetAttribute("c1", cc1)
                .SetAttribute("r2", rr1)
                .SetAttribute("c2", cc1)
            End With

            nodeFT0 = _xmlDocument.CreateElement("pas")
            nodeF.AppendChild(nodeFT0)
            If (str <> "") Then
                If (Left(str, 1) = "=") Then str = Mid(str, 2)
            End If
            str = "," & str & ","
            ParseFormulaSpec(str, nodeFT0, nodeFT, iShtI, rr1, cc1, err, 0, 0, True)
            str = Mid(str, 2, Len(str) - 2)
            nodeFT1 = _xmlDocument.CreateElement("txt1")
            nodeF.AppendChild(nodeFT1)
            nodeFT1.InnerText = str
        End If
        ' The rng node always describes the single anchor cell, with r1=r2 and c1=c2.
        nodeDvs.AppendChild(nodeDvs1)
        nodeDvs1.AppendChild(nodeRng)
        nodeRng.SetAttribute("sh", iShtI)
        nodeRng.SetAttribute("r1", rr1)
        nodeRng.SetAttribute("c1", cc1)
        nodeRng.SetAttribute("r2", rr1)
        nodeRng.SetAttribute("c2", cc1)

CleanUp:
        Exit Function
trap:
        Resume CleanUp
    End Function

    ''' <summary>
    ''' Writes the raw text to txt and the parsed text to txt1, using node as both parse targets.
    ''' The prefix is comma plus space, so removing the first and last characters leaves a leading
    ''' space that Trim drops, e.g. "=SUM(A1)" becomes ", SUM(A1)," then " SUM(A1)" and finally
    ''' "SUM(A1)".
    ''' </summary>
    Private Sub WriteFormulaText(ByVal myCell As Excel.Range, ByVal node As XmlElement, ByVal str As String, ByVal iShtI As Integer, ByVal iRow As Integer, ByVal iCol As Integer, ByVal safecalcul As Integer, ByVal iColumnDiff As Integer, ByRef err As String)

        node.SetAttribute("txt", str)
        If (str <> "") Then
            If (Left(str, 1) = "=") Then str = Mid(str, 2)
        End If
        str = ", " & str & ","
        ParseFormulaSpec(str, node, node, iShtI, iRow, iCol, err, safecalcul, iColumnDiff, True)
        str = Mid(str, 2, Len(str) - 2)
        node.SetAttribute("txt1", str.Trim)
    End Sub

End Module
