' Excel interop helpers that pin small picture icons beside cells and remove them by shape name,
' make shapes run a generated macro that forwards clicks to a COM add-in, and convert the active
' cell's area to screen pixels. They also save formulas and write them back, and paste into
' selections that may be merged. CacheFormulas fills _formulaCache and RecoverFormulas consumes
' and clears it; RecoverFormulasFromHis instead builds its own dictionary by undoing, reading and
' redoing. Both sources use the same "sheet-row-column" key format, which RecoverFormulas parses
' back.
Imports Microsoft.Office.Interop

Partial Public Class xlOperator
    Inherits System.Runtime.InteropServices.StandardOleMarshalObject
    Implements IOperator

#Region "公式操作"

#End Region

    ''' <summary>
    ''' Selects cell (r1, c1) on worksheet sheetId of the active workbook through SelectRange; a
    ''' missing workbook, a bad index or any other failure is swallowed, so the call simply does
    ''' nothing.
    ''' </summary>
    Sub SetRangeFocus(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer)
        Try
            Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(sheetId)
            Dim rng As Excel.Range = sheet.Cells(r1, c1)
            If Not rng Is Nothing Then
                SelectRange(rng)
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public Delegate Sub afterLogoutEventHandler()
    Public Delegate Sub ButtonClickEventHandler(Id As String)
    Public Delegate Sub OnPasteVOnlyEventHandler()

    ''' <summary>
    ''' Builds the source of a macro that gets the add-in object from Application.COMAddIns and
    ''' passes the sheet index and shape name to its ShapeAction, hands it to
    ''' MakeFormControlEventMethod, then points every given shape's OnAction at that macro.
    ''' </summary>
    Public Sub bindShapeClick(shapes As List(Of Excel.Shape))
        Dim sbMakerScript As New Text.StringBuilder
        sbMakerScript.Append("Sub ES_ShapeAction(ByVal sheetId As Integer, ByVal shapeName As String)" & vbCrLf)
        sbMakerScript.Append("    Dim oAdd As Object" & vbCrLf)
        sbMakerScript.Append("    Set oAdd = Application.COMAddIns(""ESClient10.EsExcelAddIn"").Object" & vbCrLf)
        sbMakerScript.Append("    oAdd.ShapeAction sheetId, shapeName" & vbCrLf)
        sbMakerScript.Append("    Set oAdd = Nothing" & vbCrLf)
        sbMakerScript.Append("end Sub" & vbCrLf)
        MakeFormControlEventMethod("ES_ShapeAction", sbMakerScript.ToString())
        For Each shape In shapes
            ' The active sheet is only the fallback; a shape whose parent is a worksheet, or whose
            ' parent's parent is one, uses that sheet's Index instead.
            Dim worksheet_ As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveSheet
            If TypeOf shape.Parent Is Excel.Worksheet Then
                worksheet_ = shape.Parent
            ElseIf TypeOf shape.Parent.Parent Is Excel.Worksheet Then
                worksheet_ = shape.Parent.Parent
            End If
            ' For a shape named Btn1 on sheet index 2 this yields 'ES_ShapeAction.ES_ShapeAction
            ' 2,"Btn1"', so the macro receives both arguments as literals.
            shape.OnAction = "'ES_ShapeAction.ES_ShapeAction " & worksheet_.Index & ",""" & shape.Name & """'"
        Next
    End Sub

    ''' <summary>
    ''' Deletes every shape on sheet shIdx whose name equals id, including duplicates; returns early
    ''' without a workbook or when shIdx is outside 1 to Sheets.Count, and ignores errors while
    ''' deleting.
    ''' </summary>
    Sub RemovePopIco(ByVal shIdx As Integer, ByVal id As String)
        Dim formula As Object = ""
        If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
            Return
        End If

        If shIdx <= 0 Then
            Return
        End If
        If shIdx > ExcelHost.ExcelApplication.ActiveWorkbook.Sheets.Count Then
            Return
        End If

        Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)

        Try
            ' Matches are gathered first and deleted in a second loop so the Shapes collection is
            ' not changed while it is being enumerated.
            Dim deletes As New List(Of Excel.Shape)
            For Each s As Excel.Shape In sheet.Shapes
                If s.Name = id Then
                    deletes.Add(s)
                End If
            Next
            For Each s As Excel.Shape In deletes
                s.Delete()
            Next
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Returns the screen pixel edges of the active cell's merge area, so a merged cell reports the
    ''' whole merged block; with no workbook, or on any error, rect comes back without its edges
    ''' set.
    ''' </summary>
    Friend Function GetCellScreenBounds() As ExcelHost.CellRect
        Dim rect As ExcelHost.CellRect

        If (ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing) Then
            Return rect
        End If

        Try
            ' ScreenDpiX is a divisor below, so the DpiHelper call is made first whenever it is still
            ' zero.
            If LocalizedText.ScreenDpiX = 0.0! Then
                Using f As New EsXlUI.frmRun_Date
                    MetroFramework.DpiHelper.GetDpi(f)
                End Using
            End If

            Dim rng As Excel.Range = ExcelHost.ExcelApplication.ActiveCell.MergeArea
            Dim win As Excel.Window = ExcelHost.ExcelApplication.ActiveWindow
            ' Zoom is a percentage, so Left 100 at Zoom 150 gives 150 before the division by ScreenDpiX
            ' and the scaling by 72. The same conversion runs for all four edges.
            Dim l As Integer = win.PointsToScreenPixelsX(((rng.Left * win.Zoom) / 100) / LocalizedText.ScreenDpiX * 72)
            Dim t As Integer = win.PointsToScreenPixelsY(((rng.Top * win.Zoom) / 100) / LocalizedText.ScreenDpiY * 72)
            Dim r As Integer = win.PointsToScreenPixelsX((((rng.Left + rng.Width) * win.Zoom) / 100) / LocalizedText.ScreenDpiX * 72)
            Dim b As Integer = win.PointsToScreenPixelsY((((rng.Top + rng.Height) * win.Zoom) / 100) / LocalizedText.ScreenDpiY * 72)
            rect = New ExcelHost.CellRect With {.Top = t, .Left = l, .Bottom = b, .Right = r}
        Catch ex As Exception

        End Try

        Return rect
    End Function

    ''' <summary>
    ''' Adds the picture at path just right of cell (r, c), bottom-aligned with that cell's merge
    ''' area, and names it id so RemovePopIco can find it later; the same sheet-index guards as
    ''' RemovePopIco apply.
    ''' </summary>
    Sub AddPopIco(ByVal shIdx As Integer, ByVal r As Integer, ByVal c As Integer, ByVal path As String, ByVal id As String, Optional size As Size = Nothing)
        If ExcelHost.ExcelApplication.ActiveWorkbook Is Nothing Then
            Return
        End If

        If shIdx <= 0 Then
            Return
        End If
        If shIdx > ExcelHost.ExcelApplication.ActiveWorkbook.Sheets.Count Then
            Return
        End If
        ' An omitted size arrives as Nothing, which is an empty Size, so it becomes the 12 by 12
        ' default.
        If size.IsEmpty Then
            size = New Size(12, 12)
        End If
        Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)
        Dim rng As Excel.Range = sheet.Cells(r, c)
        If rng Is Nothing Then
            Return
        End If
        Dim w As Double = rng.MergeArea.Width
        Dim h As Double = rng.MergeArea.Height

        ' CInt rounds half to even: Left 48 plus width 64.5 gives 112.5, rounded to 112, plus 1
        ' gives le 113, one point past the right edge.
        Dim le As Single = CInt(rng.Left + w) + 1
        Dim tp As Single = CInt(rng.Top + h)


        Try
            ' The picture is embedded rather than linked (LinkToFile false, SaveWithDocument
            ' true), so the file at path is read only once.
            Dim sp = sheet.Shapes.AddPicture(path, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoTrue, le, tp, size.Width, size.Height)
            sp.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
            ' Moving the top up by the icon height puts its bottom on the cell's bottom edge: tp
            ' 30 with height 12 gives top 18.
            sp.Top = tp - size.Height
            sp.Locked = True
            sp.Name = id
        Catch ex As Exception

        End Try
    End Sub

#Region "区域配置相关"
    Private Structure CellFormat2
        Public Owner As Object
        Public Sheet As Object
        Public Range As Object
        Public Shape As Object
        Public Index As Integer
        Public Parent As Object
        Public Workbook As Object
        Public Application As Object
        Public Window As Object
        Public Zoom As Object
        Public Left As Object
        Public Top As Object
        Public Width As Object
        Public Height As Object
        Public Tag As Object

    End Structure


    Private Structure ControlInfo
        Public Previous As Object
        Public Current As Object

    End Structure


#End Region


    ''' <summary>
    ''' True from a CacheFormulas call until RecoverFormulas, which always resets the cache to
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property HasCacheFormulas() As Boolean
        Get
            Return Me._formulaCache IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Stores every formula in the used range of sheet shIdx under a key such as "1-5-3" for sheet
    ''' 1, row 5, column 3. The cache is replaced before the Try, so a failure leaves it empty but
    ''' not Nothing. SpecialCells raises an error when the sheet has no formulas; that error is
    ''' reported, and the cache stays empty.
    ''' </summary>
    Sub CacheFormulas(ByVal shIdx As Integer)
        Me._formulaCache = New Dictionary(Of String, Object)()
        Try
            Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)
            Dim cells As Excel.Range = sheet.UsedRange.SpecialCells(Excel.XlCellType.xlCellTypeFormulas)
            If cells IsNot Nothing Then
                For Each cell As Excel.Range In cells.Cells
                    If cell.HasFormula Then
                        Me._formulaCache.Add(String.Format("{0}-{1}-{2}", shIdx, cell.Row, cell.Column), cell.Formula)
                    End If
                Next
            End If

        Catch ex As Exception
            ExcelHost.ShowExclamation(ex, "GetFormulas")
        End Try

    End Sub

    ''' <summary>
    ''' Recovers formulas that an edit overwrote in the rectangle (r1, c1) to (r2, c2) of the active
    ''' sheet. It steps back with Undo, reads the formulas, then steps forward again with Redo.
    ''' Events and screen refresh are switched off meanwhile and restored in Finally only when the
    ''' disabling call returned True.
    ''' </summary>
    Sub RecoverFormulasFromHis(ByVal shIdx As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
        Dim cacheFormulas As New Dictionary(Of String, Object)
        Dim isEnableEvent As Boolean = False
        Dim isFreshen As Boolean = False

        Try
            isEnableEvent = EnableEvent(False)
            isFreshen = screenRefresh(False)
            Dim rng As Excel.Range = ExcelHost.ExcelApplication.Range(ExcelHost.ExcelApplication.Cells(r1, c1), ExcelHost.ExcelApplication.Cells(r2, c2))
            ' Values are captured before Undo so that, if Redo fails, the edited contents can
            ' still be written back from this copy.
            Dim values As Object = rng.Value2
            ''0.先回退到前一步
            Try
                ExcelHost.ExcelApplication.CommandBars.ExecuteMso("Undo")
            Catch ex As Exception

            End Try

            Dim formulas As New Dictionary(Of String, Object)
            For r As Integer = r1 To r2
                For c As Integer = c1 To c2
                    rng = ExcelHost.ExcelApplication.Cells(r, c)
                    ' Every cell of a merge area resolves to its top-left cell, so ContainsKey
                    ' keeps that cell's formula from being added more than once.
                    If rng.MergeCells Then
                        rng = rng.MergeArea.Cells(1, 1)
                    End If
                    If rng.HasFormula Then
                        Dim k As String = String.Format("{0}-{1}-{2}", shIdx, rng.Row, rng.Column)
                        If Not formulas.ContainsKey(k) Then
                            formulas.Add(k, rng.Formula)
                        End If
                    End If
                Next
            Next
            Try
                ExcelHost.ExcelApplication.CommandBars.ExecuteMso("Redo")
            Catch ex As Exception
                rng = ExcelHost.ExcelApplication.Range(ExcelHost.ExcelApplication.Cells(r1, c1), ExcelHost.ExcelApplication.Cells(r2, c2))
                rng.Value2 = values
            End Try

            If formulas.Count > 0 Then
                RecoverFormulas(shIdx, r1, c1, r2, c2, formulas)
            End If
        Catch ex As Exception
            ExcelHost.ShowExclamation(ex, "RecoverFormulasFromHis")
        Finally
            If isEnableEvent Then
                EnableEvent(True)
            End If
            If isFreshen Then
                screenRefresh(True)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Writes cached formulas back into cells that fall inside the rectangle; a passed dictionary
    ''' takes priority over _formulaCache. With neither present, formulas is Nothing, and the
    ''' resulting error is reported.
    ''' </summary>
    Sub RecoverFormulas(ByVal shIdx As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, Optional ByVal cacheFormulas As Dictionary(Of String, Object) = Nothing)
        Dim formulas As Dictionary(Of String, Object) = Me._formulaCache
        If cacheFormulas IsNot Nothing Then
            formulas = cacheFormulas
        End If
        ' The cache is cleared before anything is written, so each cached set can be restored only
        ' once.
        Me._formulaCache = Nothing

        Dim isEnableEvent As Boolean = False
        Try
            isEnableEvent = EnableEvent(False)
            Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shIdx)
            For Each key As String In formulas.Keys
                Dim splits As String() = key.Split("-"c)
                Dim sid As Integer = Integer.Parse(splits(0))
                ' The first key that belongs to another sheet ends the whole method, so no later
                ' key is written; Finally still re-enables events.
                If sid <> shIdx Then
                    Exit Sub
                End If
                Dim rw As Integer = Integer.Parse(splits(1))
                Dim cl As Integer = Integer.Parse(splits(2))
                ' Key "1-5-3" with rows 1 to 10 and columns 1 to 4 passes both tests, so cell (5,
                ' 3) gets its formula back.
                If rw >= r1 AndAlso rw <= r2 AndAlso cl >= c1 AndAlso cl <= c2 Then
                    sheet.Cells(rw, cl).Formula = formulas.Item(key)
                End If
            Next

        Catch ex As Exception
            ExcelHost.ShowExclamation(ex, "RecoverFormulas")
        Finally
            If isEnableEvent Then
                EnableEvent(True)
            End If
        End Try
    End Sub

#Region "粘贴操作"
    ''' <summary>
    ''' 按当前propagation常用粘贴
    ''' </summary>
    Public Sub Paste()
        Dim selRng As Excel.Range = ExcelHost.ExcelApplication.Selection
        Dim sheet As Excel.Worksheet = ExcelHost.ExcelApplication.ActiveSheet
        Dim pasted As Boolean = False
        ' MergeCells is DBNull when the selection is only partly merged, and that case takes the
        ' plain branch. A fully merged selection is unmerged for the paste and merged again
        ' afterwards.
        If Not IsDBNull(selRng.MergeCells) AndAlso selRng.MergeCells Then
            Dim rngStart As Excel.Range = selRng.Cells(1, 1)
            selRng.MergeCells = False
            Try
                ' Range.Paste is called late-bound through CObj; if it fails, Worksheet.Paste
                ' pastes into the current selection instead.
                CObj(selRng).Paste()
                pasted = True
            Catch ex As Exception

            End Try

            If Not pasted Then
                Try
                    sheet.Paste()
                Catch ex As Exception
                    ExcelHost.ShowExclamation(ex, "Paste")
                End Try
            End If

            ' Runs even when both paste attempts failed, so the original merge is always put back.
            selRng.Merge()
        Else
            Try
                CObj(selRng).Paste()
                pasted = True
            Catch ex As Exception

            End Try

            If Not pasted Then
                Try
                    sheet.Paste()
                Catch ex As Exception
                    ExcelHost.ShowExclamation(ex, "Paste")
                End Try
            End If
        End If
    End Sub

#End Region

#Region "菜单事件"
    Private ReadOnly Property PasteButton() As Microsoft.Office.Core.CommandBarButton

        Get
            Return m_mnuPaste
        End Get
    End Property
    Private ReadOnly Property PasteSpecialButton() As Microsoft.Office.Core.CommandBarButton

        Get
            Return m_mnuPasteSpecial
        End Get
    End Property

#End Region

    ''' <summary>
    ''' GetIPictureDispFromPicture is a protected shared member of AxHost, so this subclass exists
    ''' only to reach it and turn an Image into an IPictureDisp for Office.
    ''' </summary>
    Private Class PictureHost
        Inherits AxHost
        Sub New()
            MyBase.New("")
        End Sub
        Public Shared Function GetPictureDisp(ByVal picture As Image) As stdole.IPictureDisp
            Return AxHost.GetIPictureDispFromPicture(picture)
        End Function
    End Class

    Private Structure CellStyleSet
        Friend Key As String
        Friend Text As String
    End Structure

    Private Structure CellQuery
        Friend Address As String
        Friend Visible As Boolean
        Friend Direction As Excel.XlDirection
        Friend Row As Integer
        Friend Column As Integer
        Friend Merged As Boolean
        Friend Locked As Boolean
    End Structure

End Class
