' Helpers the add-in uses against the running Excel host held in ExcelHost. They strip the
' add-in's entries from the per-user Office registry keys for the host's version, derive version
' flags from ExcelApplication.Version, and locate context-menu command bars. They also bind or
' clear shortcut keys, switch menus on or off from ESClient10.CustomUIState, and write worksheet
' shapes out as XML. Every member is Shared and reads ExcelHost.ExcelApplication, so ExcelHost
' must hold a live application first. SetPasteHotkey reads ExcelHost.FullCalcOnStart, which is set
' only by DetectOfficeVersion.
Option Explicit On

Imports Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.Text

Friend Class OfficeAddInHelper
  Private Const CF_BITMAP = 2
  Private Const IMAGE_BITMAP = 0
  Private Const LR_COPYRETURNORG = 4

  Private Declare Function OpenClipboard Lib "user32" (ByVal hWnd As Integer) As Integer
  Private Declare Function EmptyClipboard Lib "user32" () As Integer
  Private Declare Function GetClipboardData Lib "user32" (ByVal wFormat As Integer) As Integer
  Private Declare Function CloseClipboard Lib "user32" () As Integer
  Private Declare Function IsClipboardFormatAvailable Lib "user32" (ByVal wFormat As Integer) As Integer
  Private Declare Function CopyImage Lib "user32" (ByVal handle As Integer, ByVal un1 As Integer, ByVal n1 As Integer, ByVal n2 As Integer, ByVal un2 As Integer) As Integer

#Region "加载项注册"
  ''' <summary>
  ''' Runs two separate passes, each in its own Try, so a failure in the Add-in Manager pass still
  ''' lets the Options pass run. All exceptions are swallowed.
  ''' </summary>
  Friend Shared Sub RemoveAddInRegistration()
    Dim objRegKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
    Dim objRegSubKey As Microsoft.Win32.RegistryKey = Nothing
    ' Full path of the add-in file beside the executable. It is used as a value name under Add-in
    ' Manager and, wrapped in quotes, as value data under Options.
    Dim sTempXla As String = My.Application.Info.DirectoryPath & "\ESFunc10.xla"
    Dim sXla As String = "EsXlFunc.MyFunctions"
    Dim iResult As Integer
    Dim iKey As Integer
    Try
      ' The key path embeds the host version string. For example, 16.0 gives
      ' Software\Microsoft\Office\16.0\Excel\Add-in Manager.
      objRegSubKey = objRegKey.OpenSubKey("Software\Microsoft\Office\" & ExcelHost.ExcelApplication.Version & "\Excel\Add-in Manager", True)
      If objRegSubKey IsNot Nothing AndAlso objRegSubKey.GetValue(sTempXla) IsNot Nothing Then
        objRegSubKey.DeleteValue(sTempXla)
      End If
      '删除以 esfunc10.xla 或 EsXlFunc.MyFunctions 结尾的加载项值
      iKey = 0
      ' Reopens the same key as a native handle in iKey so getRegKeys can list value names. A zero
      ' result means the key opened.
      iResult = ESClient10.NativeMethods.RegOpenKeyEx(CType(ESClient10.NativeMethods.HKEY_CURRENT_USER, IntPtr), "Software\Microsoft\Office\" & ExcelHost.ExcelApplication.Version & "\Excel\Add-in Manager", 0, 131079, iKey)
      If iResult = 0 Then
        Dim key As String
        Dim keys() As String = getRegKeys(iKey)
        If keys IsNot Nothing Then
          For Each key In keys
            ' Matches suffixes without regard to case. For example, a value named
            ' C:\Old\ESFunc10.XLA lowers to a name ending in esfunc10.xla and is deleted, which
            ' catches copies registered from other folders.
            If key.ToLower.EndsWith("esfunc10.xla") OrElse key.ToLower.EndsWith(sXla.ToLower) Then
              ESClient10.NativeMethods.RegDeleteValue(New IntPtr(iKey), key)
            End If
          Next
        End If
        ' The exact names are deleted again. RegDeleteValue results are not checked, so names
        ' already removed above do not stop the method.
        ESClient10.NativeMethods.RegDeleteValue(New IntPtr(iKey), sTempXla)
        ESClient10.NativeMethods.RegDeleteValue(New IntPtr(iKey), sXla)
      End If

    Catch ex As Exception

    Finally
      If objRegSubKey IsNot Nothing Then
        objRegSubKey.Close()
        objRegSubKey = Nothing
      End If
    End Try

    Try
      ' Scans Options values for data equal to the quoted add-in path and deletes only the first
      ' match.
      objRegSubKey = objRegKey.OpenSubKey("Software\Microsoft\Office\" & ExcelHost.ExcelApplication.Version & "\Excel\Options", True)
      If objRegSubKey IsNot Nothing Then
        Dim options() As String = objRegSubKey.GetValueNames()
        For Each opt As String In options
          If objRegSubKey.GetValue(opt).Equals("""" & sTempXla & """") Then
            objRegSubKey.DeleteValue(opt)
            Exit For
          End If
        Next
      End If
    Catch ex As Exception

    Finally
      If objRegSubKey IsNot Nothing Then
        objRegSubKey.Close()
        objRegSubKey = Nothing
      End If
    End Try
    objRegKey.Close()
    objRegKey = Nothing
  End Sub

  '遍历所有值名
  Private Shared Function getRegKeys(ByVal keyHandle As Integer) As String()
    ' Lists the value names of an open native key handle by index until RegEnumValue returns
    ' nonzero. That happens at the end of the list or at the first error, and either one ends the
    ' list.
    Dim iKey As Integer
    Dim key As Text.StringBuilder
    Dim keyLen As Integer, keyData As Integer, keyNameLen As Integer, keyValueLen As Integer
    Dim keyType As Integer
    Dim retKey As New Collections.Specialized.StringCollection
    Dim retKeys() As String = New String() {}
    key = New Text.StringBuilder(255)
    If keyHandle.Equals(IntPtr.Zero) Then
      Throw New ApplicationException("Cannot access a closed registry key")
    End If


    Dim result As Integer
    Do
      ' The buffer and lengths are reset on every pass so each call starts from a fresh
      ' 255-character buffer.
      key = New Text.StringBuilder(255)
      keyLen = 255
      keyNameLen = 255
      keyValueLen = 255
      result = ESClient10.NativeMethods.RegEnumValue(keyHandle, iKey, key, keyNameLen, 0, keyType, keyData, keyValueLen)
      If result = 0 Then
        retKey.Add(key.ToString)
        iKey = iKey + 1
      Else
        Exit Do
      End If
    Loop
    ' A key with no values, or a first call that fails, returns an empty array rather than
    ' Nothing.
    If retKey.Count > 0 Then
      ReDim retKeys(retKey.Count - 1)
      retKey.CopyTo(retKeys, 0)
    End If
    Return retKeys
  End Function
#End Region

#Region "Excel版本"
  ''' <summary>
  ''' 获取Excel通常的版本
  ''' </summary>
  ''' <remarks>其他功能会因Excel版本有所不同</remarks>
  Friend Shared Sub DetectOfficeVersion()
    ' Only the major part of the version counts. For example, 15.0 gives 15, which sets the 2013
    ' flag but not the 2016 flag.
    Dim iVer As Integer = changeExcelVersion(ExcelHost.ExcelApplication.Version)
    ExcelHost.Version12OrLater = iVer >= 12
    ExcelHost.Excel2007OrLater = iVer >= 12
    ExcelHost.Excel2010OrLater = iVer >= 13
    ExcelHost.Excel2013OrLater = iVer >= 15             'office 2013 and later
    ExcelHost.Excel2016OrLater = iVer >= 16             'office 2016 and later
    If ExcelHost.Excel2016OrLater Then
      ' The licensing check runs only for major version 16 and above. Otherwise ExcelHost.atd
      ' keeps its previous value.
      ExcelHost.atd = checkSpecialVer()
    End If
    ' The executable path is lowered before its ending is tested against et.exe and wps.exe.
    Dim prcname As String = Process.GetCurrentProcess().MainModule.FileName.ToLower
    ExcelHost.FullCalcOnStart = prcname.EndsWith("et.exe") OrElse prcname.EndsWith("wps.exe")
  End Sub

  ''' <summary>
  ''' Reads the 64-bit view of the version 16.0 licensing key and scans value names in order. The
  ''' first name containing 2019 gives False and the first containing o365 gives True, whichever
  ''' comes first. A missing key or no match gives False.
  ''' </summary>
  Private Shared Function checkSpecialVer() As Boolean
    Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.CurrentUser,
                                                                                        Microsoft.Win32.RegistryView.Registry64) _
      .OpenSubKey("Software\Microsoft\Office\16.0\Common\Licensing\LicensingNext")
    If regKey IsNot Nothing Then
      Dim valueNames() As String = regKey.GetValueNames()
      For i As Integer = 0 To valueNames.Length - 1
        If valueNames(i).IndexOf("2019", StringComparison.OrdinalIgnoreCase) >= 0 Then
          Return False
        End If
        If valueNames(i).IndexOf("o365", StringComparison.OrdinalIgnoreCase) >= 0 Then 'office365
          Return True
        End If
      Next i
    End If
    Return False

  End Function

  ''' <summary>
  ''' Keeps the text before the first dot and converts it with CInt, so 14.0 gives 14. Text without
  ''' a dot is converted whole, and non-numeric text makes CInt throw.
  ''' </summary>
  Private Shared Function changeExcelVersion(sVer As String) As Integer
    Dim iVer As String = sVer
    If iVer.IndexOf(".") > 0 Then
      iVer = iVer.Substring(0, iVer.IndexOf("."))
    End If
    Return CInt(iVer)
  End Function

  '输出是否高于此版本
  Friend Shared Function IsNewerVersion(ByVal strVer As String)
    ' Compares strVer with the host's Version.Build string part by part. An exact string match
    ' returns True. Otherwise the first part where the host is larger returns True and the first
    ' where it is smaller returns False. Missing or non-numeric parts count as 0. For example,
    ' host 16.0 with build 5000 against 16.0.4000 matches on 16 and 0, then 5000 > 4000 returns
    ' True.
    Dim sCurrentVer As String = ExcelHost.ExcelApplication.Version & "." & ExcelHost.ExcelApplication.Build
    Select Case strVer
      Case sCurrentVer
        Return True
    End Select
    Dim arrCurrent() As String = strVer.Split("."c)
    Dim arrNew() As String = sCurrentVer.Split("."c)
    Dim sBuild As Integer
    Dim nBuild As Integer
    Dim iVern As Integer = arrNew.Length

    For i As Integer = 0 To iVern

      sBuild = 0
      nBuild = 0
      If i < arrCurrent.Length Then Integer.TryParse(arrCurrent(i), sBuild)
      If i < arrNew.Length Then Integer.TryParse(arrNew(i), nBuild)
      If nBuild > sBuild Then
        Return True
      End If
      If nBuild < sBuild Then
        Return False
      End If
    Next
    ' Reached when every compared part is equal but the strings differ, such as 16.0.5000 against
    ' 16.00.5000.
    Return False
  End Function

#End Region

#Region "获取特定的CommandBar"
  ''' <summary>
  ''' Walks the host command bars in order and fills each ByRef slot that is still Nothing with a
  ''' bar's Index. Bar names are trimmed and compared without case. The first Cell or Cell Popup
  ''' Menu bar goes to iCellMenu and the second to iCellPopupMenu. A slot passed in already set is
  ''' kept.
  ''' </summary>
  Friend Shared Sub FindCellMenuIndexes(ByRef iCellMenu As Object, ByRef iCellPopupMenu As Object, _
                         ByRef iListRangePopup As Object, ByRef iListRangeLayoutPopup As Object)
    'include List Range Popup,List Range Layout Popup
    Dim Cmd As Office.CommandBar

    For Each Cmd In ExcelHost.ExcelApplication.CommandBars
      If UCase(Trim(Cmd.Name)) = "CELL" Or UCase(Trim(Cmd.Name)) = "CELL POPUP MENU" Then
        If iCellMenu Is Nothing Then
          iCellMenu = Cmd.Index
        ElseIf iCellPopupMenu Is Nothing Then
          iCellPopupMenu = Cmd.Index
        End If
      End If

      If UCase(Trim(Cmd.Name)) = UCase("List Range Popup") Then
        If iListRangePopup Is Nothing Then
          iListRangePopup = Cmd.Index
        End If
      End If

      If UCase(Trim(Cmd.Name)) = UCase("List Range Layout Popup") Then
        If iListRangeLayoutPopup Is Nothing Then
          iListRangeLayoutPopup = Cmd.Index
          ' The walk stops once List Range Layout Popup is filled, so later bars are never
          ' examined.
          Exit Sub
        End If
      End If
    Next
  End Sub
#End Region

#Region "Workbook method"
  Friend Shared Sub SaveActiveWorkbook(ByVal sSaveFilename As String) '保存文档
    ExcelHost.ExcelApplication.ActiveWorkbook.Save()
  End Sub
#End Region

#Region "状态检测"
  '活动表不是工作表（图表\宏表）
  Friend Shared Function IsChartSheetActive() As Boolean
    Return Not TypeOf (ExcelHost.ExcelApplication.ActiveSheet) Is Worksheet
  End Function
#End Region

#Region "禁用功能"
  ''' <summary>
  ''' Ctrl+V goes to the OnCtrlV macro only when enable and custom are both set and FullCalcOnStart
  ''' is False. Otherwise enabling restores the default by passing Missing. Enabling also binds
  ''' Ctrl+Shift+Z. Disabling passes an empty string so Ctrl+V does nothing, and leaves Ctrl+Shift+Z
  ''' unchanged. OnKey errors are swallowed.
  ''' </summary>
  Friend Shared Sub SetPasteHotkey(ByVal enable As Boolean, ByVal custom As Boolean)
    Try
      If enable Then
        If custom AndAlso Not ExcelHost.FullCalcOnStart Then
          ExcelHost.ExcelApplication.Application.OnKey("^v", "OnCtrlV")
        Else
          ExcelHost.ExcelApplication.Application.OnKey("^v", System.Reflection.Missing.Value)
        End If
        ExcelHost.ExcelApplication.Application.OnKey("+^z", "PastePicFromClipboard")
      Else
        ExcelHost.ExcelApplication.Application.OnKey("^v", "")
      End If
    Catch ex As Exception

    End Try
  End Sub

  Friend Shared Sub SetAltF11Hotkey()
    Try
      ' When Security is set, Alt+F11 gets an empty procedure and does nothing. Otherwise Missing
      ' restores its default.
      If Not ESClient10.CustomUIState.Security Then
        ExcelHost.ExcelApplication.Application.OnKey("%{F11}", System.Reflection.Missing.Value)
      Else
        ExcelHost.ExcelApplication.Application.OnKey("%{F11}", "")
      End If
    Catch ex As Exception

    End Try
  End Sub

  Friend Shared Sub ConfigureMenuRestrictions()
    '工作表标签菜单
    ExcelHost.EnableMenuControls(ESClient10.CustomUIState.NotCaseBook, ESClient10.CESEnum_ExlMenu.DeleteSheet, ESClient10.CESEnum_ExlMenu.insertSheet, ESClient10.CESEnum_ExlMenu.renameSheet,
                    ESClient10.CESEnum_ExlMenu.moveSheet, ESClient10.CESEnum_ExlMenu.Cut, ESClient10.CESEnum_ExlMenu.Top_InsertSheet, ESClient10.CESEnum_ExlMenu.hideSheet, ESClient10.CESEnum_ExlMenu.unHideSheet)
    'VBE菜单
    Dim bSec As Boolean = ESClient10.CustomUIState.Security
    ' The VBA, protection, forms and control toolbars and menu items are enabled only while
    ' Security is off.
    ExcelHost.EnableCommandBars(Not bSec, "Visual Basic", "Protection", "Forms", "Control Toolbox")
    ExcelHost.EnableMenuControls(Not bSec, ESClient10.CESEnum_ExlMenu.protectMenu, ESClient10.CESEnum_ExlMenu.ExlVba, ESClient10.CESEnum_ExlMenu.canEdit, ESClient10.CESEnum_ExlMenu.protectSheet, _
                                ESClient10.CESEnum_ExlMenu.protectWorkBook, ESClient10.CESEnum_ExlMenu.ShareWorkBook, ESClient10.CESEnum_ExlMenu.Macro, _
                           ESClient10.CESEnum_ExlMenu.REC, ESClient10.CESEnum_ExlMenu.Safety, ESClient10.CESEnum_ExlMenu.VBAEditor, ESClient10.CESEnum_ExlMenu.viewCode)
    ExcelHost.ExcelApplication.CommandBars.DisableCustomize = bSec '禁用工具栏自定义
  End Sub
#End Region

#Region "其他"
  ''' <summary>
  ''' Builds a ShapeAttribute root with one Shape element per kept shape. When shapes is given, each
  ''' kept shape is also added to it under its handle, and Hashtable.Add throws on a handle already
  ''' present.
  ''' </summary>
  Friend Shared Function BuildShapeXml(Optional ByVal allsheets As Boolean = False, Optional ByRef shapes As Hashtable = Nothing) As String
    Dim xmlDoc As New Xml.XmlDocument
    Dim sType As Integer = 0
    Dim e As Xml.XmlElement
    Dim eShapes As Xml.XmlElement = xmlDoc.CreateElement("ShapeAttribute")
    xmlDoc.AppendChild(eShapes)
    Dim strHandle As String
    ' A workbook without worksheets skips the loop and returns the empty root.
    For Each asheet As Worksheet In ExcelHost.ExcelApplication.Worksheets
      If allsheets = False Then
        ' When allsheets is False, the first pass swaps in the active sheet and the loop exits
        ' after it. A non-worksheet active sheet returns the empty root.
        asheet = TryCast(ExcelHost.ExcelApplication.ActiveSheet, Worksheet)
        If asheet Is Nothing Then Return xmlDoc.OuterXml  '无activesheet 返回
      End If
      If asheet.Shapes.Count > 0 Then
        For Each shp As Shape In asheet.Shapes
          If shp.Type = Office.MsoShapeType.msoAutoShape Then Continue For '自选图形不处理
          Select Case shp.Type
            Case Office.MsoShapeType.msoComment, Office.MsoShapeType.msoFormControl, Office.MsoShapeType.msoLine  '不处理批注，窗体，line
              Continue For
          End Select
          ' Auto shapes, comments, form controls and lines have been skipped by this point. OLE
          ' control objects get type 2 and every other shape gets 0.
          sType = IIf(shp.Type = Office.MsoShapeType.msoOLEControlObject, 2, 0) '0:picture 2:activeX
          ' Joins the sheet index and shape ID. For example, sheet 2 with shape 7 gives 2_7, which
          ' keeps equal IDs on different sheets apart.
          strHandle = asheet.Index & "_" & shp.ID
          If shapes IsNot Nothing Then shapes.Add(strHandle, shp)
          e = eShapes.OwnerDocument.CreateElement("Shape")
          e.InnerText = shp.Name
          eShapes.AppendChild(e)
          With shp
            e.SetAttribute("Sheet", asheet.Index)
            e.SetAttribute("TopLeftCellRow", .TopLeftCell.Row)
            e.SetAttribute("TopLeftCellCol", .TopLeftCell.Column)
            e.SetAttribute("BottomRightCellRow", .BottomRightCell.Row)
            ' Top and Left are offsets from the top-left cell. For example, a shape at Top 130
            ' over a cell at Top 120 records 10. Width and Height stay absolute.
            e.SetAttribute("Top", .Top - CDbl(.TopLeftCell.Top))
            e.SetAttribute("Left", .Left - CDbl(.TopLeftCell.Left)) '换算成相对单元格
            e.SetAttribute("Width", .Width)
            e.SetAttribute("Height", .Height)
            ' If reading ZOrderPosition throws, Zorder is recorded as 1.
            Try
              e.SetAttribute("Zorder", .ZOrderPosition)
            Catch ex As Exception
              e.SetAttribute("Zorder", 1)
            End Try

            e.SetAttribute("HANDLE", strHandle)
            e.SetAttribute("Type", sType) '0:picture 2:activeX
          End With
        Next
      End If
      If allsheets = False Then Exit For
    Next
    Return xmlDoc.OuterXml
  End Function
#End Region

End Class
