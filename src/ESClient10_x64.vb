' Exposes the add-in to COM clients and provides shared helpers for the host Excel window.
' AppInstance reads the version and window handles from [Operator] and decides whether to raise
' the Excel window. ESClient10Operator implements IESClient10Operator by forwarding each call to
' [Operator], XlMain or ExcelHost. The template and case commands are wrapped in XlMain.Invoke,
' while export, import, print and query calls go straight through. OpenCase and ResaveCase can
' report completion through a late-bound async object that the caller supplies.
Imports System.Runtime.InteropServices

''' <summary>
''' Host and XlFileFormat are plain shared storage with no logic of their own. The read-only
''' properties query [Operator] on every read and cache nothing.
''' </summary>
Public Class AppInstance
    Public Shared Property Host As Integer
    Public Shared Property XlFileFormat As Integer
    Public Shared ReadOnly Property XlVersion As Integer
        Get
            Return [Operator].Version
        End Get
    End Property

    ''' <summary>
    ''' CInt throws if Version is not numeric, so callers guard with IsNumeric first or run inside a
    ''' Try, as ActivateExcelWindow does. For example, 16 gives True and 14 gives False.
    ''' </summary>
    Friend Shared ReadOnly Property IsExcelVersion15OrLater As Boolean
        Get
            Return CInt([Operator].Version) >= 15
        End Get
    End Property

    Public Shared ReadOnly Property ExcelAppHwnd As Integer
        Get
            Return [Operator].Hwnd()
        End Get
    End Property

    Public Shared ReadOnly Property ExcelAppHwndAtOpening As Integer
        Get
            Return [Operator].MyHwnd()
        End Get
    End Property

    ''' <summary>
    ''' Raises the Excel window. A nonzero hwndExcel overrides the current application handle. Any
    ''' exception, including a failed version conversion or window call, is swallowed, so activation
    ''' is best effort.
    ''' </summary>
    Friend Shared Sub ActivateExcelWindow(Optional hwndExcel As Integer = 0, Optional bkCount As Integer = 0)
        Try
            ' Skips activation for version 15 and later when no explicit handle is given and at
            ' least one book is counted. Example: version 16, hwndExcel 0, bkCount 2 returns here,
            ' while bkCount 0 or a nonzero hwndExcel goes on. IsNumeric keeps CInt from throwing
            ' at this point.
            If IsNumeric([Operator].Version) AndAlso CInt([Operator].Version) >= 15 AndAlso hwndExcel = 0 AndAlso bkCount >= 1 Then
                Return
            End If

            Dim xlAppHwnd As Integer
            Dim foregroundHwnd = NativeMethods.GetForegroundWindow()
            If hwndExcel <> 0 Then
                xlAppHwnd = hwndExcel
            Else
                xlAppHwnd = ExcelAppHwnd
            End If
            ' Below version 15 the window is raised only when it is not already in the foreground.
            ' From version 15 on it is always raised. Example: version 14 with Excel already in
            ' front does nothing, and version 16 always calls BringWindowToFront.
            If CType(xlAppHwnd, IntPtr) <> foregroundHwnd OrElse IsExcelVersion15OrLater Then
                ExcelHost.BringWindowToFront(xlAppHwnd)
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class

''' <summary>
''' Registered for COM under this ProgId and Guid. Inheriting StandardOleMarshalObject makes calls
''' from other COM apartments marshal onto the thread that created the object instead of running
''' free-threaded.
''' </summary>
<ProgId("ESClient10.xlOperator")> _
<Guid("b7b776c8-856b-4584-acf6-f167bdefdd3e")>
Public Class ESClient10Operator
    Inherits StandardOleMarshalObject
    Implements IESClient10Operator

    Public ReadOnly Property IsEqualOrGreaterExcel2007 As Boolean Implements IESClient10Operator.IsEqualOrGreaterExcel2007
        Get
            Return ExcelHost.Excel2007OrLater
        End Get
    End Property

    ''' <summary>
    ''' Returns ExcelHost.FullCalcOnStart as the IsWps answer, with no other check.
    ''' </summary>
    Public ReadOnly Property IsWps As Boolean Implements IESClient10Operator.IsWps
        Get
            Return ExcelHost.FullCalcOnStart
        End Get
    End Property

    Public Sub ShellDoc(path As String) Implements IESClient10Operator.ShellDoc
        [Operator].shellDoc(path)
    End Sub

    Public Function CheckBookOpen() As Boolean Implements IESClient10Operator.CheckBookOpen
        Return XlMain.CheckBookOpen()
    End Function

    Public Sub UpdateGlobalVariable() Implements IESClient10Operator.UpdateGlobalVariable
        XlMain.UpdateGlobalVariable()
    End Sub

    Public Sub refreshExcelPageSetup(Orientation As String, Margin As String, BlackAndWhite As String, PaperSize As String) Implements IESClient10Operator.refreshExcelPageSetup
        [Operator].refreshExcelPageSetup(Orientation, Margin, BlackAndWhite, PaperSize)
    End Sub

    Public Function logout() As Boolean Implements IESClient10Operator.logout
        Return [Operator].logout()
    End Function

    ''' <summary>
    ''' Template and case commands are handed to XlMain.Invoke instead of being run directly.
    ''' TmpNew, OpenTmp, NewCase, CopyNewCase, DealWi and OpenWi all pass False as the last Invoke
    ''' argument.
    ''' </summary>
    Public Sub TmpNew(Optional classId As Integer = 0) Implements IESClient10Operator.TmpNew
        XlMain.Invoke(Sub()
                          XlMain.TmpNew(classId)
                      End Sub, Nothing, False)
    End Sub

    Public Sub OpenTmp(Optional rtId As String = "", Optional rtName As String = "") Implements IESClient10Operator.OpenTmp
        XlMain.Invoke(Sub()
                          XlMain.OpenTmp(rtId, rtName)
                      End Sub, Nothing, False)
    End Sub

    Public Sub NewCase(rtId As String, rtName As String, isNextOne As Boolean, keyOfLastbook As String, isCaxForm As Boolean, needRestoreWorkBench As Boolean, rcId As String, caller As Object, bannerId As Integer, Optional recent As Boolean = True) Implements IESClient10Operator.NewCase
        XlMain.Invoke(Sub()
                          XlMain.NewCase(rtId, rtName, isNextOne, keyOfLastbook, isCaxForm, needRestoreWorkBench, rcId, caller, bannerId, recent, Nothing)
                      End Sub, Nothing, False)
    End Sub

    Public Function InEditMode() As Boolean Implements IESClient10Operator.InEditMode
        Return [Operator].InEditMode()
    End Function

    ''' <summary>
    ''' Only rcId, isReadonly, wiId, isCaxForm, caller, noCheckAuth, bannerId, canUpd, canRedo and
    ''' showWi come from the caller. Every other XlMain.OpenCase argument is a fixed literal here,
    ''' and noCheckAuth defaults to True.
    ''' </summary>
    Public Sub OpenCase(rcId As String, isReadonly As Boolean, isCaxForm As Boolean, caller As Object, bannerId As Integer,
                        Optional canUpd As Boolean = False, Optional canRedo As Boolean = False, Optional wiId As String = "",
                        Optional showWi As Boolean = True, Optional [async] As Object = Nothing, Optional noCheckAuth As Boolean = True) Implements IESClient10Operator.OpenCase

        XlMain.Invoke(Sub()
                          XlMain.OpenCase(rcId, isReadonly, wiId, "", isCaxForm, True, caller, noCheckAuth, False, bannerId, False, "", True, canUpd, canRedo, showWi, False, False)
                          ' async is declared As Object and called late bound, so any object with
                          ' a Completed method works. It is signalled only after XlMain.OpenCase
                          ' returns without throwing.
                          If [async] IsNot Nothing Then
                              [async].Completed()
                          End If
                      End Sub, Nothing, [async] IsNot Nothing AndAlso Not isCaxForm)
    End Sub

    ''' <summary>
    ''' CaseCopyNew runs after OpenCase inside the same Invoke call, so it acts once the source case
    ''' has been opened read-only. bannerId defaults to -1.
    ''' </summary>
    Public Sub CopyNewCase(rcId As String, Optional wiId As String = "", Optional bannerId As Integer = -1) Implements IESClient10Operator.CopyNewCase
        XlMain.Invoke(Sub()
                          XlMain.OpenCase(rcId, True, wiId, "", False, False, Nothing, True, False, bannerId, False, "", True, False, False, False, False, False)
                          XlMain.CaseCopyNew(True)
                      End Sub, Nothing, False)
    End Sub

    Public Sub DealWi(rcId As String, wiId As String, bannerId As Integer) Implements IESClient10Operator.DealWi
        XlMain.Invoke(Sub()
                          XlMain.DealWi(rcId, wiId, bannerId)
                      End Sub, Nothing, False)
    End Sub

    Public Sub OpenWi(rcId As String, wiId As String, Optional redo As Boolean = False) Implements IESClient10Operator.OpenWi
        XlMain.Invoke(Sub()
                          XlMain.OpenWi(rcId, wiId, redo)
                      End Sub, Nothing, False)
    End Sub

    ''' <summary>
    ''' The result travels through the captured local succeed into async.Result, and into
    ''' saveSucceed, which holds it when the call is not deferred (no async given).
    ''' </summary>
    Public Sub ResaveCase(rcId As String, ByRef saveSucceed As Boolean, Optional [async] As Object = Nothing) Implements IESClient10Operator.ResaveCase
        ' succeed is captured by the lambda. If Invoke has run the lambda before it returns,
        ' saveSucceed receives the result; otherwise it receives False, the Boolean default.
        Dim succeed As Boolean
        XlMain.Invoke(Sub()
                          XlMain.ResaveCase(rcId, succeed)
                          If [async] IsNot Nothing Then
                              [async].Result = succeed
                              [async].Completed()
                          End If
                      End Sub, Nothing, [async] IsNot Nothing)
        saveSucceed = succeed
    End Sub

    Public Sub ExportExl(fileName As String, shNames As List(Of String), data As Object) Implements IESClient10Operator.ExportExl
        XlMain.ExportExl(fileName, shNames, data)
    End Sub

    Public Sub ExportExl2(fileName As String, shName As String, iSheet As Integer, data As Object, iStartRowIndex As Integer) Implements IESClient10Operator.ExportExl2
        XlMain.ExportExl2(fileName, shName, iSheet, data, iStartRowIndex)
    End Sub

    Public Sub PrintBook(Optional filename As String = "") Implements IESClient10Operator.PrintBook
        [Operator].PrintBook2(filename)
    End Sub

    Public Sub ImportData(fileName As String, rcIds As String, ByRef shNames As List(Of String), ByRef data As Object) Implements IESClient10Operator.ImportData
        XlMain.ImportData(fileName, rcIds, shNames, data)
    End Sub

    ''' <summary>
    ''' cursor defaults to 1 and fetchSize to 0, both passed through unchanged. toTheEnd comes back
    ''' ByRef from XlMain.ReadXlsData.
    ''' </summary>
    Public Function readXlsData(fileName As String, Optional cursor As Integer = 1, Optional fetchSize As Integer = 0, Optional ByRef toTheEnd As Boolean = False) As Object Implements IESClient10Operator.readXlsData
        Return XlMain.ReadXlsData(fileName, cursor, fetchSize, toTheEnd)
    End Function

    ''' <summary>
    ''' fileType defaults to Nothing, which for an enum is its zero value. The sixth argument to
    ''' XlMain.SaveAsRep is always False from this entry point.
    ''' </summary>
    Public Sub SaveAsRep(rcId As String, nameType As String, num As Integer, ByRef caseName As String, Optional ByVal fileType As CESEnum_ExportFileType = Nothing, Optional waterMarkXml As String = "") Implements IESClient10Operator.SaveAsRep
        XlMain.SaveAsRep(rcId, nameType, num, caseName, fileType, False, waterMarkXml)
    End Sub

    Public Function CaseSaveAs(filePath As String, rtId As String, rtName As String, ByRef nextWfts As String) As String Implements IESClient10Operator.CaseSaveAs
        Return XlMain.CaseSaveAs(filePath, rtId, rtName, nextWfts)
    End Function

    Public Function SaveCase(beforeClose As Boolean, noForm As Boolean, askfillNext As Boolean, tempSave As Boolean, ByRef errMsg As String, Optional resave As Boolean = False) As Boolean Implements IESClient10Operator.SaveCase
        Return XlMain.SaveCase(beforeClose, noForm, askfillNext, tempSave, errMsg, resave)
    End Function

    Public Sub PrintRep(rcId As String, sheetName As String, useCustom As Boolean, printerName As String) Implements IESClient10Operator.PrintRep
        XlMain.PrintRep(rcId, sheetName, useCustom, printerName)
    End Sub

    Public Function HasShowDialog() As Boolean Implements IESClient10Operator.HasShowDialog
        Return XlMain.HasShowDialog
    End Function

    Public Function EsBookCount() As Integer Implements IESClient10Operator.EsBookCount
        Return XlMain.EsBookCount
    End Function

    Public Sub SheetFollowHyperlink(sheetId As Integer, r1 As Integer, c1 As Integer, Optional closeAfterOpenLink As Boolean = False) Implements IESClient10Operator.SheetFollowHyperlink
        XlMain.SheetFollowHyperlink(sheetId, r1, c1, closeAfterOpenLink)
    End Sub

    Public Sub FillDataByCmdLogin(datasNode As String) Implements IESClient10Operator.FillDataByCmdLogin
        XlMain.FillDataByCmdLogin(datasNode)
    End Sub

    ''' <summary>
    ''' Only address goes to XlMain.OpenCellSelector. activeBookName is read afterwards from the
    ''' Excel application's active workbook, so it names whichever book is active once the selector
    ''' returns.
    ''' </summary>
    Public Sub OpenCellSelector(ByRef address As String, ByRef activeBookName As String) Implements IESClient10Operator.OpenCellSelector
        XlMain.OpenCellSelector(address)
        activeBookName = DirectCast(ExcelHost.ExcelApplication, Microsoft.Office.Interop.Excel._Application).ActiveWorkbook.FullName
    End Sub

    Public Sub SetActivateBookByRtId(rtId As String) Implements IESClient10Operator.SetActivateBookByRtId
        XlMain.SetActivateBookByRtId(rtId)
    End Sub

    Public Function GetTmpFldNameByRng(bookName As String, sheetName As String, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As String Implements IESClient10Operator.GetTmpFldNameByRng
        Return XlMain.GetTmpFldNameByRng(bookName, sheetName, r1, c1, r2, c2)
    End Function

    ''' <summary>
    ''' When XlMain is Nothing, the Boolean False is implicitly converted to the string "False".
    ''' Otherwise XlMain.TmpIsOpen's result is returned.
    ''' </summary>
    Public Function TmpIsOpen(rtId As String) As String Implements IESClient10Operator.TmpIsOpen
        If XlMain Is Nothing Then
            Return False
        End If
        Return XlMain.TmpIsOpen(rtId)
    End Function

    Public Sub AddInitData(rtId As String, destFieldName As String, srcField As Object, Optional isValue As Boolean = True) Implements IESClient10Operator.AddInitData
        XlMain.AddInitData(rtId, destFieldName, srcField, isValue)
    End Sub

End Class
