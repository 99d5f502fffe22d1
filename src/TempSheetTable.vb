' Holds two classes: XlTables, a name-keyed collection of XlTable objects, and TempSheetTable, an
' exporter for the BkTmp book type that maps worksheet cell areas to table fields. TempSheetTable
' reloads RtTables after each bind. It then uses them to find the field under a selection, to put
' range names on each table and field, and to detect drift in sheet count or stored ranges before
' asking whether to overwrite. It also merges the workbook page setup XML into the stored
' sheet-property XML. GetPropRoot loads that XML once and caches it in RootElement, and
' SavePageSetup runs BuildPageSetupXml before saving RootElement.
Option Strict Off
Option Explicit On

Imports CLDBCommon

<Serializable()> _
Public Class XlTables
    Implements System.Collections.IEnumerable
    ''' <summary>
    ''' Items are keyed by each table's LocalName (see Add), so string lookups in Exists, Item and
    ''' Remove go by that name, while integer indexes are 1-based Collection positions.
    ''' </summary>
    Private m_oSet As New Collection
    <NonSerialized()> Private m_oErr As New CesError

    Public Function Count() As Integer
        Count = m_oSet.Count
    End Function
    ''' <summary>
    ''' A string that IsNumeric accepts, such as "2", is taken as a position, not a key. Errors are
    ''' suppressed, so a missing key or a bad position leaves the set unchanged.
    ''' </summary>
    Public Sub Remove(ByVal index As Object)
        On Error Resume Next
        If TypeOf index Is String Then
            If Not IsNumeric(index) Then
                m_oSet.Remove(CType(index, String))
            Else
                m_oSet.Remove(CType(index, Integer))
            End If
        Else
            m_oSet.Remove(CType(index, Integer))
        End If

    End Sub
    Public Function Exists(ByVal index As String) As Boolean
        Exists = m_oSet.Contains(index)
    End Function
    ''' <summary>
    ''' Because errors are suppressed, a missing key or an out-of-range position yields Nothing, so
    ''' callers must check the result.
    ''' </summary>
    Public Function Item(ByVal index As Object) As XlTable
        On Error Resume Next
        Item = m_oSet(index)
    End Function
    ''' <summary>
    ''' Linear scan that returns the first table with a matching TabId, or Nothing when no table has
    ''' it.
    ''' </summary>
    Public Function ItemById(ByVal tabId As Integer) As XlTable
        Dim objRt As XlTable

        For Each objRt In m_oSet
            If objRt.TabId = tabId Then Return objRt
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds "Table:Fld,Fld;Table:Fld" from the image and barcode fields of each table. For
    ''' example, table Orders with image field Photo and barcode field Code gives
    ''' "Orders:Photo,Code". Tables with neither kind of field are left out, and an empty set yields
    ''' "".
    ''' </summary>
    Public Function PicLinkFlds() As String
        Dim objTab As XlTable, objFld As xlField
        Dim strFlds As String = "", strTabFlds As String

        If m_oSet Is Nothing Then Return ""
        If m_oSet.Count = 0 Then Return ""
        Dim i As Integer

        For Each objTab In m_oSet
            strTabFlds = ""
            For i = 1 To objTab.FieldCount
                objFld = objTab(i)
                If objFld.BaseType = CESEnum_BaseType.Image OrElse _
                    objFld.BaseType = CESEnum_BaseType.Barcode Then
                    PubFunc.AppItemToList(objFld.LocalName, strTabFlds, ",", False)
                End If
            Next
            If strTabFlds <> "" Then
                PubFunc.AppItemToList(objTab.LocalName & ":" & strTabFlds, strFlds, ";", False)
            End If
        Next
        Return strFlds
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = m_oSet.GetEnumerator
    End Function
    ''' <summary>
    ''' A table whose LocalName is already present is skipped, so the first one added keeps the key.
    ''' On any error the handler ends the sub without raising it.
    ''' </summary>
    Public Sub Add(ByVal itm As XlTable)
        On Error GoTo L0
        If m_oSet.Contains(itm.LocalName) Then Exit Sub
        m_oSet.Add(itm, itm.LocalName)
        Exit Sub
L0:
        If Err.Number = 457 Then 'duplicate key
            On Error Resume Next
        End If
    End Sub
    Public Sub Clear()
        m_oSet.Clear()
    End Sub
    ''' <summary>
    ''' Looks up the key "F" &amp; rtfId in each table in order, so rtfId 12 is sought as "F12". It
    ''' stops at the first table that gives a non-Nothing field and returns Nothing if no table
    ''' does.
    ''' </summary>
    Public Function GetFld(ByVal rtfId As Integer) As xlField
        Dim objRt As XlTable
        Dim objFld As xlField

        objRt = Nothing : objFld = Nothing
        For i As Integer = 1 To m_oSet.Count
            objRt = m_oSet(i)
            objFld = objRt.Item("F" & rtfId)
            If objFld IsNot Nothing Then Exit For
        Next
        Return objFld
    End Function

End Class

Friend Class TempSheetTable
    Inherits SheetExporterBase
    ''' <summary>
    ''' Plain flag kept for callers through IsActive; nothing else in this class reads it.
    ''' </summary>
    Private m_isActive As Boolean
    Public Sub New()
        MyBase.New(CESEnum_BookType.BkTmp)
    End Sub
    Public Property IsActive() As Boolean
        Get
            IsActive = m_isActive
        End Get
        Set(ByVal Value As Boolean)
            m_isActive = Value
        End Set
    End Property
    ''' <summary>
    ''' The base binding runs first, and then RtTables is rebuilt from the Path value read by
    ''' LoadRtTables.
    ''' </summary>
    Public Overrides Sub BindCcVvCell(ByVal rtIdlist As String, ByVal op As xlOperator)
        MyBase.BindCcVvCell(rtIdlist, op)
        LoadRtTables()
    End Sub
    Private Sub LoadRtTables()
        ' Replaces RtTables as a whole, so references to the previous set no longer reflect the
        ' sheet.
        RtTables = DataLoader.GetRtTablesLocal(Path)
    End Sub
    ''' <summary>
    ''' Appends "Table.Field" to rngAddr for every selected area that overlaps a field, and returns
    ''' whether rngAddr is non-empty. rngAddr is appended to, not cleared, so text already in it
    ''' counts toward True. An empty selection returns False without touching rngAddr.
    ''' </summary>
    Friend Function BuildFieldNameList(ByRef rngAddr As String) As Boolean
        Dim arrRngAddrs() As String
        Dim i As Integer, rf As Integer, cf As Integer, rt As Integer, ct As Integer
        Dim sheetId As Integer, rngAddrOne As String, fldId As Integer, tabName As String, fldName As String
        Dim rlt As Boolean

        sheetId = [Operator].activeSheetId
        Dim strSel As String = [Operator].Selection

        If strSel = "" Then Exit Function
        ' The selection arrives as comma-separated area addresses, and each one is bounded and
        ' matched on its own.
        arrRngAddrs = Split(strSel, ",", -1, CompareMethod.Binary)
        For i = 0 To UBound(arrRngAddrs)
            rngAddrOne = arrRngAddrs(i)
            [Operator].rngBound(rngAddrOne, rf, cf, rt, ct)
            If FindFieldAt(sheetId, rf, cf, rt, ct, fldId, fldName, tabName) Then
                PubFunc.AppItemToList(tabName & "." & fldName, rngAddr, ",", False)
            End If
        Next
        rlt = rngAddr <> ""
        Return rlt
    End Function
    ''' <summary>
    ''' Uses a rectangle overlap test: the area rf..rt by cf..ct overlaps a field when neither one
    ''' lies wholly past the other. Example: area rows 3-5, column 2 against a field at rows 5-8,
    ''' columns 1-4 gives 3&lt;=8, 2&lt;=4, 5&gt;=5 and 2&gt;=1, so it matches. Only tables on
    ''' sheetId are checked, and the ByRef outputs stay untouched when nothing matches.
    ''' </summary>
    Public Function FindFieldAt(ByVal sheetId As Integer, ByVal rf As Integer, ByVal cf As Integer, ByVal rt As Integer, ByVal ct As Integer, ByRef fldId As Integer, ByRef fldName As String, ByRef tabName As String) As Boolean
        Dim rlt As Boolean = False
        Dim objTemp As ESRtTable
        Dim objFld As ESRtField
        Dim fldCount, i, tabCount As Integer

        tabCount = RtTables.Count
        For i = 0 To tabCount - 1
            objTemp = RtTables.Item(i)
            If objTemp.SheetId <> sheetId Then Continue For
            fldCount = objTemp.Fields.Count
            For j As Integer = 0 To fldCount - 1
                objFld = objTemp.Fields.Item(j)
                If rf <= objFld.Rt And cf <= objFld.Ct And rt >= objFld.Rf _
                    And ct >= objFld.Cf Then
                    rlt = True
                    fldId = objFld.Id
                    fldName = objFld.Name
                    tabName = objTemp.Name
                    ' Exit For leaves only the field loop, so later tables on the same sheet are
                    ' still scanned, and a later match overwrites fldId, fldName and tabName.
                    Exit For
                End If
            Next
        Next
        FindFieldAt = rlt
    End Function
    ''' <summary>
    ''' Always reloads RtTables. With rtId &gt; 0 it names only that table's ranges and returns True
    ''' even when the id is not found, without removing old names or validating. Otherwise it
    ''' validates and names every table. On an exception the error is recorded and the function
    ''' returns its default False.
    ''' </summary>
    Friend Function RefreshTables(Optional ByVal rtId As Integer = 0) As Boolean
        Dim i As Integer, objTemp As ESRtTable
        Dim objDtRepo As ESRtTableRepo
        Dim rtCount As Integer
        Dim appScreenUpdate As Boolean = False

        Try
            RtTables.Clear()
            LoadRtTables()
            If rtId > 0 Then
                objTemp = RtTables.ItemById(rtId)
                If objTemp IsNot Nothing Then NameTableRanges(objTemp)
                Return True
            End If

            ' Screen refresh is turned back on in Finally only when this call returned True.
            appScreenUpdate = [Operator].screenRefresh(False)

            [Operator].RemoveDtNames()
            rtCount = RtTables.Count
            objDtRepo = New ESRtTableRepo
            objDtRepo.Connect(SharedState.ConnectionState, "", "")
            For i = 0 To rtCount - 1
                objTemp = RtTables.Item(i)
                ' Stops at the first table whose field ranges fail validation and returns False.
                ' Names already set for earlier tables stay in place.
                If Not objDtRepo.ValidFldsRng(objTemp) Then
                    [Error].SetError(objDtRepo.ErrInfo, "")
                    Return False
                End If
                NameTableRanges(objTemp)
            Next

            Return True
        Catch ex As Exception
            [Error].SetError(ex, -1)
        Finally
            If appScreenUpdate Then [Operator].screenRefresh(True)
        End Try
    End Function
    ''' <summary>
    ''' Names the table area "_EST" &amp; Id and each field area "_ESF" &amp; Id, so table 7 gets
    ''' "_EST7". A table with no fields gets no names at all, not even the table name.
    ''' </summary>
    Private Sub NameTableRanges(ByRef objTemp As ESRtTable)
        If (objTemp.Fields.Count = 0) Then
            Exit Sub
        End If
        Dim sheetId As Integer = objTemp.SheetId
        [Operator].setRngName(sheetId, _
        objTemp.Rf, _
        objTemp.Cf, _
        objTemp.Rt, _
        objTemp.Ct, _
        "_EST" & CType(objTemp.Id, String), True)
        Dim objFld As ESRtField
        For i As Integer = 0 To objTemp.Fields.Count - 1
            objFld = objTemp.Fields.Item(i)
            NameFieldRange(sheetId, objFld)
        Next
    End Sub
    Private Sub NameFieldRange(ByVal sheetId As Integer, ByRef objFld As ESRtField)
        [Operator].setRngName(sheetId, _
        objFld.Rf, _
        objFld.Cf, _
        objFld.Rt, _
        objFld.Ct, _
        "_ESF" & CType(objFld.Id, String), False)
    End Sub

    ''' <summary>
    ''' When HasRangeChanged reports no change, this returns True and tabIdListChanged stays False.
    ''' Otherwise it asks an OK/Cancel question: OK sets both to True, and Cancel returns False.
    ''' tabIdList and dt come back filled by HasRangeChanged.
    ''' </summary>
    Friend Function ConfirmOverwrite(ByRef tabIdListChanged As Boolean, ByRef tabIdList As String, ByRef dt As String) As Boolean
        Dim rlt As Boolean = False

        tabIdListChanged = False
        If Not HasRangeChanged(tabIdList, dt) Then Return True
        If AskQuestion(Localizer.LoadText("R28700"), System.Windows.Forms.MessageBoxButtons.OKCancel, System.Windows.Forms.MessageBoxDefaultButton.Button1).Equals(System.Windows.Forms.DialogResult.OK) Then
            tabIdListChanged = True
            rlt = True
        End If
        Return rlt
    End Function
    ''' <summary>
    ''' Returns True when any of these holds: the sheet count differs from the stored count,
    ''' GetDtRng fails, a table's "Id:SheetId" is missing from tabIdList, or a field's "Id:DataRng"
    ''' is missing from dt. For example, table 4 on sheet 2 is sought as "4:2". Getting through
    ''' every check returns the default False.
    ''' </summary>
    Friend Function HasRangeChanged(ByRef tabIdList As String, ByRef dt As String) As Boolean
        Dim i, j, fldCount As Integer, tab As ESRtTable
        If SheetCountChanged() Then
            ' Even when the sheet count changed, the stored lists are still fetched if tables
            ' exist, so the caller receives tabIdList and dt.
            If RtTables.Count > 0 Then [Operator].GetDtRng(tabIdList, dt)
            Return True
        End If
        If RtTables.Count = 0 Then Return False
        If Not [Operator].GetDtRng(tabIdList, dt) Then Return True

        Dim tabCount As Integer = RtTables.Count

        For i = 0 To tabCount - 1
            tab = RtTables.Item(i)
            If Not PubFunc.ItemExists(tab.Id & ":" & tab.SheetId, tabIdList, ",") Then Return True
            fldCount = tab.Fields.Count
            For j = 0 To fldCount - 1
                With tab.Fields.Item(j)
                    ' The field key is upper-cased before the lookup, so field 9 with range a1:b3
                    ' is sought as "9:A1:B3".
                    If Not PubFunc.ItemExists(UCase(.Id & ":" & .DataRng), dt, ",") Then Return True
                End With
            Next
        Next
    End Function
    ''' <summary>
    ''' Counts the ES_TmpSheet rows whose rtId equals Path and compares that count with the
    ''' workbook's sheet count. If the query returns no row, a localized error is raised instead.
    ''' </summary>
    Private Function SheetCountChanged() As Boolean
        Dim s As String
        Dim rtCount As Integer, sheetCount As Integer
        Dim recData As IESRecordset

        Dim params As New cESParams
        s = "select count(*) from ES_TmpSheet where rtId=?"
        params.SetText(0, "rtId", Path, False, False, Nothing)
        recData = Dba.ExecQuery(s, params, Nothing)
        Using recData
            If recData.eof Then
                Err.Raise(-1, , Localizer.LoadText("R28701"))
            End If
            rtCount = recData.fields(0)
        End Using
        sheetCount = [Operator].sheetCount
        SheetCountChanged = (rtCount <> sheetCount)
    End Function

    ''' <summary>
    ''' Copies each sheet element's child properties (name plus "v" attribute) from the workbook
    ''' page setup into the cached property root, then derives the paper-related properties from
    ''' PaperSize. Any error is reported through EchoError and resumes at L0, which returns the
    ''' root, possibly already partly updated. An empty page setup returns the root unchanged.
    ''' </summary>
    Friend Function BuildPageSetupXml() As System.Xml.XmlElement
        Dim objXmlDoc As System.Xml.XmlElement
        Dim i As Integer
        Dim prps As New ESSheetProp
        Dim strPageSetup As String  'xml string
        Dim objPrpAnc, objPrp As System.Xml.XmlElement
        Dim lopPrp As System.Xml.XmlNode
        Dim objPrpAnc_Ass As System.Xml.XmlElement
        Dim ifExists, changed As Boolean
        Dim bps As String


        On Error GoTo L1
        objPrpAnc = GetPropRoot()
        strPageSetup = [Operator].Print_GetPageSetup()
        If Len(strPageSetup) <> 0 Then
            Document.LoadXml(strPageSetup)
            SheetElement = Document.DocumentElement
            objXmlDoc = SheetElement
            ' The control variables are typed XmlElement, so a non-element child node fails the
            ' cast and jumps to L1.
            For Each objPrpAnc_Ass In objXmlDoc.ChildNodes
                changed = False
                prps.PropType = 0
                prps.RtId = Path
                prps.Sh = objPrpAnc_Ass.GetAttribute("i")
                For Each objPrp In objPrpAnc_Ass.ChildNodes
                    prps.Reset()
                    prps.PropName = objPrp.Name
                    prps.PropValue1 = objPrp.GetAttribute("v")
                    Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)
                Next
                ifExists = False
                ' Each sheet must have a PaperSize element with a "v" attribute; if either is
                ' absent, control goes to L1 and later sheets are skipped. A negative size skips
                ' all paper handling for the sheet.
                bps = CType(objPrpAnc_Ass.SelectSingleNode("PaperSize"), System.Xml.XmlElement).Attributes.GetNamedItem("v").Value
                If CType(bps, Integer) >= 0 Then
                    ' ifExists becomes True when PropNames(14) or PropNames(23) is absent for the
                    ' sheet. Above 41 it also becomes True when the stored PropNames(23) value
                    ' differs from the matching PaperNames entry, and it is forced False when bps
                    ' exceeds PaperNames.Count.
                    If Not PropExists(objPrpAnc, prps.Sh, PrinterFormHelpers.PropNames(14)) Then
                        ifExists = True
                    ElseIf Not PropExpExists(objPrpAnc, prps.Sh, PrinterFormHelpers.PropNames(23)) Then
                        ifExists = True
                    ElseIf CType(bps, Integer) > 41 Then 'custom paper type
                        If PrinterFormHelpers.PaperNames.Count < CType(bps, Integer) Then
                            ifExists = False
                        Else
                            Dim fldOld As Object = PrinterFormHelpers.PaperNames.Item(CType(bps, Integer) - 1)
                            If fldOld <> PrinterFormHelpers.GetPropValue(CType(objPrpAnc.SelectSingleNode("RT/Sheet[@sh='" & prps.Sh & "']"), System.Xml.XmlElement), CType(23, PrinterFormHelpers.PageSetupProp), "", "", "") Then
                                ifExists = True
                            End If
                        End If
                    End If
                    If ifExists And PrinterFormHelpers.PaperNames.Count > 0 Then
                        Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)
                        ' Example: bps 60 with 50 PaperNames and PropNames(14) absent sets
                        ' ifExists True, so bps becomes 9 and the block below reads entry index 8.
                        If PrinterFormHelpers.PaperNames.Count < CType(bps, Integer) Then
                            bps = 9 'use existing custom paper no
                        End If
                    End If
                    ' Entries are read at the zero-based index bps - 1, so size 9 uses
                    ' PaperNames(8) and PaperSizes(8). The name, the fixed value 3, and the width
                    ' and height are written in turn.
                    If PrinterFormHelpers.PaperNames.Count <> 0 AndAlso PrinterFormHelpers.PaperNames.Count >= CType(bps, Integer) Then
                        prps.Reset()
                        prps.PropName = PrinterFormHelpers.PropNames(23)
                        prps.PropValue1 = PrinterFormHelpers.PaperNames.Item(CType(bps, Integer) - 1)
                        Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)

                        prps.Reset()
                        prps.PropName = PrinterFormHelpers.PropNames(17)
                        prps.PropValue1 = 3
                        Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)

                        prps.Reset()
                        prps.PropName = PrinterFormHelpers.PropNames(15)
                        prps.PropValue1 = PrinterFormHelpers.PaperSizes(CType(bps, Integer) - 1).Width
                        Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)

                        prps.Reset()
                        prps.PropName = PrinterFormHelpers.PropNames(16)
                        prps.PropValue1 = PrinterFormHelpers.PaperSizes(CType(bps, Integer) - 1).Height
                        Call ReportHelpers.SaveSheetProp(objPrpAnc, prps)
                    End If
                End If
            Next

            ' If the workbook has fewer sheets than the first child of the root has children, it
            ' removes those whose sh exceeds the sheet count. For example, with 2 sheets and
            ' stored sh 1 to 4, sh 3 and 4 are removed. The loop runs backwards so removals don't
            ' shift the children not yet visited.
            lopPrp = objPrpAnc.ChildNodes.Item(0)
            If objXmlDoc.ChildNodes.Count < lopPrp.ChildNodes.Count Then
                For i = lopPrp.ChildNodes.Count - 1 To 0 Step -1
                    If CDbl(CType(lopPrp.ChildNodes.Item(i), System.Xml.XmlElement).GetAttribute("sh")) > objXmlDoc.ChildNodes.Count Then
                        lopPrp.RemoveChild(lopPrp.ChildNodes.Item(i))
                    End If
                Next
            End If
        End If
L0:
        BuildPageSetupXml = objPrpAnc
        On Error Resume Next
        prps = Nothing
        Exit Function
L1:
        Call ErrorControl.EchoError(AppInstance.ExcelAppHwnd, Err.Number, Err.Description, "print", True, False)
        Resume L0
    End Function
    ''' <summary>
    ''' Returns the cached RootElement when it is set. Otherwise it connects the property repository
    ''' for Path, loads it, parses the result into Document and caches the root, so later calls
    ''' reuse the same element.
    ''' </summary>
    Private Function GetPropRoot() As System.Xml.XmlElement
        If RootElement IsNot Nothing Then
            GetPropRoot = RootElement
            Exit Function
        End If
        'if rttable rep not set when output
        PropRepository = New ESSheetPropRepo
        PropRepository.Connect(SharedState.ConnectionState, "", "")
        PropRepository.Init(Path, 0)
        PropRepository.Load(False)
        Document.LoadXml(PropRepository.Prop())
        RootElement = Document.DocumentElement
        GetPropRoot = RootElement
    End Function
    ''' <summary>
    ''' Returns True only when the path RT, then Sheet with a matching sh, then Prop with a matching
    ''' PropName all exist under objPrp; a missing step gives False.
    ''' </summary>
    Private Function PropExists(ByRef objPrp As System.Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean
        Dim strXPath As String
        Dim objRT As System.Xml.XmlElement, prpItm As System.Xml.XmlElement
        Dim objDoc As System.Xml.XmlElement

        PropExists = False
        objDoc = CType(objPrp.SelectSingleNode("RT"), System.Xml.XmlElement)
        If objDoc Is Nothing Then Return False
        objRT = CType(objDoc.SelectSingleNode("Sheet[@sh='" & sh & "']"), System.Xml.XmlElement)
        If objRT Is Nothing Then Return False
        strXPath = "Prop[@PropName='" & propName & "']"
        prpItm = CType(objRT.SelectSingleNode(strXPath), System.Xml.XmlElement)
        If prpItm Is Nothing Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Performs the same three-step RT, Sheet and Prop lookup as PropExists, so it gives the same
    ''' result for the same arguments.
    ''' </summary>
    Private Function PropExpExists(ByRef objPrp As System.Xml.XmlElement, ByVal sh As Integer, ByVal propName As String) As Boolean
        Dim strXPath As String
        Dim objRT As System.Xml.XmlElement, prpItm As System.Xml.XmlElement
        Dim objDoc As System.Xml.XmlElement

        PropExpExists = False
        objDoc = CType(objPrp.SelectSingleNode("RT"), System.Xml.XmlElement)
        If objDoc Is Nothing Then Exit Function
        objRT = CType(objDoc.SelectSingleNode("Sheet[@sh='" & sh & "']"), System.Xml.XmlElement)
        If objRT Is Nothing Then Exit Function
        strXPath = "Prop[@PropName='" & propName & "']"
        prpItm = CType(objRT.SelectSingleNode(strXPath), System.Xml.XmlElement)
        If prpItm Is Nothing Then Exit Function
        PropExpExists = True
    End Function

    ''' <summary>
    ''' BuildPageSetupXml's return value is discarded; the save relies on it updating the cached
    ''' RootElement in place. A failed save raises the repository's own error number and
    ''' description.
    ''' </summary>
    Friend Sub SavePageSetup()
        BuildPageSetupXml()
        If Not PropRepository.Save(RootElement.OuterXml, True) Then Err.Raise(PropRepository.ErrNumber, , PropRepository.ErrDescription)

    End Sub
End Class
