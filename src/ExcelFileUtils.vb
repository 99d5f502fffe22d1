' Provides helpers for Excel-related file work: choosing a file extension from a format value,
' replacing characters that are not allowed in file names, and converting between Excel day
' serials and "yyyy-MM-dd h:m:s" text. It also performs small input checks and opens files.
' FormatExcelTime and ToExcelSerial count from the same base date and apply the same one-day shift
' for serials above 59. OpenFileWithShell first tries to start a spreadsheet program directly for
' .xls and .xlsx files, and falls back to ShellExecute only when that attempt returns False.
Imports System.IO

Friend Module ExcelFileUtils
    Private Const SW_SHOWDEFAULT As Integer = 10
    Private Const SE_ERR_NOASSOC As Integer = 31
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As IntPtr, ByVal lpsOperation As String, ByVal lpsFile As String, ByVal lpsParameters As String, ByVal lpsDirectory As String, ByVal nShowCmd As Integer) As Integer


    '返回Excel文件格式名称
    Public Function GetFileExtension(ByVal hwnd As CESEnum_fileFormat) As String

        Select Case hwnd
            Case CESEnum_fileFormat.Xlsx
                GetFileExtension = "xlsx"
            Case CESEnum_fileFormat.Xlsm
                GetFileExtension = "xlsm"
            Case CESEnum_fileFormat.Xlsb
                GetFileExtension = "xlsb"
            Case Else
                ' Any format other than the three listed, including unlisted values, yields "xls".
                GetFileExtension = "xls"
        End Select

    End Function

    '替换新建期间、表栏中含有的非法字符，这些非法字符不能作为文件夹目录，会引起相关错误
    '返回：符合命名规则准则的字符串
    Public Function SanitizeFileName(ByVal p As String) As String
        Dim p_str1 As String

        p_str1 = p
        ' Each of the nine characters below is replaced by an underscore, so "2013/03:Q1" becomes
        ' "2013_03_Q1", and all other characters pass through.
        p_str1 = Replace(p_str1, "/", "_") '除号格式
        p_str1 = Replace(p_str1, "\", "_") '反除号格式
        p_str1 = Replace(p_str1, ":", "_") '冒号格式
        p_str1 = Replace(p_str1, "*", "_") '星号格式
        p_str1 = Replace(p_str1, "?", "_") '问号格式
        p_str1 = Replace(p_str1, "<", "_") '小于号格式
        p_str1 = Replace(p_str1, ">", "_") '大于号格式
        p_str1 = Replace(p_str1, "|", "_") '竖线格式
        p_str1 = Replace(p_str1, """", "_") '双引号格式

        SanitizeFileName = p_str1

    End Function

    Public Function FormatExcelTime(ByVal vDay As Object, Optional ByVal vUseBarStockDbl As Integer = 0, Optional ByVal vTimeFmt As CESEnum_TimeFmt = CESEnum_TimeFmt.DateOrTime) As String
        Dim p_datMainDate As Date
        Dim p_strMainDate As String
        Dim p_dblDays As Double
        Dim p_dblTime As Double
        Dim p_lngHours As Integer
        Dim p_lngMinutes As Integer
        Dim p_lngSeconds As Integer

        Const MsPerSecond As Integer = 1000
        Const MsPerMinute As Integer = 60 * MsPerSecond
        Const MsPerHour As Integer = 60 * MsPerMinute
        Const MsPerDay As Integer = 24 * MsPerHour

        ' Non-numeric input and negative input both give an empty string.
        If Not IsNumeric(vDay) Then
            FormatExcelTime = ""
            Exit Function
        End If
        If vDay < 0 Then
            FormatExcelTime = ""
            Exit Function
        End If

        p_dblDays = Int(vDay)
        p_dblTime = CDbl(vDay) - p_dblDays
        ' A serial of 0 is shifted to -1, so it lands two days before the base date.
        If p_dblDays = 0 Then p_dblDays = -1 '从0日期转换过来时，判定为从1899-12-30转换的

        ' Serials above 59 lose one day, matching the day ToExcelSerial adds back. For example,
        ' 61.5 becomes day 60, which is the base date plus 59 days, and the 0.5 fraction later
        ' gives 12 hours, so the result is that date followed by "12:0:0".
        If p_dblDays > 59 Then p_dblDays = p_dblDays - 1 '跳过闰年的"2月29日",算天数时要把这一日加上.

        p_datMainDate = DateAdd("d", p_dblDays - 1, New Date(599266080000000000)) '按1900-01-01开始算相差的天数

        If vUseBarStockDbl = 1 Then
            p_strMainDate = Format(Year(p_datMainDate) & "-" & Month(p_datMainDate) & "-" & Day(p_datMainDate), "yyyy-MM-dd")
        Else
            p_strMainDate = Format(p_datMainDate, "yyyy-MM-dd")
        End If

        ' The integer division first rounds the millisecond count. A fraction close enough to 1
        ' rounds to 86400000 ms, which gives 24 hours and is handled below.
        p_lngHours = p_dblTime * MsPerDay \ MsPerHour '小时
        p_lngMinutes = (p_dblTime * MsPerDay - p_lngHours * MsPerHour) \ MsPerMinute '分钟
        p_lngSeconds = (p_dblTime * MsPerDay - p_lngHours * MsPerHour - p_lngMinutes * MsPerMinute) \ MsPerSecond '秒
        ' A result of 24 hours is turned into hour 0 on the following day.
        If p_lngHours = 24 Then
            p_lngHours = 0
            p_strMainDate = Format(CDate(p_strMainDate).AddDays(1), "yyyy-MM-dd")
        End If

        Dim p_strTime As String
        ' The parts are not zero-padded, as in "9:5:0".
        p_strTime = p_lngHours & ":" & p_lngMinutes & ":" & p_lngSeconds

        ' PureDate zeroes the time, and PureTime replaces the date with 1899-12-30.
        If vTimeFmt = CESEnum_TimeFmt.PureDate Then p_strTime = "0:0:0"
        If vTimeFmt = CESEnum_TimeFmt.PureTime Then p_strMainDate = "1899-12-30"

        FormatExcelTime = p_strMainDate & " " & p_strTime
    End Function
    Public Function IsWholeNumber(ByVal p As Object) As Boolean
        '判断是否是整数
        Try
            If Not IsNumeric(p) Then
                IsWholeNumber = False
                Exit Function
            End If

            ' CLng rounds, so 2.5 is compared with 2 and gives False. Values too large for Long
            ' throw an exception, which is caught and gives False.
            IsWholeNumber = CDbl(p) = CLng(p)
        Catch ex As Exception
            IsWholeNumber = False
        End Try


    End Function
    Public Function IsDateValue(ByVal obj As Object) As Boolean
        Try
            IsDateValue = IsDate(obj)
        Catch ex As Exception
            IsDateValue = False
        End Try
    End Function
    Public Function IsDigitOrBackspace(ByVal p As Char) As Boolean
        ' Only '0' to '9' (the characters between '/' and ':') and backspace, ChrW(8), return
        ' True.
        If p >= ":"c OrElse p <= "/"c Then
            If p <> ChrW(8) Then
                IsDigitOrBackspace = False
                Exit Function
            End If
        End If
        IsDigitOrBackspace = True
    End Function

    Public Function ToExcelSerial(ByVal strDate As String) As Double

        Const MsPerSecond As Integer = 1000
        Const MsPerMinute As Integer = 60 * MsPerSecond
        Const MsPerHour As Integer = 60 * MsPerMinute
        Const MsPerDay As Integer = 24 * MsPerHour

        Dim p_Date As DateTime
        Dim p_dblDays_Original As Double
        Dim p_dblTime_Original As Double
        Dim p_dblReturn As Double
        Dim p_lngHours As Integer
        Dim p_lngMinutes As Integer
        Dim p_lngSeconds As Integer

        ' Text that is not a date returns 0.
        If Not IsDateValue(strDate) Then Exit Function

        p_Date = CDate(strDate)
        ' The day count is one-based from the base date, results below 0 are clamped to 0, and
        ' counts above 59 gain a day. For example, the base date plus 59 days at 12:00 gives 60,
        ' then 61, and adding 0.5 for the time gives 61.5.
        p_dblDays_Original = DateDiff("d", New Date(599266080000000000), p_Date) + 1

        If p_dblDays_Original < 0 Then p_dblDays_Original = 0
        If p_dblDays_Original > 59 Then p_dblDays_Original = p_dblDays_Original + 1 '跳过闰年的"2月29日",算天数时要把这一日加上.

        p_lngHours = Hour(p_Date)
        p_lngMinutes = Minute(p_Date)
        p_lngSeconds = Second(p_Date)

        ' The time fraction is rounded to ten decimals, and milliseconds are not read.
        p_dblTime_Original = CDbl(Format((p_lngHours * MsPerHour + p_lngMinutes * MsPerMinute + p_lngSeconds * MsPerSecond) / MsPerDay, "0.0000000000"))

        p_dblReturn = p_dblDays_Original + p_dblTime_Original

        ToExcelSerial = p_dblReturn

    End Function

    Public Function OpenFileWithShell(ByVal pstrFileName As String) As Boolean
        Dim lngReturn As Integer
        Dim strTemFileName As String
        Dim strCmd As String

        ' .xls and .xlsx files are started directly, while OpenExcelBase returns False for every
        ' other extension, sending those files on to ShellExecute.
        If OpenExcelBase(pstrFileName) Then Return True

        strTemFileName = pstrFileName
        lngReturn = ShellExecute(0, vbNullString, strTemFileName, vbNullString, vbNullString, SW_SHOWDEFAULT)

        If lngReturn = 2 AndAlso pstrFileName <> strTemFileName AndAlso File.Exists(pstrFileName) Then
            Process.Start(pstrFileName)
            Return True
        End If
        ' ShellExecute returns a value above 32 on success.
        If lngReturn > 32 Then Return True
        ' When no program is associated with the file type, the Windows Open With dialog is
        ' started through rundll32 and OpenAs_RunDLL.
        If lngReturn = SE_ERR_NOASSOC Then
            strCmd = "SHELL32 " + "OpenAs_RunDLL " + pstrFileName
            lngReturn = ShellExecute(0, "open", "rundll32.exe", strCmd, vbNullString, SW_SHOWDEFAULT)
            If lngReturn > 32 Then Return True
        End If
        Return False
    End Function

    Private Function OpenExcelBase(pstrFileName As String) As Boolean
        Dim p_sFileExtension As String

        Try
            p_sFileExtension = Path.GetExtension(pstrFileName)
            Select Case p_sFileExtension
                Case ".xls", ".xlsx"
                    ' When ExcelHost.FullCalcOnStart is set, "ET" is started and the thread then
                    ' sleeps for five seconds; otherwise "EXCEL" is started. The path is quoted so
                    ' that spaces survive as one argument.
                    If ExcelHost.FullCalcOnStart Then
                        Process.Start("ET", """" & pstrFileName & """")
                        System.Threading.Thread.Sleep(5000)
                    Else
                        Process.Start("EXCEL", """" & pstrFileName & """")
                    End If
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            ' An exception is reported in a message box, and the function still returns True, so
            ' the shell path is not tried.
            MsgBox("open the excel file[" & pstrFileName & "]occur exception:" & ex.Message)
        End Try

        Return True
    End Function
End Module
