''' <summary>
''' Printing cases, exchanging data with Excel files, and Word reports.
''' </summary>
Partial Public Class ESXlMain

#Region "打印"
    ''' <summary>
    ''' 打印当前案件: 检查打印权限和次数, 打印后记一次
    ''' </summary>
    Public Sub PrintReport(ByVal quiet As Boolean)
        ' Prints cases and guards every print with CanPrint, which needs an opened case within its
        ' print-count limit, then records the print with SavePrintTime so the limit keeps
        ' counting. Around PrintBook Excel events are turned off and turned back on in a Finally.
        ' PrintRep works on any case by id: CaseForJob opens it when needed, and it is closed
        ' again only if it was opened for this job. Excel's own print events use CheckPrintTimes
        ' before and AfterPrint after, and the data-exchange and Word-report members pass straight
        ' to the Operator and m_connectBase.
        Dim book As CaseBook = ActiveCase()
        ' With no active case nothing happens; CanPrint shows its own warning when it refuses.
        If book Is Nothing OrElse Not CanPrint(book) Then Exit Sub
        ' Events are turned back on only when EnableEvent(False) returned True, and the Finally
        ' does so even if PrintBook throws.
        Dim eventsOff As Boolean = [Operator].EnableEvent(False)
        Try
            [Operator].PrintBook("", "")
        Finally
            If eventsOff Then [Operator].EnableEvent(True)
        End Try
        ' The print is recorded only after PrintBook returns; an exception skips the record and
        ' reaches the caller, since nothing here catches it.
        book.SavePrintTime()
    End Sub

    Private Function CanPrint(ByVal book As CaseBook) As Boolean
        ' Two checks in order, each showing a warning and returning False: the case must be
        ' opened, then the print-count limit must hold.
        If Not book.IsCaseOpened Then
            [Operator].EchoMsg(ResourceExternal.LoadResString("R24549"), MessageBoxIcon.Exclamation)
            Return False
        End If
        If Not book.ValidatePrintTimes() Then
            [Operator].EchoMsg(ResourceExternal.LoadResString("R27731", "已经超过了打印次数的限制。"), MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' 打印案件rcId的工作表sheetName(空为全部)到打印机printerName; useCustom时由登录程序按模板的打印格式打印
    ''' </summary>
    Public Sub PrintRep(ByVal rcId As String, ByVal sheetName As String, ByVal useCustom As Boolean, ByVal printerName As String)
        Dim opened As Boolean
        ' CaseForJob reports through opened whether it opened the workbook for this job; only then
        ' does the Finally close it.
        Dim book As CaseBook = CaseForJob(rcId, opened)
        If book Is Nothing Then Exit Sub
        Try
            [Operator].setActivateWorkBook(book.GetFileName())
            If Not CanPrint(book) Then Exit Sub
            If useCustom Then
                Dim xml As String = "", tsXml As String = "", xl As String = "", shape As String = ""
                ' The print info's third item 1 prints the active sheet only: the sheet asked for.
                If sheetName <> "" Then [Operator].activeSheetName = sheetName
                ' An empty sheetName gives ",,0", so the whole case is prepared; the first two
                ' items stay empty.
                If Not book.PrepareCasePrint(",," & If(sheetName = "", "0", "1"), xml, tsXml, xl, shape) Then
                    ' CaseBook has said what stops the print unless it left its error.
                    If book.GetErrNumber() <> 0 Then Throw BookError(book)
                    Exit Sub
                End If
                m_connectBase.PrintCustom(rcId, xml, tsXml, shape, printerName)
            Else
                Dim eventsOff As Boolean = [Operator].EnableEvent(False)
                Try
                    [Operator].PrintBook(sheetName, printerName)
                Finally
                    If eventsOff Then [Operator].EnableEvent(True)
                End Try
            End If
            ' Reached after either print path; an exception skips it, goes to ShowError, and the
            ' Finally still closes a workbook opened here.
            book.SavePrintTime()
        Catch ex As Exception
            ShowError(ex, "PrintRep")
        Finally
            If opened Then CloseTrackedBook(book.GetFullPath())
        End Try
    End Sub

    ''' <summary>
    ''' Excel打印前: 当前案件是否还可以打印
    ''' </summary>
    Public Function CheckPrintTimes() As Boolean
        Dim book As CaseBook = ActiveCase()
        ' With no active case printing is allowed; otherwise the case's print-count check decides.
        Return book Is Nothing OrElse book.ValidatePrintTimes()
    End Function

    ''' <summary>
    ''' Excel打印后记一次打印
    ''' </summary>
    Public Sub AfterPrint()
        Dim book As CaseBook = ActiveCase()
        If book IsNot Nothing Then book.SavePrintTime()
    End Sub
#End Region

#Region "数据交换"
    Public Sub ExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As Object)
        [Operator].ExportExl(fileName, shNames, data)
    End Sub

    Public Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, ByVal startRow As Integer)
        [Operator].ExportExl2(fileName, shName, iSheet, data, startRow)
    End Sub

    Public Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)
        [Operator].ImportData(fileName, rcIds, shNames, data)
    End Sub

    Public Function ReadXlsData(ByVal fileName As String, ByVal cursor As Integer, ByVal fetchSize As Integer, ByRef toTheEnd As Boolean) As Object
        Return [Operator].readXlsData(fileName, cursor, fetchSize, toTheEnd)
    End Function
#End Region

#Region "Word报告"
    ''' <summary>
    ''' 按Word模板名称(keyType 2)或编号(3)新建Word报告, 由登录程序生成; 参数是此前AddWordParam给的
    ''' </summary>
    Public Function NewWordReport(ByVal rtKey As String, ByVal keyType As Integer) As Boolean
        Dim book As CaseBook = ActiveCase()
        ' The active case's key is passed, or "" when no case is active, and the result is
        ' converted with CBool.
        Return CBool(m_connectBase.NewWordReport(rtKey, keyType, If(book Is Nothing, "", book.CaseKey)))
    End Function

    Public Sub AddWordParam(ByVal paramName As String, ByVal value As Object)
        m_connectBase.AddWordParam(paramName, value)
    End Sub
#End Region
End Class
