' Stands in for Excel's workbook (Microsoft.Office.Interop.Excel.Workbook) with its sheets and defined names. It is
' read from and written to real .xls/.xlsx files through NPOI, which also computes the values of its formulas.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel
    Public Interface _Workbook
        Sub Activate()
    End Interface

    Public Class Workbook
        Implements _Workbook

        Friend App As Application
        Friend IsXls As Boolean
        Friend CalcDirty As Boolean
        Friend ActiveSheetIndex As Integer = 1
        Friend ReadOnly AllNames As New List(Of Name)
        Private _password As String
        Public Property Name As String
        Public Property FullName As String
        Public Property Saved As Boolean = True
        Public ReadOnly Property ProtectStructure As Boolean
        Public ReadOnly Property ProtectWindows As Boolean
        Public ReadOnly Property Sheets As Sheets
        Public ReadOnly Property VBProject As New Microsoft.Vbe.Interop.VBProject
        Friend ReadOnly Window As Window

        Friend Sub New(app As Application, name As String)
            Me.App = app : Me.Name = name : FullName = name
            Sheets = New Sheets(Me)
            Window = New Window With {.Book = Me, .Caption = name}
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return If(System.IO.Path.IsPathRooted(FullName), System.IO.Path.GetDirectoryName(FullName), "")
            End Get
        End Property
        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return If(ActiveSheetIndex < 1 OrElse ActiveSheetIndex > Sheets.List.Count, Nothing, Sheets.List(ActiveSheetIndex - 1))
            End Get
        End Property
        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me, Nothing)
            End Get
        End Property
        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows({Window})
            End Get
        End Property
        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property
        Public ReadOnly Property Parent As Application
            Get
                Return App
            End Get
        End Property
        Friend ReadOnly Property HasFormulas As Boolean
            Get
                Return Sheets.List.Any(Function(s) s.Store.Values.Any(Function(x) x.Formula IsNot Nothing))
            End Get
        End Property

        ''' <summary>Makes this the active workbook, raising WorkbookActivate when it was not.</summary>
        Public Sub Activate() Implements _Workbook.Activate
            If App.Active Is Me Then Return
            App.Active = Me
            App.OnWorkbookActivate(Me)
        End Sub

        ''' <summary>Closes the workbook unless a WorkbookBeforeClose handler cancels; saves first when SaveChanges is True.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If Not App.Workbooks.List.Contains(Me) Then Return
            If App.OnBeforeClose(Me) Then Return
            ' An omitted SaveChanges counts as False here, so unsaved changes are dropped without
            ' a word, unlike Excel, which asks the user whether to save them.
            If CBool(Worksheet.Opt(SaveChanges, False)) Then
                If Filename Is Nothing OrElse TypeOf Filename Is System.Reflection.Missing Then Save() Else SaveAs(CStr(Filename))
            End If
            App.Workbooks.List.Remove(Me)
            If App.CopySource IsNot Nothing AndAlso App.CopySource.Sheet.Book Is Me Then App.CopySource = Nothing
            If App.Active Is Me Then
                App.Active = Nothing
                If App.Workbooks.Count > 0 Then App.Workbooks.List.Last().Activate()
            End If
        End Sub

        Public Sub Save()
            If App.OnBeforeSave(Me, False) Then Return
            If Not System.IO.Path.IsPathRooted(FullName) Then FullName = System.IO.Path.Combine(Environment.CurrentDirectory, Name & If(IsXls, ".xls", ".xlsx")) : Name = System.IO.Path.GetFileName(FullName)
            Write(FullName, IsXls)
            Saved = True
        End Sub
        ''' <summary>Saves under a new name; FileFormat 56 (xlExcel8) or a .xls name writes the Excel 97-2003 format.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                          Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange,
                          Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            If App.OnBeforeSave(Me, False) Then Return
            ' Password, WriteResPassword, ReadOnlyRecommended, CreateBackup, AccessMode and the
            ' other options are ignored, so the file is written without protection, unlike Excel,
            ' which encrypts it with Password.
            Dim f = System.IO.Path.GetFullPath(CStr(Worksheet.Opt(Filename, FullName)))
            Dim fmt = Worksheet.Opt(FileFormat, Nothing)
            ' Only the Excel 97-2003 format is told apart: any other FileFormat, a CSV or text
            ' format included, still writes an .xlsx workbook, unlike Excel, which writes the
            ' requested format.
            IsXls = If(fmt Is Nothing, f.EndsWith(".xls", StringComparison.OrdinalIgnoreCase), CInt(fmt) = XlFileFormat.xlExcel8 OrElse CInt(fmt) = -4143)
            ' A name without an extension gets the one of the format, as Excel gives it.
            If System.IO.Path.GetExtension(f) = "" Then f &= If(IsXls, ".xls", ".xlsx")
            Write(f, IsXls)
            FullName = f : Name = System.IO.Path.GetFileName(f) : Window.Caption = Name
            Saved = True
        End Sub
        Public Sub SaveCopyAs(Optional Filename As Object = Nothing)
            ' The format follows the new name's extension here, while Excel's SaveCopyAs keeps the
            ' workbook's own file format whatever name it is given.
            Write(System.IO.Path.GetFullPath(CStr(Filename)), CStr(Filename).EndsWith(".xls", StringComparison.OrdinalIgnoreCase))
        End Sub
        ''' <summary>Prints the workbook unless a WorkbookBeforePrint handler cancels: the printer's log gets each visible sheet.</summary>
        Public Sub PrintOut(Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional Copies As Object = Nothing, Optional Preview As Object = Nothing,
                            Optional ActivePrinter As Object = Nothing, Optional PrintToFile As Object = Nothing, Optional Collate As Object = Nothing, Optional PrToFileName As Object = Nothing)
            ' Nothing reaches a printer: each visible sheet's name is appended to the
            ' application's PrintLog, and From, To, Copies, Preview and the printer options are
            ' ignored, unlike Excel, which prints the requested pages.
            If App.OnBeforePrint(Me) Then Return
            For Each s In Sheets.List.Where(Function(x) x.Visible = XlSheetVisibility.xlSheetVisible)
                App.PrintLog.Add(Name & "!" & s.Name)
            Next
        End Sub
        ''' <summary>Exports the visible sheets' cell texts as a PDF file (one page a sheet).</summary>
        Public Sub ExportAsFixedFormat(Type As Object, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing,
                                       Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing)
            ' Type is ignored and a PDF is always written, unlike Excel, which writes XPS when
            ' asked. Each page holds only the cells' texts in one Helvetica font, with no formats,
            ' pictures or charts. Print areas and the other options are ignored. Every character
            ' outside printable ASCII, and each parenthesis and backslash, is printed as a
            ' question mark.
            Dim pages = Sheets.List.Where(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible).Select(Function(s)
                Dim lines = s.Store.Keys.OrderBy(Function(k) k).GroupBy(Function(k) Worksheet.RowOf(k)).Select(Function(g) String.Join("  ", g.Select(Function(k) s.GetText(Worksheet.RowOf(k), Worksheet.ColOf(k)))))
                Return String.Join("", lines.Select(Function(l, i) $"BT /F1 10 Tf 40 {800 - i * 14} Td ({New String(l.Select(Function(ch) If(ch < ChrW(127) AndAlso ch >= " "c AndAlso "()\".IndexOf(ch) < 0, ch, "?"c)).ToArray())}) Tj ET" & vbLf))
            End Function).ToList()
            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim kids As New List(Of String)
            For Each p In pages
                objs.Add($"<< /Length {p.Length} >>" & vbLf & "stream" & vbLf & p & "endstream")
                objs.Add($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents {objs.Count} 0 R >>")
                kids.Add(objs.Count & " 0 R")
            Next
            objs(1) = $"<< /Type /Pages /Kids [{String.Join(" ", kids)}] /Count {kids.Count} >>"
            Dim sb As New Text.StringBuilder("%PDF-1.4" & vbLf), offs As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offs.Add(sb.Length) : sb.Append($"{i + 1} 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = sb.Length
            sb.Append($"xref" & vbLf & $"0 {objs.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offs : sb.Append(o.ToString("D10") & " 00000 n " & vbLf) : Next
            sb.Append($"trailer << /Size {objs.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF")
            System.IO.File.WriteAllText(CStr(Filename), sb.ToString(), Text.Encoding.ASCII)
        End Sub

        Public Sub Protect(Optional Password As Object = Nothing, Optional [Structure] As Object = Nothing, Optional Windows As Object = Nothing)
            _password = CStr(If(Worksheet.Opt(Password, ""), ""))
            _ProtectStructure = CBool(Worksheet.Opt([Structure], True))
            _ProtectWindows = CBool(Worksheet.Opt(Windows, False))
        End Sub
        Public Sub Unprotect(Optional Password As Object = Nothing)
            If Not ProtectStructure AndAlso Not ProtectWindows Then Return
            If _password IsNot Nothing AndAlso _password <> CStr(If(Worksheet.Opt(Password, ""), "")) Then Throw Application.Err1004("The password you supplied is not correct.")
            _ProtectStructure = False : _ProtectWindows = False
        End Sub
        ''' <summary>Hands the address to the program that opens it (a browser, or the file's program).</summary>
        Public Sub FollowHyperlink(Address As String, Optional SubAddress As Object = Nothing, Optional NewWindow As Object = Nothing, Optional AddHistory As Object = Nothing,
                                   Optional ExtraInfo As Object = Nothing, Optional Method As Object = Nothing, Optional HeaderInfo As Object = Nothing)
            ' Nothing is opened: the address only goes into the application's FollowedLinks list,
            ' and SubAddress and the other arguments are ignored, unlike Excel, which opens it in
            ' the program its type calls for.
            App.FollowedLinks.Add(Address)
        End Sub

        Friend Sub DeleteSheet(sh As Worksheet)
            If ProtectStructure Then Throw Application.Err1004("The workbook is protected.")
            If Sheets.List.Where(Function(s) s.Visible = XlSheetVisibility.xlSheetVisible).Count() = 1 AndAlso sh.Visible = XlSheetVisibility.xlSheetVisible Then
                Throw Application.Err1004("A workbook must contain at least one visible worksheet.")
            End If
            Dim i = sh.Index
            Sheets.List.Remove(sh)
            For Each n In AllNames.Where(Function(x) x.Scope Is sh).ToList() : AllNames.Remove(n) : Next
            RenameRefs(sh.Name, Nothing)
            If ActiveSheetIndex >= i AndAlso ActiveSheetIndex > 1 Then ActiveSheetIndex -= 1
            Saved = False
        End Sub

        ''' <summary>Rewrites a formula's references to a sheet: renamed, or #REF! when it is deleted (newName Nothing).</summary>
        Friend Sub RenameRefs(oldName As String, newName As String)
            Dim q = Function(n As String) If(Text.RegularExpressions.Regex.IsMatch(n, "^[A-Za-z_][\w.]*$"), n, "'" & n.Replace("'", "''") & "'")
            Dim re As New Text.RegularExpressions.Regex("(?<![\w.])(" & Text.RegularExpressions.Regex.Escape(oldName) & "|'" & Text.RegularExpressions.Regex.Escape(oldName.Replace("'", "''")) & "')!(\$?[A-Za-z]{1,3}\$?\d+(?::\$?[A-Za-z]{1,3}\$?\d+)?)?", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim fix = Function(f As String) re.Replace(f, Function(m) If(newName Is Nothing, "#REF!", q(newName) & "!" & m.Groups(2).Value))
            For Each s In Sheets.List
                For Each x In s.Store.Values.Where(Function(c) c.Formula IsNot Nothing) : x.Formula = fix(x.Formula) : Next
            Next
            For Each n In AllNames : n.RefersTo = fix(CStr(n.RefersTo)) : Next
        End Sub
        ''' <summary>Moves the references to cells of sh as its cells moved (Insert/Delete); references to deleted cells become #REF!.</summary>
        Friend Sub MoveRefs(sh As Worksheet, move As Func(Of Integer, Integer, Integer()))
            For Each s In Sheets.List
                For Each x In s.Store.Values.Where(Function(c) c.Formula IsNot Nothing)
                    x.Formula = XlRef.MapA1(x.Formula, Function(sp, r, ra, c, ca) MoveRef(sp, r, ra, c, ca, If(sp = "", s, Nothing), sh, move))
                Next
            Next
            For Each n In AllNames
                n.RefersTo = XlRef.MapA1(CStr(n.RefersTo), Function(sp, r, ra, c, ca) MoveRef(sp, r, ra, c, ca, Nothing, sh, move))
            Next
        End Sub
        Private Function MoveRef(sp As String, r As Integer, ra As Boolean, c As Integer, ca As Boolean, home As Worksheet, sh As Worksheet, move As Func(Of Integer, Integer, Integer())) As String
            Dim target = If(sp = "", home, Sheets.List.FirstOrDefault(Function(s) String.Equals(s.Name, sp.TrimEnd("!"c).Trim("'"c).Replace("''", "'"), StringComparison.OrdinalIgnoreCase)))
            Dim t = If(target Is sh, move(r, c), New Integer() {r, c})
            If t Is Nothing Then Return sp & "#REF!"
            Return sp & If(ca, "$", "") & XlRef.ColName(t(1)) & If(ra, "$", "") & t(0)
        End Function

        Friend Function FindName(text As String, sh As Worksheet) As Name
            Return If(AllNames.FirstOrDefault(Function(n) n.Scope Is sh AndAlso String.Equals(n.ShortName, text, StringComparison.OrdinalIgnoreCase)),
                      AllNames.FirstOrDefault(Function(n) n.Scope Is Nothing AndAlso String.Equals(n.ShortName, text, StringComparison.OrdinalIgnoreCase)))
        End Function

        ' ---- formulas: computed by NPOI's evaluator over a copy of the workbook ----
        Friend Sub EnsureCalculated()
            If CalcDirty AndAlso App.Calculation <> XlCalculation.xlCalculationManual Then Recalculate(False)
        End Sub
        Friend Sub Recalculate(full As Boolean)
            CalcDirty = False
            Dim wb = ToNpoi(False, False)
            Dim ev = wb.GetCreationHelper().CreateFormulaEvaluator()
            For i = 0 To Sheets.List.Count - 1
                Dim ns = wb.GetSheetAt(i)
                For Each p In Sheets.List(i).Store.Where(Function(x) x.Value.Formula IsNot Nothing)
                    Dim v As Object
                    Try
                        Dim cv = ev.Evaluate(ns.GetRow(Worksheet.RowOf(p.Key) - 1).GetCell(Worksheet.ColOf(p.Key) - 1))
                        Select Case cv.CellType
                            Case CellType.Numeric : v = cv.NumberValue
                            Case CellType.String : v = If(cv.StringValue = "", Nothing, cv.StringValue)
                            Case CellType.Boolean : v = cv.BooleanValue
                            Case CellType.Error : v = -2146828288 + 2000 + CInt(cv.ErrorValue)
                            Case Else : v = Nothing
                        End Select
                    Catch ex As Exception
                        v = -2146826259
                    End Try
                    p.Value.Value = v
                Next
            Next
        End Sub

        ' ---- files ----
        Private Shared ReadOnly HAlign As New Dictionary(Of Integer, HorizontalAlignment) From {
            {1, HorizontalAlignment.General}, {-4131, HorizontalAlignment.Left}, {-4108, HorizontalAlignment.Center}, {-4152, HorizontalAlignment.Right},
            {-4130, HorizontalAlignment.Justify}, {7, HorizontalAlignment.CenterSelection}, {-4117, HorizontalAlignment.Distributed}, {5, HorizontalAlignment.Fill}}
        Private Shared ReadOnly VAlign As New Dictionary(Of Integer, VerticalAlignment) From {
            {-4160, VerticalAlignment.Top}, {-4108, VerticalAlignment.Center}, {-4107, VerticalAlignment.Bottom}, {-4130, VerticalAlignment.Justify}, {-4117, VerticalAlignment.Distributed}}
        ''' <summary>Excel line style and weight of each NPOI border style.</summary>
        Private Shared ReadOnly Lines As New Dictionary(Of BorderStyle, Integer()) From {
            {BorderStyle.Thin, {1, 2}}, {BorderStyle.Medium, {1, -4138}}, {BorderStyle.Thick, {1, 4}}, {BorderStyle.Hair, {1, 1}},
            {BorderStyle.Dashed, {-4115, 2}}, {BorderStyle.Dotted, {-4118, 2}}, {BorderStyle.Double, {-4119, 4}}, {BorderStyle.DashDot, {4, 2}}}

        Friend Function ToNpoi(xls As Boolean, styles As Boolean) As IWorkbook
            Dim wb As IWorkbook = If(xls, CType(New NPOI.HSSF.UserModel.HSSFWorkbook(), IWorkbook), New NPOI.XSSF.UserModel.XSSFWorkbook())
            Dim made As New Dictionary(Of String, ICellStyle)
            For Each s In Sheets.List
                Dim ns = wb.CreateSheet(s.Name)
                Dim dp = If(styles AndAlso (s.Shapes.Count > 0 OrElse s.Store.Values.Any(Function(x) x.Note IsNot Nothing)), ns.CreateDrawingPatriarch(), Nothing)
                If s.Visible <> XlSheetVisibility.xlSheetVisible Then wb.SetSheetHidden(wb.GetSheetIndex(ns), If(s.Visible = XlSheetVisibility.xlSheetHidden, SheetState.Hidden, SheetState.VeryHidden))
                For Each p In s.Store.OrderBy(Function(x) x.Key)
                    Dim r = Worksheet.RowOf(p.Key) - 1, x = p.Value
                    Dim c = If(ns.GetRow(r), ns.CreateRow(r)).CreateCell(Worksheet.ColOf(p.Key) - 1)
                    Dim v = x.Value
                    If x.Formula IsNot Nothing Then
                        Try
                            c.SetCellFormula(x.Formula.Substring(1))
                        Catch ex As Exception
                            v = If(v, "")
                        End Try
                    End If
                    If c.CellType <> CellType.Formula Then
                        If TypeOf v Is Double Then
                            c.SetCellValue(CDbl(v))
                        ElseIf TypeOf v Is Boolean Then
                            c.SetCellValue(CBool(v))
                        ElseIf TypeOf v Is Integer Then
                            c.SetCellErrorValue(CByte(CInt(v) + 2146826288))
                        ElseIf v IsNot Nothing Then
                            c.SetCellValue(CStr(v))
                        End If
                    End If
                    If styles AndAlso x.Fmt IsNot Nothing AndAlso x.Fmt.Count > 0 Then c.CellStyle = StyleFor(wb, s, Worksheet.RowOf(p.Key), Worksheet.ColOf(p.Key), x.Fmt, made)
                    If styles AndAlso x.Note IsNot Nothing Then
                        Dim a = wb.GetCreationHelper().CreateClientAnchor()
                        a.Col1 = c.ColumnIndex + 1 : a.Row1 = r : a.Col2 = c.ColumnIndex + 3 : a.Row2 = r + 3
                        c.CellComment = dp.CreateCellComment(a)
                        c.CellComment.String = wb.GetCreationHelper().CreateRichTextString(x.Note)
                    End If
                    Dim h = s.Hyperlinks.List.FirstOrDefault(Function(l) l.Shape Is Nothing AndAlso Worksheet.Key(l.Row, l.Col) = p.Key)
                    If styles AndAlso h IsNot Nothing Then
                        Dim link = wb.GetCreationHelper().CreateHyperlink(If(h.Address = "", HyperlinkType.Document, If(h.Address Like "*://*" OrElse h.Address Like "mailto:*", HyperlinkType.Url, HyperlinkType.File)))
                        ' The file holds an address as a URI reference; one that is none (an http address with no host) is kept escaped.
                        Dim addr = If(h.Address = "", h.SubAddress, h.Address), u As Uri = Nothing
                        link.Address = If(h.Address = "" OrElse Uri.TryCreate(addr, UriKind.RelativeOrAbsolute, u), addr, Uri.EscapeDataString(addr))
                        c.Hyperlink = link
                    End If
                Next
                If Not styles Then Continue For
                For Each m In s.Merges : ns.AddMergedRegion(New CellRangeAddress(m.R1 - 1, m.R2 - 1, m.C1 - 1, m.C2 - 1)) : Next
                For Each rh In s.RowHeights.Keys.Union(s.HiddenRows)
                    Dim row = If(ns.GetRow(rh - 1), ns.CreateRow(rh - 1))
                    If s.RowHeights.ContainsKey(rh) Then row.HeightInPoints = CSng(s.RowHeights(rh))
                    row.ZeroHeight = s.HiddenRows.Contains(rh)
                Next
                For Each cw In s.ColWidths : ns.SetColumnWidth(cw.Key - 1, CInt(Math.Min(cw.Value, 255) * 256)) : Next
                For Each hc In s.HiddenCols : ns.SetColumnHidden(hc - 1, True) : Next
                ' Only shapes holding picture data are written, so form controls and embedded
                ' charts do not reach the saved file, unlike Excel, which keeps them.
                For Each p In s.Shapes.List.Where(Function(x) x.PictureData IsNot Nothing)
                    Dim kind = If(p.PictureData(0) = &H89, PictureType.PNG, If(p.PictureData(0) = &HFF, PictureType.JPEG, If(p.PictureData(0) = AscW("B"c), PictureType.BMP, PictureType.PNG)))
                    Dim a = wb.GetCreationHelper().CreateClientAnchor(), tl = p.TopLeftCell, br = p.BottomRightCell
                    a.Col1 = tl.Column - 1 : a.Row1 = tl.Row - 1 : a.Col2 = br.Column : a.Row2 = br.Row
                    Dim pic = dp.CreatePicture(a, wb.AddPicture(p.PictureData, kind))
                    If TypeOf pic Is NPOI.XSSF.UserModel.XSSFPicture Then DirectCast(pic, NPOI.XSSF.UserModel.XSSFPicture).Name = p.Name
                Next
                If s.ProtectContents Then ns.ProtectSheet(If(s.Password, ""))
            Next
            For Each n In AllNames
                ' A name that NPOI refuses is left out of the file without an error, whereas Excel
                ' keeps every defined name when it saves.
                Try
                    Dim nn = wb.CreateName()
                    nn.NameName = n.ShortName
                    If n.Scope IsNot Nothing Then nn.SheetIndex = n.Scope.Index - 1
                    nn.RefersToFormula = CStr(n.RefersTo).TrimStart("="c)
                Catch ex As Exception
                End Try
            Next
            If styles AndAlso Sheets.List.Count > 0 Then wb.SetActiveSheet(ActiveSheetIndex - 1)
            Return wb
        End Function

        Private Function StyleFor(wb As IWorkbook, s As Worksheet, r As Integer, c As Integer, f As Dictionary(Of String, Object), made As Dictionary(Of String, ICellStyle)) As ICellStyle
            Dim keys = {"NumberFormat", "Locked", "FormulaHidden", "HorizontalAlignment", "VerticalAlignment", "WrapText", "Font.Name", "Font.Size", "Font.Bold",
                        "Font.Italic", "Font.Underline", "Font.ColorIndex", "Interior.ColorIndex", "B7.LineStyle", "B7.Weight", "B8.LineStyle", "B8.Weight",
                        "B9.LineStyle", "B9.Weight", "B10.LineStyle", "B10.Weight"}
            Dim vals = keys.Select(Function(k) s.Fmt(r, c, k)).ToArray()
            Dim sig = String.Join("|", vals)
            If made.ContainsKey(sig) Then Return made(sig)
            Dim st = wb.CreateCellStyle()
            st.DataFormat = wb.CreateDataFormat().GetFormat(CStr(vals(0)))
            st.IsLocked = CBool(vals(1)) : st.IsHidden = CBool(vals(2))
            If HAlign.ContainsKey(CInt(vals(3))) Then st.Alignment = HAlign(CInt(vals(3)))
            If VAlign.ContainsKey(CInt(vals(4))) Then st.VerticalAlignment = VAlign(CInt(vals(4)))
            st.WrapText = CBool(vals(5))
            Dim fnt = wb.CreateFont()
            fnt.FontName = CStr(vals(6)) : fnt.FontHeightInPoints = CDbl(vals(7)) : fnt.IsBold = CBool(vals(8)) : fnt.IsItalic = CBool(vals(9))
            fnt.Underline = If(CInt(vals(10)) = 2, FontUnderlineType.Single, FontUnderlineType.None)
            If CInt(vals(11)) > 0 Then fnt.Color = CShort(CInt(vals(11)) + 7)
            st.SetFont(fnt)
            If CInt(vals(12)) > 0 Then st.FillForegroundColor = CShort(CInt(vals(12)) + 7) : st.FillPattern = FillPattern.SolidForeground
            Dim bs = Enumerable.Range(0, 4).Select(Function(i) If(CInt(vals(13 + i * 2)) = -4142, BorderStyle.None,
                Lines.Where(Function(l) l.Value(0) = CInt(vals(13 + i * 2)) AndAlso l.Value(1) = CInt(vals(14 + i * 2))).Select(Function(l) l.Key).DefaultIfEmpty(BorderStyle.Thin).First())).ToArray()
            st.BorderLeft = bs(0) : st.BorderTop = bs(1) : st.BorderBottom = bs(2) : st.BorderRight = bs(3)
            made(sig) = st
            Return st
        End Function

        Friend Sub Write(path As String, xls As Boolean)
            Dim wb = ToNpoi(xls, True)
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                wb.Write(fs)
            End Using
        End Sub

        Friend Sub Load(path As String)
            Dim wb As IWorkbook
            Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                wb = WorkbookFactory.Create(fs)
            End Using
            IsXls = TypeOf wb Is NPOI.HSSF.UserModel.HSSFWorkbook
            For i = 0 To wb.NumberOfSheets - 1
                Dim ns = wb.GetSheetAt(i), s As New Worksheet(Me, ns.SheetName)
                Sheets.List.Add(s)
                s.Visible = If(wb.IsSheetVeryHidden(i), XlSheetVisibility.xlSheetVeryHidden, If(wb.IsSheetHidden(i), XlSheetVisibility.xlSheetHidden, XlSheetVisibility.xlSheetVisible))
                For Each row As IRow In ns
                    If row.ZeroHeight Then s.HiddenRows.Add(row.RowNum + 1)
                    If row.Height <> ns.DefaultRowHeight AndAlso row.Height >= 0 Then s.RowHeights(row.RowNum + 1) = row.HeightInPoints
                    For Each c As ICell In row
                        Dim x As New XCell
                        Select Case If(c.CellType = CellType.Formula, c.CachedFormulaResultType, c.CellType)
                            Case CellType.Numeric : x.Value = c.NumericCellValue
                            Case CellType.String : x.Value = If(c.StringCellValue = "" AndAlso c.CellType <> CellType.Formula, Nothing, c.StringCellValue)
                            Case CellType.Boolean : x.Value = c.BooleanCellValue
                            Case CellType.Error : x.Value = -2146828288 + 2000 + CInt(c.ErrorCellValue)
                        End Select
                        If c.CellType = CellType.Formula Then x.Formula = "=" & c.CellFormula
                        x.Note = c.CellComment?.String?.String
                        Dim r = row.RowNum + 1, col = c.ColumnIndex + 1
                        s.Store(Worksheet.Key(r, col)) = x
                        ReadStyle(wb, s, r, col, c.CellStyle)
                        If c.Hyperlink IsNot Nothing Then
                            Dim doc = c.Hyperlink.Type = HyperlinkType.Document
                            s.Hyperlinks.List.Add(New Hyperlink With {.Sheet = s, .Row = r, .Col = col, .Address = If(doc, "", Uri.UnescapeDataString(c.Hyperlink.Address)), .SubAddress = If(doc, c.Hyperlink.Address, "")})
                        End If
                    Next
                Next
                For Each m In ns.MergedRegions : s.Merges.Add(New Rect(m.FirstRow + 1, m.FirstColumn + 1, m.LastRow + 1, m.LastColumn + 1)) : Next
                Dim last = s.Store.Keys.Select(Function(k) Worksheet.ColOf(k)).DefaultIfEmpty(0).Max()
                For c = 0 To Math.Max(last, 64)
                    If ns.IsColumnHidden(c) Then s.HiddenCols.Add(c + 1)
                    If ns.GetColumnWidth(c) <> ns.DefaultColumnWidth * 256 Then s.ColWidths(c + 1) = ns.GetColumnWidth(c) / 256
                Next
                If ns.Protect Then s.ProtectContents = True : s.Password = Nothing
            Next
            For Each n In wb.GetAllNames()
                If n.IsFunctionName Then Continue For
                AllNames.Add(New Name With {.Book = Me, .ShortName = n.NameName, .RefersTo = "=" & n.RefersToFormula, .Scope = If(n.SheetIndex >= 0 AndAlso n.SheetIndex < Sheets.List.Count, Sheets.List(n.SheetIndex), Nothing)})
            Next
            ActiveSheetIndex = wb.ActiveSheetIndex + 1
            Shapes.ReadPictures(wb, Me)
            CalcDirty = HasFormulas
            Saved = True
        End Sub

        Private Shared Sub ReadStyle(wb As IWorkbook, s As Worksheet, r As Integer, c As Integer, st As ICellStyle)
            If st Is Nothing Then Return
            Dim put = Sub(k As String, v As Object)
                          If Not Equals(Worksheet.DefaultOf(k), v) Then s.SetCellFmt(r, c, k, v)
                      End Sub
            put("NumberFormat", st.GetDataFormatString())
            put("Locked", st.IsLocked) : put("FormulaHidden", st.IsHidden) : put("WrapText", st.WrapText)
            put("HorizontalAlignment", HAlign.FirstOrDefault(Function(a) a.Value = st.Alignment).Key)
            put("VerticalAlignment", VAlign.FirstOrDefault(Function(a) a.Value = st.VerticalAlignment).Key)
            Dim f = st.GetFont(wb)
            put("Font.Name", f.FontName) : put("Font.Size", f.FontHeightInPoints) : put("Font.Bold", f.IsBold) : put("Font.Italic", f.IsItalic)
            put("Font.Underline", If(f.Underline = FontUnderlineType.None, -4142, 2))
            put("Font.FontStyle", If(f.IsBold, If(f.IsItalic, "Bold Italic", "Bold"), If(f.IsItalic, "Italic", "Regular")))
            If f.Color >= 8 AndAlso f.Color <= 63 Then put("Font.ColorIndex", f.Color - 7) : put("Font.Color", XlRef.IndexColor(f.Color - 7))
            If st.FillPattern = FillPattern.SolidForeground Then
                Dim rgb = TryCast(st.FillForegroundColorColor, NPOI.XSSF.UserModel.XSSFColor)?.RGB
                Dim color = If(rgb IsNot Nothing, CDbl(rgb(0) + rgb(1) * 256 + rgb(2) * 65536), If(st.FillForegroundColor >= 8 AndAlso st.FillForegroundColor <= 63, XlRef.IndexColor(st.FillForegroundColor - 7), 16777215.0))
                put("Interior.Pattern", 1) : put("Interior.Color", color) : put("Interior.ColorIndex", XlRef.ColorIndexOf(color))
            End If
            Dim bs = {st.BorderLeft, st.BorderTop, st.BorderBottom, st.BorderRight}
            For i = 0 To 3
                If bs(i) <> BorderStyle.None Then
                    Dim l = If(Lines.ContainsKey(bs(i)), Lines(bs(i)), New Integer() {1, 2})
                    put("B" & (7 + i) & ".LineStyle", l(0)) : put("B" & (7 + i) & ".Weight", l(1))
                End If
            Next
        End Sub
    End Class

    ''' <summary>The worksheets of a workbook.</summary>
    Public Class Sheets
        Inherits Microsoft.Office.Core.OfficeList(Of Worksheet)
        Private ReadOnly _book As Workbook
        Friend Sub New(book As Workbook)
            MyBase.New(Function(s) s.Name)
            _book = book
        End Sub
        ''' <summary>Adds a worksheet (before or after a sheet, else before the active one) and activates it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            If _book.ProtectStructure Then Throw Application.Err1004("The workbook is protected.")
            ' Count and Type are ignored, so one blank worksheet is added every time, unlike
            ' Excel, which adds Count sheets and can add other sheet kinds through Type.
            Dim n = 1
            While List.Any(Function(s) String.Equals(s.Name, "Sheet" & n, StringComparison.OrdinalIgnoreCase)) : n += 1 : End While
            Dim sh As New Worksheet(_book, "Sheet" & n)
            Dim b = TryCast(Worksheet.Opt(Before, Nothing), Worksheet), a = TryCast(Worksheet.Opt(After, Nothing), Worksheet)
            Dim at = If(b IsNot Nothing, b.Index - 1, If(a IsNot Nothing, a.Index, If(List.Count = 0, 0, CType(_book.ActiveSheet, Worksheet).Index - 1)))
            List.Insert(at, sh)
            _book.Saved = False
            If _book.App.Active Is _book Then
                _book.ActiveSheetIndex = 0
                sh.Activate()
            Else
                _book.ActiveSheetIndex = sh.Index
            End If
            Return sh
        End Function
        Public ReadOnly Property Parent As Workbook
            Get
                Return _book
            End Get
        End Property
    End Class

    ''' <summary>A defined name: workbook-wide, or local to a sheet (then its Name reads "Sheet!name").</summary>
    Public Class Name
        Friend Book As Workbook
        Friend Scope As Worksheet
        Friend ShortName As String
        Public Property RefersTo As Object
        Public Property Visible As Boolean = True
        Public ReadOnly Property Name As String
            Get
                Return If(Scope Is Nothing, ShortName, Scope.Name & "!" & ShortName)
            End Get
        End Property
        Public ReadOnly Property Value As Object
            Get
                Return RefersTo
            End Get
        End Property
        Public ReadOnly Property RefersToRange As Range
            Get
                Dim t = CStr(RefersTo).TrimStart("="c)
                If t.Contains("#REF!") Then Throw Application.Err1004("Application-defined or object-defined error")
                Return XlRef.Parse(t, If(Scope, DirectCast(Book.ActiveSheet, Worksheet)))
            End Get
        End Property
        Public Sub Delete()
            Book.AllNames.Remove(Me)
        End Sub
    End Class

    ''' <summary>The names of a workbook (all of them) or of a sheet (its local ones).</summary>
    Public Class Names
        Implements IEnumerable
        Private ReadOnly _book As Workbook, _sheet As Worksheet
        Friend Sub New(book As Workbook, sheet As Worksheet)
            _book = book : _sheet = sheet
        End Sub
        Private ReadOnly Property Mine As List(Of Name)
            Get
                Return _book.AllNames.Where(Function(n) _sheet Is Nothing OrElse n.Scope Is _sheet).ToList()
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Object, Optional IndexLocal As Object = Nothing, Optional RefersTo As Object = Nothing) As Name
            Get
                Dim key = Worksheet.Opt(Index, Worksheet.Opt(IndexLocal, Nothing))
                Dim n As Name
                If TypeOf key Is String Then
                    n = Mine.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(key), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.ShortName, CStr(key), StringComparison.OrdinalIgnoreCase) AndAlso (_sheet IsNot Nothing OrElse x.Scope Is Nothing))
                ElseIf key IsNot Nothing Then
                    n = If(CInt(key) >= 1 AndAlso CInt(key) <= Mine.Count, Mine(CInt(key) - 1), Nothing)
                Else
                    n = Mine.FirstOrDefault(Function(x) Equals(x.RefersTo, RefersTo))
                End If
                If n Is Nothing Then Throw New System.Runtime.InteropServices.COMException("Invalid index.", &H8002000B)
                Return n
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Mine.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Mine.GetEnumerator()
        End Function
        ''' <summary>Defines a name ("Sheet1!x" or added through a sheet's Names: local to that sheet), replacing one of the same name.</summary>
        Public Function Add(Optional Name As Object = Nothing, Optional RefersTo As Object = Nothing, Optional Visible As Object = Nothing, Optional MacroType As Object = Nothing,
                            Optional ShortcutKey As Object = Nothing, Optional Category As Object = Nothing, Optional NameLocal As Object = Nothing, Optional RefersToLocal As Object = Nothing) As Name
            Dim full = CStr(Worksheet.Opt(Name, NameLocal)), scope = _sheet, i = full.LastIndexOf("!"c)
            If i >= 0 Then scope = DirectCast(_book.Worksheets(full.Substring(0, i).Trim("'"c)), Worksheet) : full = full.Substring(i + 1)
            Dim r = Worksheet.Opt(RefersTo, RefersToLocal)
            Dim refers = If(TypeOf r Is Range, "=" & DirectCast(r, Range).Address(External:=False).Insert(0, QuoteSheet(DirectCast(r, Range).Sheet.Name) & "!"), CStr(r))
            If Not refers.StartsWith("=") Then refers = "=" & refers
            _book.AllNames.RemoveAll(Function(x) x.Scope Is scope AndAlso String.Equals(x.ShortName, full, StringComparison.OrdinalIgnoreCase))
            Dim n As New Name With {.Book = _book, .Scope = scope, .ShortName = full, .RefersTo = refers, .Visible = CBool(Worksheet.Opt(Visible, True))}
            _book.AllNames.Add(n)
            Return n
        End Function
        Friend Shared Function QuoteSheet(n As String) As String
            Return If(Text.RegularExpressions.Regex.IsMatch(n, "^[A-Za-z_][\w.]*$"), n, "'" & n.Replace("'", "''") & "'")
        End Function
    End Class
End Namespace
