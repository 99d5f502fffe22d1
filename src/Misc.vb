' Helpers for an Excel-based report module: ReportHelpers joins and looks up delimited strings and
' writes per-sheet page-setup properties into an XML tree, and PrinterFormHelpers reads and adds
' paper forms on the default printer through winspool and reads those properties back.
' LoadPrinterPapers fills the shared PrinterName, FormCount, PaperNames and PaperSizes, and
' AddCustomForm depends on PrinterName already being set by it. SaveSheetProp writes RT/Sheet/Prop
' elements and GetPropValue reads the Prop level by the name PropNames gives for a PageSetupProp
' index. SheetExporterBase holds one workbook's state and delegates UI and selection calls to an
' xlOperator, and BookHandlerList keeps those objects in a keyed Collection.
Imports ClESEng
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Linq

''' <summary>
''' Module-level helpers shared by the report code; SavedDirectory is a global that any caller may
''' read or overwrite.
''' </summary>
Module ReportHelpers
    '外部调用函数
    '时间触发器
    Public Declare Function SetTimer Lib "user32" (ByVal hwnd As Int32, ByVal idEvent As Int32, ByVal uElasped As Int32, ByVal lpTimerProc As TimerProc) As Int32
    Public Declare Function KillTimer Lib "user32" (ByVal hwnd As Int32, ByVal uID As Int32) As Int32
    Public Delegate Sub TimerProc(ByVal hwnd As Int32, ByVal uMsg As Int32, ByVal idEvent As Int32, ByVal dwTime As Int32)

    '特殊用途全局变量
    Public SavedDirectory As String
    Const DelimSym = "~!@#$%^&*()+|\=-`:'<>?;[]/.,{}：！，。（）？""《》"" 　"
    ''' <summary>
    ''' Each entry becomes either its key alone or a "value+DispDelim+key" pair, then goes into ret
    ''' through PubFunc.AppItemToList with delim. For example, {"01":"Cash"} with DispDelim "-"
    ''' gives "Cash-01", or "01-Cash" when fVal_Display is True.
    ''' </summary>
    Public Function JoinDictionaryItems(ByRef d As Dictionary(Of String, String), Optional ByVal delim As String = "", Optional ByVal DispDelim As String = "", Optional fVal_Display As Boolean = False) As String
        Dim ret As String = ""
        Dim sOut As String
        Dim sKey As String, sVal As String
        For Each sKey In d.Keys
            sVal = d(sKey)
            ' The pair form is used only when the value is non-empty, a display delimiter was
            ' given and the value differs from the key; otherwise only the key is emitted.
            If Len(sVal) > 0 And Len(DispDelim) > 0 And sKey <> sVal Then
                If Not fVal_Display Then
                    sOut = sVal & DispDelim & sKey
                Else
                    sOut = sKey & DispDelim & sVal
                End If
            Else
                sOut = sKey
            End If
            PubFunc.AppItemToList(sOut, ret, delim, True)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' No return type is declared, so the result comes back as Object from IIf; on a tie the first
    ''' argument wins.
    ''' </summary>
    Public Function MaxOf(ByVal i1 As Int32, ByVal i2 As Int32)
        Return IIf(i1 >= i2, i1, i2)
    End Function
    Public Function MinOf(ByVal i1 As Int32, ByVal i2 As Int32)
        Return IIf(i1 <= i2, i1, i2)
    End Function

    Public Sub SaveSheetProp(ByRef objPropElm As Xml.XmlElement, ByRef pObjProp As ESSheetProp)
        On Error GoTo OnErr

        Dim objDoc As Xml.XmlDocument
        Dim objPrtElm As Xml.XmlElement
        Dim objShtElm As Xml.XmlElement
        Dim objRtElm As Xml.XmlElement

        objDoc = objPropElm.OwnerDocument

        ' The RT child is found by element name alone; RtId is written only when the element is
        ' first created, so a later call with another RtId reuses the existing RT.
        objRtElm = objPropElm.SelectSingleNode("RT")
        If objRtElm Is Nothing Then
            objRtElm = objDoc.CreateElement("RT")
            objRtElm.SetAttribute("RtId", pObjProp.RtId)
            objPropElm.AppendChild(objRtElm)
        End If

        ' Sheet elements are keyed by their sh attribute, so each sheet number gets at most one
        ' Sheet node per RT when only this method writes them.
        objShtElm = objRtElm.SelectSingleNode("Sheet[@sh='" & pObjProp.Sh & "']")
        If objShtElm Is Nothing Then
            objShtElm = objDoc.CreateElement("Sheet")
            objShtElm.SetAttribute("sh", pObjProp.Sh)
            objRtElm.AppendChild(objShtElm)
        End If

        objPrtElm = objShtElm.SelectSingleNode("Prop[@PropName='" & pObjProp.PropName & "']")

        ' An empty PropValue1 means "remove": the existing Prop is deleted, and nothing is created
        ' when none exists.
        If Len(pObjProp.PropValue1) = 0 Then
            If Not objPrtElm Is Nothing Then
                objPrtElm.ParentNode.RemoveChild(objPrtElm)
            End If
        Else
            If objPrtElm Is Nothing Then
                objPrtElm = objDoc.CreateElement("Prop")
                objShtElm.AppendChild(objPrtElm)
            End If

            ' All five attributes are rewritten on every save, so an existing Prop never keeps a
            ' stale PropValue2 or DisplayValue.
            objPrtElm.SetAttribute("PropType", pObjProp.PropType)
            objPrtElm.SetAttribute("PropName", pObjProp.PropName)
            objPrtElm.SetAttribute("PropValue1", pObjProp.PropValue1)
            objPrtElm.SetAttribute("PropValue2", pObjProp.PropValue2)
            objPrtElm.SetAttribute("DisplayValue", pObjProp.DisplayValue)
        End If

OnExit:
        objDoc = Nothing
        Exit Sub

' Errors are reported and the sub returns through OnExit, so callers cannot tell whether the write
' took place.
OnErr:
        ErrorControl.EchoError(Err.Number, Err.Description, "Print prop", True, 0)
        Resume OnExit
    End Sub

    ''' <summary>
    ''' Values for equal dates are merged into one comma list through PubFunc.AppItemToList, so one
    ''' key can hold several items.
    ''' </summary>
    Public Sub AddValueToSortedList(ByVal key As Date, ByVal item As String, ByRef l As SortedList)
        If l.ContainsKey(key) Then
            Dim s As String = l(key)
            PubFunc.AppItemToList(item, s, ",", False)
            l(key) = s
        Else
            l.Add(key, item)
        End If
    End Sub
    ''' <summary>
    ''' Returns True when item appears in any comma list stored as a value; Nothing or an empty list
    ''' gives False.
    ''' </summary>
    Public Function ContainsItemInSortedList(ByVal item As String, ByRef l As SortedList) As Boolean
        If l Is Nothing Then
            Return False
        End If
        If l.Count = 0 Then
            Return False
        End If

        Dim pVal As String
        For Each pVal In l.Values
            If PubFunc.ItemExists(item, pVal, ",") Then
                Return True
            End If
        Next
        Return False
    End Function

End Module

Module PrinterFormHelpers
    Public Enum MeasureUnit
        esCM = 0
        esInch = 1
        esPound = 2
        esTenthsOfMM = 3
    End Enum

    ''' <summary>
    ''' The order of these 30 names matches the PageSetupProp values 0 to 29 (ePaperNo maps to
    ''' "PaperSize"), and GetPropValue indexes PropNames by that enum, so adding or moving a name
    ''' means changing the enum in step.
    ''' </summary>
    Public Const PropNameList As String = "PageHeader|PageFooter|Margin|Orientation|Zoom|WebPageHeader|WebPageFooter|IgnoreColor|IgnoreLine|PrintArea|MarginL|MarginT|MarginR|MarginB|PaperSize|PaperWidth|PaperHeight|PaperSizeUnit|Overprint|PrintFlds|NotPrint_rngType|FldsNotPrint|ComputerName|PaperName|FooterFixed|RptFooterFixed|RefreshHeight|FitToPagesWide|FitToPagesTall|KeepRowColSize"
    Public PropNames() As String = Split(PropNameList, "|")

    Public Declare Function OpenPrinter Lib "winspool.drv" _
    Alias "OpenPrinterA" _
  (ByVal pPrinterName As String, ByRef phPrinter As IntPtr, _
   ByVal pDefault As Int32) As Int32 ' Boolean

    Public Declare Function ClosePrinter Lib "winspool.drv" _
     (ByVal hPrinter As IntPtr) As Int32 ' Boolean

    Public Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" _
    (ByVal hPrinter As IntPtr, ByVal Level As Int32, _
     ByRef pForm As FormInfo, ByVal cbBuf As Int32, _
     ByRef pcbNeeded As Int32, ByRef pcReturned As Int32) As Int32 'Boolean
    ''' <summary>
    ''' Byte-buffer overload of EnumForms, used so a caller-sized raw buffer can receive the form
    ''' records and their name strings.
    ''' </summary>
    Public Declare Function EnumForms Lib "winspool.drv" Alias "EnumFormsA" _
   (ByVal hPrinter As IntPtr, ByVal Level As Int32, _
    ByRef pForm As Byte, ByVal cbBuf As Int32, _
    ByRef pcbNeeded As Int32, ByRef pcReturned As Int32) As Int32 'Boolean
    Public Declare Function AddForm Lib "winspool.drv" Alias "AddFormA" _
           (ByVal hPrinter As IntPtr, ByVal Level As Int32, _
            ByRef pForm As Byte) As Int32 'As Boolean

    ''' <summary>
    ''' Two MoveMemory overloads let the same kernel copy routine move raw bytes into FormInfo
    ''' records or move an AddFormInfo out into bytes.
    ''' </summary>
    Public Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" _
      (<MarshalAs(UnmanagedType.Struct)> ByRef Destination As FormInfo, _
       ByRef Source As Byte, _
       ByVal Length As Int32)
    Public Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" _
      (ByRef Destination As Byte, _
       <MarshalAs(UnmanagedType.Struct)> ByRef Source As AddFormInfo, _
       ByVal Length As Int32)

    ''' <summary>
    ''' lstrcpyA copies the ANSI string at a native pointer into the marshalled String buffer;
    ''' GetFormName uses it to read form names.
    ''' </summary>
    Public Declare Function CopyString Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, _
ByVal lpString2 As IntPtr) As Int32

    Public Enum PrintTargetKind
        eCopies
        eRange
        eTarget
    End Enum

    Public Enum PrintScope
        ePrintBook = 0
        ePrintSheet = 1
    End Enum
    Public Enum PrintPageSelection
        Specific
        All
        None
    End Enum
    Public Enum PageSetupProp
        ePageHeader = 0
        ePageFooter = 1
        eMargin = 2
        eOrientation = 3
        eZoom = 4
        eWebPageHeader = 5
        eWebPageFooter = 6
        eIgnoreColor = 7
        eIgnoreLine = 8
        ePrintArea = 9
        LMargin = 10
        TMargin = 11
        RMargin = 12
        BMargin = 13
        ePaperNo = 14
        ePaperWidth = 15
        ePaperHeight = 16
        ePaperSizeUnit = 17
        eOverprint = 18
        ePrintFlds = 19
        eNotPrint_rngType = 20
        eFldsNotPrint = 21
        eComputerName = 22
        ePaperName = 23
        eFooterFixed = 24
        eRptFooterFixed = 25
        eRefreshHeight = 26
        eFitToPagesWide = 27
        eFitToPagesTall = 28
        KeepRowColSize = 29
    End Enum
    Public Enum MarginSide
        MarginL = 0
        MarginT = 1
        MarginR = 2
        MarginB = 3
    End Enum
    Public Const BinSelectFlag As Integer = 5
    Public Const OrientationFlag As Integer = 4
    Public Const ZoomFlag As Integer = 16
    Public Const MarginFlag As Integer = 2
    Public Const ScaleFlag As Integer = 3

    Public Const PageNumberKey = "PageNumber" '页码
    Public Const TotalPageKey = "TotalPage" '总页数
    Public Const PrintTimeKey = "PrintTime" '打印时间
    Public Const SumInPageKey = "SumInPage" '页内小计

    ' API specific
    Public FormCount As Int32
    Public PrinterName As String
    Public HasForms As Boolean
    ''' <summary>
    ''' Filled by LoadPrinterPapers: PaperNames is keyed by the 1-based form number, while
    ''' PaperSizes is indexed from 0, so entry k pairs with PaperSizes(k - 1).
    ''' </summary>
    Public PaperNames As New OrderedDictionary
    Public PaperSizes() As PaperSizeInfo

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure FormSize
        Public Width As Int32
        Public Height As Int32
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure FormRect
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure PaperSizeInfo
        Public Width As Int32
        Public Height As Int32
    End Structure

    ''' <summary>
    ''' Managed view of one record returned by EnumForms level 1; the name is a pointer into the
    ''' same buffer and must be read with GetFormName.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure FormInfo
        Public [Type] As Int32
        Public NamePtr As Int64  'enum pointer and hence NamePtr just a pointer var itself
        Public Size As FormSize
        Public Margins As FormRect
    End Structure

    ''' <summary>
    ''' Kept as the structure TryAddForm fills, but the bytes handed to AddForm are laid out by hand
    ''' there, not marshalled from this structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure AddFormInfo
        Public Flags As Int32
        Public FormName() As Char
        Public Size As FormSize
        Public Margins As FormRect
    End Structure

    '----------------------------------------------------
    ' Return paper information for default printer on user's computer
    '----------------------------------------------------
    Public Sub LoadPrinterPapers()
        ' Resets FormCount and PrinterName first; when no valid default printer exists it returns
        ' with those empty and leaves PaperNames and HasForms as they were.
        On Error GoTo FuncError

        Dim frm() As FormInfo, tmpform As FormInfo
        Dim tmpdata() As Byte
        Dim hPrinter As IntPtr
        Dim pcbNeeded, pcReturned As Int32
        Dim Ret As Int32

        FormCount = 0
        PrinterName = ""
        Dim ps As New PrinterSettings

        If Not ps.IsValid Then 'No printer detected
            Exit Sub
        End If

        PrinterName = ps.PrinterName
        If PaperNames.Count > 0 Then
            PaperNames.Clear()
        End If
        If OpenPrinter(PrinterName, hPrinter, 0) Then
            HasForms = True

            'Quick query to see how much space we need
            ReDim frm(0 To 1)
            ' First call with a zero-size buffer only reports the needed byte count in pcbNeeded;
            ' the real enumeration follows with a buffer of that size.
            Ret = EnumForms(hPrinter, 1, frm(0), 0, pcbNeeded, FormCount)

            ReDim tmpdata(0 To pcbNeeded)
            ' frm gets one slot for each FormInfo-sized chunk of the returned bytes, so the block
            ' copied below fits the FormInfo records at the head of the buffer.
            ReDim frm(0 To (pcbNeeded / Len(tmpform)))

            ' FormCount receives the number of forms through the last ByRef argument; pcReturned
            ' is only the loop counter below.
            Ret = EnumForms(hPrinter, 1, tmpdata(0), pcbNeeded, pcbNeeded, FormCount)
            MoveMemory(frm(0), tmpdata(0), pcbNeeded)
            ReDim PaperSizes(0 To (FormCount - 1)) 'Redim paper sizes array

            Dim strName As String
            ' Forms are numbered from 1, and duplicate names become "knownPaper" plus that number
            ' so every PaperNames value stays distinct for later lookups by name.
            For pcReturned = 1 To FormCount
                strName = GetFormName(CType(frm(pcReturned - 1).NamePtr, IntPtr))
                If PaperNames.Values.Cast(Of Object)().Contains(strName) Then
                    strName = "knownPaper" & pcReturned
                End If
                PaperNames.Add(pcReturned, strName)
                ' Dividing by 100 undoes AddCustomForm's multiply by 100, so both work in the same
                ' unit; a form size of 21000 is stored as 210.
                PaperSizes(pcReturned - 1).Width = frm(pcReturned - 1).Size.Width / 100
                PaperSizes(pcReturned - 1).Height = frm(pcReturned - 1).Size.Height / 100
            Next pcReturned
            ClosePrinter(hPrinter)
        End If
        Exit Sub

' Closes the handle only if OpenPrinter had already set it, then shows the error; PaperNames may
' then hold a partial list.
FuncError:
        If hPrinter <> IntPtr.Zero Then ClosePrinter(hPrinter)
        MsgBox("Error in getting paper info on this computer: " & vbCrLf & Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Reads a null-terminated ANSI name from a native pointer into a 512-character buffer and
    ''' returns the text before the first null.
    ''' </summary>
    Public Function GetFormName(ByVal pInfoPrName As IntPtr) As String
        Dim pInfoStr As String
        Dim pInfoPos As Integer

        'I think 512 arbitrary is the max item name size in spool
        pInfoStr = Space(512)

        pInfoPos = CopyString(pInfoStr, pInfoPrName)
        ' With no null character in the buffer, the copy is not treated as a valid name and an
        ' empty string is returned.
        If InStr(1, pInfoStr, vbNullChar) = 0 Then
            GetFormName = ""
        Else
            GetFormName = Left(pInfoStr, InStr(1, pInfoStr, vbNullChar) - 1)
        End If
    End Function
    '----------------------------------------------------
    ' Add a custom paper size name for documents on your printer
    ' e.g. AddCustomForm("Specimen Paper", 100, 100)
    '----------------------------------------------------

    Public Function AddCustomForm(ByVal CustomFormName As String, ByVal width As Integer, ByVal height As Integer) As Boolean
        ' Uses the module-level PrinterName, so LoadPrinterPapers must have run first; width and
        ' height are scaled by 100 to the printer's unit. The result is True in every case, and a
        ' failed add is visible only through TryAddForm's messages.
        Dim hPrinter As IntPtr
        If OpenPrinter(PrinterName, hPrinter, 0) Then
            Dim sz As FormSize
            sz.Width = width * 100
            sz.Height = height * 100
            TryAddForm(hPrinter, sz, CustomFormName)
            ClosePrinter(hPrinter)
        End If
        Return True
    End Function

    '----------------------------------------------------
    Public Function TryAddForm(ByRef hPrinter As IntPtr, ByRef sz As FormSize, ByRef FormName As String) As Boolean

        ' Add New Form to Default User Printer (Remember that XL is 1/100 mm precision)
        '----------------------------------------------------
        Dim bForm() As Byte
        Dim NotFunRet As Int32
        Dim pForm As AddFormInfo

        ' The margin rectangle runs from 0,0 to the full width and height, so the imageable area
        ' covers the whole form.
        pForm.Flags = 0
        pForm.FormName = CType(FormName, Char())
        pForm.Size.Width = sz.Width
        pForm.Size.Height = sz.Height
        pForm.Margins.Left = 0
        pForm.Margins.Top = 0
        pForm.Margins.Right = pForm.Size.Width
        pForm.Margins.Bottom = pForm.Size.Height

        ' Native FORM_INFO_1A: Flags, ANSI name pointer (pointer-aligned), size and rectangle.
        Dim pName As IntPtr = Marshal.StringToHGlobalAnsi(FormName)
        ' The buffer mirrors FORM_INFO_1A: Flags, then the name pointer aligned to pointer size,
        ' then six Int32 values, 2 * IntPtr.Size + 24 bytes in all. On 64-bit that is 40 bytes
        ' with the pointer at 8 and sizes from 16; on 32-bit, 32 bytes with the pointer at 4 and
        ' sizes from 8.
        ReDim bForm(0 To 2 * IntPtr.Size + 23)
        BitConverter.GetBytes(pForm.Flags).CopyTo(bForm, 0)
        If IntPtr.Size = 8 Then
            BitConverter.GetBytes(pName.ToInt64()).CopyTo(bForm, 8)
        Else
            BitConverter.GetBytes(pName.ToInt32()).CopyTo(bForm, 4)
        End If
        ' Width, height, then the left, top, right and bottom margins, written in the order the
        ' native structure declares them.
        Dim vals() As Int32 = {pForm.Size.Width, pForm.Size.Height, pForm.Margins.Left, pForm.Margins.Top, pForm.Margins.Right, pForm.Margins.Bottom}
        For i As Integer = 0 To 5
            BitConverter.GetBytes(vals(i)).CopyTo(bForm, 2 * IntPtr.Size + 4 * i)
        Next

        NotFunRet = AddForm(hPrinter, 1, bForm(0))
        ' The ANSI name copy must stay allocated until AddForm has returned, so it is freed only
        ' after the call.
        Marshal.FreeHGlobal(pName)

        ' Err.LastDllError holds the error AddForm set. Code 80 is treated as success, code 5
        ' shows the permissions message and any other code shows the number with the form name and
        ' size.
        If NotFunRet = 0 Then ' Adding failed
            If Err.LastDllError = 80 Then
                Return True
            ElseIf Err.LastDllError = 5 Then
                MsgBox("You   do   not   have   permissions   to   add   a   form   to   " & PrinterName, MsgBoxStyle.Exclamation, "Access   Denied!")
            Else
                MsgBox("Error:" & Err.LastDllError & " Error   Adding   Form " & FormName & "(" & pForm.Size.Width & ", " & pForm.Size.Height & ")")
            End If
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Strips any "Sheet!" prefix into sRng and puts only the row parts into sSh. "$A$2:$C$5" gives
    ''' "2:5"; "$1:$3" has its first "$" at position 1, so parts (1) give "1:3"; "$A$5" gives "5".
    ''' </summary>
    Public Sub ParseRangeAddress(ByVal sAddr As String, ByRef sRng As String, ByRef sSh As String)
        'Parse address in Excel 12 style
        sRng = sAddr
        If InStr(1, sRng, "!") > 0 Then
            sRng = Mid(sRng, InStr(1, sRng, "!") + 1)
        End If
        Dim aryRng() As String
        If InStr(1, sRng, ":") > 0 Then
            aryRng = Split(sRng, ":")
            If InStrRev(aryRng(0), "$") > 1 Then
                sSh = Split(aryRng(0), "$")(2) & ":" & Split(aryRng(1), "$")(2)
            Else
                sSh = Split(aryRng(0), "$")(1) & ":" & Split(aryRng(1), "$")(1)
            End If
        Else
            sSh = Split(sRng, "$")(2)
        End If

        ' A range whose two row parts are equal collapses to one row, so "$A$2:$C$2" ends as "2".
        If InStr(1, sSh, ":") > 0 Then
            aryRng = Split(sSh, ":")
            If aryRng(0) = aryRng(1) Then
                sSh = aryRng(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up a Prop child directly under objPropElm, which is the level SaveSheetProp writes
    ''' Props under the Sheet element, by the name PropNames gives for the index.
    ''' </summary>
    Public Function GetPropValue(ByVal objPropElm As Xml.XmlElement, ByVal nPtPropIndex As PageSetupProp, Optional ByRef PropValue2 As String = "", Optional ByRef DisplayValue As String = "", Optional ByVal defaultValue1 As String = "") As String
        Dim sRet As String = ""
        Dim sPtPropName As String = PropNames(nPtPropIndex)
        Dim objPrtElm As Xml.XmlElement

        objPrtElm = objPropElm.SelectSingleNode("Prop[@PropName='" & sPtPropName & "']")
        If Not objPrtElm Is Nothing Then
            sRet = objPrtElm.GetAttribute("PropValue1")
            ' PropValue2 and DisplayValue are only overwritten when the attribute exists, so a
            ' caller's incoming values act as their defaults.
            If Not objPrtElm.Attributes.GetNamedItem("PropValue2") Is Nothing Then
                PropValue2 = objPrtElm.GetAttribute("PropValue2")
            End If
            If Not objPrtElm.Attributes.GetNamedItem("DisplayValue") Is Nothing Then
                DisplayValue = objPrtElm.GetAttribute("DisplayValue")
            End If
        Else
            ' When no Prop exists the result is defaultValue1, or an empty string if none was
            ' given.
            If defaultValue1 <> "" Then
                sRet = defaultValue1
            End If
        End If

        Return sRet
    End Function
End Module

''' <summary>
''' Base for one workbook handler: it stores file, state and error fields, and routes active sheet,
''' selection, change flag and dialogs through the bound xlOperator.
''' </summary>
Friend MustInherit Class SheetExporterBase
    Implements IExcelAddinBridge
    Protected BookType As CESEnum_BookType
    Protected Path As String = ""
    Protected Label As String = ""
    Protected FileFormat As CESEnum_fileFormat = CESEnum_fileFormat.Xls
    Protected Index As Integer = 0
    Protected IsReadOnly As Boolean = False
    Protected FileName As String = ""
    Protected FullPath As String = ""
    Protected IsDirty As Boolean = False
    Protected IsLocked As Boolean = False
    Protected OriginalPath As String = String.Empty
    Protected RootElement As Xml.XmlElement
    Protected PropRepository As ESSheetPropRepo
    Protected SheetElement As Xml.XmlElement
    Protected RtTables As New ESRtTables
    Protected [Operator] As xlOperator
    Protected [Error] As New CesError
    Protected ConnectionString As String
    Protected Dba As CLDBCommon.IDBAccessor
    Protected Document As New Xml.XmlDocument
    ''' <summary>
    ''' Filled lazily from SharedState.XlMain by both TmpActions and LoadTmpActions; once loaded it
    ''' is never reloaded.
    ''' </summary>
    Protected _tmpActionCache As Dictionary(Of Object, TmpAction)

    Public Sub New(ByVal type As CESEnum_BookType)
        BookType = type
    End Sub

    Public Function GetErrDescription() As String
        Return [Error].ErrDescription
    End Function

    Public Function GetErrNumber() As Integer
        Return [Error].ErrNumber
    End Function

    Public Function GetFileFormat() As CESEnum_fileFormat
        Return FileFormat
    End Function

    Public Sub SetFileFormat(ByVal value As CESEnum_fileFormat)
        FileFormat = value
    End Sub

    Public Function GetBookType() As CESEnum_BookType
        Return BookType
    End Function

    Public Function GetPath() As String
        Return Path
    End Function

    Public Sub SetPath(ByVal value As String)
        Path = value
    End Sub

    Public Function GetLabel() As String
        Return Label
    End Function

    Public Sub SetLabel(ByVal value As String)
        Label = value
    End Sub

    Public Function GetIndex() As Integer
        Return Index
    End Function

    Public Sub SetIndex(ByVal value As Integer)
        Index = value
    End Sub

    Public Function GetFileName() As String
        Return FileName
    End Function

    Public Function GetFullPath() As String
        Return FullPath
    End Function

    ''' <summary>
    ''' Also derives FileName, and records OriginalPath only the first time a non-empty path
    ''' arrives; SetFullPath("reports\q1.xls") sets FileName to "q1.xls".
    ''' </summary>
    Public Sub SetFullPath(ByVal value As String)
        FullPath = value
        If Not String.IsNullOrEmpty(value) Then
            FileName = System.IO.Path.GetFileName(value)
        Else
            FileName = ""
        End If
        If String.IsNullOrEmpty(OriginalPath) Then
            OriginalPath = value
        End If
    End Sub

    Public Function GetIsDirty() As Boolean
        Return IsDirty
    End Function

    Public Sub SetIsDirty(ByVal value As Boolean)
        IsDirty = value
    End Sub

    Public Function GetIsReadOnly() As Boolean
        Return IsReadOnly
    End Function

    Public Sub SetIsReadOnly(ByVal value As Boolean)
        IsReadOnly = value
    End Sub

    Public Function GetActiveSheetId() As Integer
        Return [Operator].activeSheetId
    End Function

    Public Function GetSelection() As XlRange
        ' activeSelection fills sheet, top, left, right and bottom by reference, and SetRng takes
        ' them in a different order with the sheet last.
        Dim sh As Integer = 0, b As Integer = 0, l As Integer = 0, t As Integer = 0, r As Integer = 0
        [Operator].activeSelection(sh, t, l, r, b)

        Dim rtv As New XlRange
        rtv.SetRng(t, l, r, b, sh)
        Return rtv
    End Function
    ''' <summary>
    ''' 是否标脏
    ''' </summary>
    ''' <returns>布尔</returns>
    ''' <remarks></remarks>
    Public Function GetChanged() As Boolean
        Return [Operator].changed
    End Function

    Public Function GetRtTables() As ESRtTables
        Return RtTables
    End Function

    Public ReadOnly Property TmpActions As Dictionary(Of Object, TmpAction)
        Get
            If _tmpActionCache Is Nothing Then
                _tmpActionCache = SharedState.XlMain.LoadTmpActions
            End If
            Return _tmpActionCache
        End Get
    End Property

    Public Function GetConnectionString() As String
        Return ConnectionString
    End Function

    Public Function GetOperator() As xlOperator
        Return [Operator]
    End Function

    Public Function GetIsLocked() As Boolean
        Return IsLocked
    End Function

    Public Sub SetIsLocked(ByVal value As Boolean)
        IsLocked = value
    End Sub

    Public Sub LoadTmpActions()
        If _tmpActionCache Is Nothing Then
            _tmpActionCache = SharedState.XlMain.LoadTmpActions
        End If
    End Sub

    Public Function YieldPtError(ByVal sh As Integer, ByVal tblId As Integer, ByVal rowId As Integer, ByVal colId As Integer, ByVal cItem As Integer, ByRef ErrNumber As Integer, ByRef ErrDescription As String, Optional ByRef FktNvl As CESEnum_BaseType = CESEnum_BaseType.String, Optional ByRef fktTypes As CESEnum_TabStyle = CType(0, CESEnum_TabStyle)) As Boolean Implements IExcelAddinBridge.DisplayControlList
    End Function

    ''' <summary>
    ''' 绑定文档上下文
    ''' </summary>
    ''' <param name="dbaName">数据访问器名称</param>
    ''' <param name="opter">EXCEL操作器</param>
    ''' <remarks></remarks>
    Public Overridable Sub BindCcVvCell(ByVal dbaName As String, ByVal opter As xlOperator) Implements IExcelAddinBridge.SetPopupProperty
        ' Must run before any method that uses [Operator] or Dba; until then, and after
        ' ClearOperator, those calls act on a Nothing reference.
        ConnectionString = dbaName
        [Operator] = opter
        Dba = DBHelper.CreateDba2Local(ConnectionString, "")
    End Sub
    ''' <summary>
    ''' 解除绑定
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearOperator()
        [Operator] = Nothing
    End Sub
    ''' <summary>
    ''' 输出出错信息，以消息对话框弹出
    ''' </summary>
    ''' <param name="msg">信息标题</param>
    ''' <param name="icon">信息图标</param>
    ''' <remarks>
    ''' typical usage:
    '''   1. table not found
    '''   2. field not found
    ''' </remarks>
    Protected Sub EchoMessage(ByVal msg As String, Optional ByVal icon As MessageBoxIcon = MessageBoxIcon.Asterisk)
        ' Both dialog helpers go through the bound operator, so they depend on BindCcVvCell having
        ' run.
        [Operator].EchoMsg(msg, icon)
    End Sub
    ''' <summary>
    ''' 输出出错信息，以选择弹出对话框
    ''' </summary>
    ''' <param name="msg">信息标题</param>
    ''' <param name="btn">按钮类型</param>
    ''' <param name="defaultBtn">默认按钮</param>
    ''' <returns>用户选择按钮源</returns>
    ''' <remarks></remarks>
    Protected Function AskQuestion(ByVal msg As String, ByVal btn As MessageBoxButtons, Optional ByVal defaultBtn As MessageBoxDefaultButton = MessageBoxDefaultButton.Button2) As DialogResult
        Return [Operator].EchoQuestion(msg, btn, defaultBtn)
    End Function
End Class

''' <summary>
''' Keeps SheetExporterBase objects in a 1-based VB Collection; lookup failures are recorded in
''' ErrorNumber and ErrorDescription rather than raised.
''' </summary>
Friend Class BookHandlerList
    Implements System.Collections.IEnumerable
    Private p_Col As New Collection
    Private _ErrNumber As Integer
    Private _ErrDescription As String

    ''' <summary>
    ''' 取错误号
    ''' </summary>
    ''' <value></value>
    ''' <returns>整数</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorNumber() As Integer
        Get
            ErrorNumber = _ErrNumber
        End Get
    End Property
    ''' <summary>
    ''' 取错误描述
    ''' </summary>
    ''' <value></value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ErrorDescription() As String
        Get
            ErrorDescription = _ErrDescription
        End Get
    End Property
    ''' <summary>
    ''' 集合数量
    ''' </summary>
    ''' <returns>整数</returns>
    ''' <remarks></remarks>
    Public Function GetCount() As Integer
        Return p_Col.Count
    End Function
    ''' <summary>
    ''' 移除一个
    ''' </summary>
    ''' <param name="rt">集合中项目，也可以是key值</param>
    ''' <remarks></remarks>
    Public Sub Remove(ByVal rt As Object)
        ' Removing a missing key or index is silently ignored.
        On Error Resume Next
        p_Col.Remove(rt)
    End Sub

    ''' <summary>
    ''' 获取一个
    ''' </summary>
    ''' <param name="rt">集合中项目，也可以是key值</param>
    ''' <returns>SheetExporterBase</returns>
    ''' <remarks></remarks>
    Public Function GetItem(ByVal rt As Object) As SheetExporterBase
        ' A missing key returns Nothing and records the error; a successful lookup leaves any
        ' earlier error values unchanged.
        On Error GoTo ErrOnItem

        Return p_Col(rt)
ErrOnItem:
        GetItem = Nothing
        _ErrNumber = Err.Number
        _ErrDescription = Err.Description

    End Function

    Public Function Contains(ByVal key As Object) As Boolean
        On Error Resume Next
        If p_Col.Count = 0 Then
            Contains = False
            Exit Function
        End If
        ' The key is converted to a string, so a number is checked as a key name and never as a
        ' position.
        Return p_Col.Contains(key.ToString)
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        GetEnumerator = p_Col.GetEnumerator
    End Function
    ''' <summary>
    ''' 清表全部变量
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveAll()
        On Error GoTo ERR
        Dim cnt As Int32
        ' Items are removed from the end backwards because removing index 1 first would shift the
        ' later indices down and skip items.
        For cnt = p_Col.Count To 1 Step -1
            p_Col.Remove(cnt)
        Next
        Exit Sub
ERR:
        _ErrNumber = Err.Number
        _ErrDescription = Err.Description
    End Sub
End Class
