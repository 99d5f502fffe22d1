' Converts money amounts into Chinese capital-numeral text and into upper-case English words,
' takes one pinyin initial per character of a string, and Base64-encodes text as UTF-8. Every
' member is Shared and keeps no state between calls, so they can be called in any order. The
' Chinese converter fills a table of digits by place value, then walks it from the highest place
' down, inserting 零 and the section units. The English converter splits the integer part into five
' three-digit groups and names each group through a 1–99 word table. The pinyin routine tries a
' fixed override table before asking the PinYinConverter library.
Imports Microsoft.International.Converters.PinYinConverter

''' <summary>
''' Shared text helpers for amounts in Chinese capitals and English words, pinyin initials and
''' Base64. Errors are shown through ExcelHost.ShowExclamation.
''' </summary>
Friend Class TextConversionHelper

#Region "金额转大写"
    ''2017-7-20
    '将一个数字转换为中文大写金额格式
    Friend Shared Function ToChineseCapitalAmount(ByVal amount As Decimal) As String
        ' Row 0 holds each digit character, row 1 its Chinese capital and row 2 its place unit.
        ' Columns are indexed by position counted from the right, so column 0 is the 元 place.
        Dim digitTable(3, 20) As String
        Dim cnDigits(10) As String
        ' Place units for positions 0 to 12. Positions 0, 4 and 8 (元, 万, 亿) are section units that
        ' the second pass writes even when their digit is zero.
        Dim cnUnits(12) As String
        Dim isNegative As Boolean
        Dim hasZero As Boolean
        Dim digitChar As String
        Dim errorResult As String
        Dim textLength As Integer
        Dim digitValue As Integer
        Dim idx As Integer
        Dim integerPart As Long
        Dim centValue As Integer
        Dim centDigit As Integer
        Dim lastIndex As Integer
        Dim unitIndex As Integer
        cnDigits(0) = "零"
        cnDigits(1) = "壹"
        cnDigits(2) = "贰"
        cnDigits(3) = "叁"
        cnDigits(4) = "肆"
        cnDigits(5) = "伍"
        cnDigits(6) = "陆"
        cnDigits(7) = "柒"
        cnDigits(8) = "捌"
        cnDigits(9) = "玖"

        cnUnits(0) = "元"
        cnUnits(1) = "拾"
        cnUnits(2) = "佰"
        cnUnits(3) = "仟"
        cnUnits(4) = "万"
        cnUnits(5) = "拾"
        cnUnits(6) = "佰"
        cnUnits(7) = "仟"
        cnUnits(8) = "亿"
        cnUnits(9) = "拾"
        cnUnits(10) = "佰"
        cnUnits(11) = "仟"
        cnUnits(12) = "万"

        Dim sZheng As String = ""
        Dim sXiao As String = ""

        On Error GoTo L0
        ' An exact zero gets a fixed full form. An amount that only rounds to zero, such as 0.004,
        ' falls through and returns an empty string, because neither part produces text.
        If amount = 0 Then
            ToChineseCapitalAmount = cnDigits(0) & cnUnits(0) & cnDigits(0) & "角" & cnDigits(0) & "分"
            Exit Function
        End If
        isNegative = amount < 0
        ' Rounding before taking the absolute value keeps centValue an exact whole number from 0
        ' to 99. For example, -1234.567 becomes 1234.57, with integerPart 1234 and centValue 57.
        ' Decimal.Round rounds halves to even, so 0.125 becomes 0.12.
        amount = Math.Abs(Decimal.Round(amount, 2))
        integerPart = Int(amount)
        centValue = (amount - integerPart) * 100
        '处理整数部分
        If integerPart <> 0 Then
            sZheng = CStr(integerPart)
            textLength = Len(sZheng) '最大长度
            ' cnUnits only reaches position 12, so integer parts longer than 13 digits are refused
            ' with a message and an empty result. Values too large for Long already fail at the
            ' integerPart assignment and land in L0.
            If textLength > 13 Then
                Call ExcelHost.ShowExclamation(ResourceExternal.LoadResString("R24541") & vbNewLine & vbTab & "±922,337,203,685,477", "ESClient10 AddIn")
                ToChineseCapitalAmount = ""
                Exit Function
            End If
            unitIndex = -1
            ' The first pass reads right to left so that the column index equals the place value.
            ' For example, 1005 fills columns 0 to 3 with 5, 0, 0, 1 and the units 元, 拾, 佰, 仟.
            For idx = textLength To 1 Step -1
                digitChar = Mid(sZheng, idx, 1)
                If digitChar <> "." Then
                    unitIndex = unitIndex + 1
                    digitTable(0, unitIndex) = digitChar
                    digitTable(1, unitIndex) = cnDigits(CInt(digitChar))
                    digitTable(2, unitIndex) = cnUnits(unitIndex)
                End If
            Next
            lastIndex = unitIndex
            sZheng = ""
            unitIndex = -1
            ' The second pass emits from the highest place down. unitIndex remembers the place of
            ' the last digit or section unit written. A run of zeros only sets hasZero, and a
            ' single 零 goes before the next nonzero digit, so 1005 gives 壹仟零伍元.
            For idx = lastIndex To 0 Step -1
                digitValue = CInt(digitTable(0, idx))
                If digitValue = 0 Then
                    hasZero = True
                    ' A zero on 元, 万 or 亿 still needs its section unit, unless the previous output
                    ' was already a section unit. For 100000, position 4 writes 万, and the zero at
                    ' position 0 adds nothing here.
                    If unitIndex <> 0 And unitIndex <> 4 And unitIndex <> 8 Then
                        If idx = 0 Or idx = 4 Or idx = 8 Then
                            sZheng = sZheng & cnUnits(idx)
                            unitIndex = idx
                        End If
                    End If
                Else
                    If hasZero Then
                        sZheng = sZheng & cnDigits(0) & digitTable(1, idx) & digitTable(2, idx)
                        hasZero = False
                    Else
                        sZheng = sZheng & digitTable(1, idx) & digitTable(2, idx)
                    End If
                    unitIndex = idx
                End If
            Next
            ' Trailing zeros leave 元 unwritten unless position 0 itself was written as a section
            ' unit. 100000 ends with unitIndex 4, so 元 is appended, giving 壹拾万元. 10 already wrote
            ' 元 at position 0 and skips this.
            If hasZero And unitIndex <> 0 Then sZheng = sZheng & cnUnits(0)
        End If
        ' The cents split into jiao (tens digit) and fen (units digit). 0.50 gives 伍角整, 12.05
        ' gives 壹拾贰元零伍分 because 零 bridges the empty jiao after a yuan part, and 0.05 alone gives
        ' 伍分. A whole amount gets 整.
        digitValue = centValue
        If digitValue = 0 Then
            If sZheng <> "" Then sXiao = "整"
        Else
            sXiao = ""
            centDigit = (digitValue) Mod 10
            digitValue = ((digitValue - centDigit) / 10)
            If centDigit = 0 Then
                sXiao = "整"
            Else
                sXiao = cnDigits(centDigit) & "分"
            End If
            If digitValue = 0 Then
                If sZheng <> "" Then
                    sXiao = "零" & sXiao
                End If
            Else
                sXiao = cnDigits(digitValue) & "角" & sXiao
            End If
        End If
        If sZheng = "" Then
            sZheng = sXiao
        Else
            sZheng = sZheng & sXiao
        End If
        ' 负 is added only when there is text, so a negative amount that rounds to zero still
        ' returns empty.
        If (isNegative) And (sZheng <> "") Then sZheng = "负" & sZheng
        ToChineseCapitalAmount = sZheng
        Exit Function

' Any runtime error, such as a Long overflow, shows the resource message followed by the error
' text and returns an empty string.
L0:
        errorResult = ""
        Call ExcelHost.ShowExclamation(ResourceExternal.LoadResString("R24544") & Err.Description, "ESClient10 AddIn")
        ToChineseCapitalAmount = errorResult
    End Function

    ''2021-3-29
    '英文系统的 金额转英文大写（English uppercase characters）
    Friend Shared Function ToEnglishCurrencyWords(ByVal iNum As Decimal) As String
        ' ArrSection holds the five zero-padded three-digit groups, trillions first. ArrSectionCn
        ' holds the words for each group and stays Nothing when the group is zero.
        Dim ArrSection() As String
        Dim ArrSectionCn() As String
        Dim isNegative As Boolean
        Dim I As Integer
        Dim strWork As String = ""
        Dim strDecimals As String = ""  '小数部分
        Dim strResult As String

        ArrSection = New String(4) {}
        ArrSectionCn = New String(4) {}
        strResult = ""

        On Error GoTo L0
        ' Amounts above this bound raise an error whose description is the resource text and the
        ' bound. L0 shows it, and the function then returns Nothing.
        If iNum > 922337203685477.0 Then
            Err.Raise(-2147220915, MsgBoxStyle.Exclamation, ResourceExternal.LoadResString("R24541") & vbNewLine & vbTab & "±922,337,203,685,477")
        End If
        isNegative = iNum < 0  '判断是否为负数
        iNum = Math.Abs(Decimal.Round(iNum, 2))
        ' InvariantCulture guarantees the '.' searched for below. Decimal keeps its scale, so 1.5
        ' yields "1.5", 1.50 yields "1.50" and 1 has no point at all. strDecimals therefore holds
        ' zero, one or two digits.
        Dim strNum As String = iNum.ToString(System.Globalization.CultureInfo.InvariantCulture)
        If InStr(strNum, ".", CompareMethod.Binary) = 0 Then
            strWork = strNum
        Else
            strWork = Left(strNum, InStr(strNum, ".", CompareMethod.Binary) - 1)
            strDecimals = Mid(strNum, InStr(strNum, ".", CompareMethod.Binary) + 1)
        End If

        For I = 0 To 4
            ' Left-padding to 15 characters lines the digits up into trillion, billion, million,
            ' thousand and unit groups. For example, 1234567 becomes 000 000 001 234 567.
            ArrSection(I) = Mid(StrDup(15 - strWork.Length, "0") + strWork, I * 3 + 1, 3)
        Next

        ' Each group reads '<digit> hundred', then ' and ' plus its last two digits, so 234 reads
        ' 'two hundred and thirty four'. The Mid strings reach ToEnglishNumberWord through
        ' implicit conversion to Integer.
        For I = 0 To 4
            If CInt(Mid(ArrSection(I), 1, 1)) <> 0 Then ArrSectionCn(I) = ToEnglishNumberWord(Mid(ArrSection(I), 1, 1)) & " hundred"

            If CInt(Mid(ArrSection(I), 2, 2)) <> 0 Then
                If ArrSectionCn(I) <> "" Then
                    ArrSectionCn(I) = ArrSectionCn(I) & " and " & ToEnglishNumberWord(Mid(ArrSection(I), 2, 2))
                Else
                    ArrSectionCn(I) = ToEnglishNumberWord(Mid(ArrSection(I), 2, 2))
                End If
            End If

        Next

        ' Zero groups are skipped. Every later group is prefixed with a space, which Trim removes
        ' when earlier groups were empty. 1234567 reads 'one million two hundred and thirty four
        ' thousand five hundred and sixty seven'.
        If CInt(ArrSection(0)) <> 0 Then strResult = ArrSectionCn(0) & " trillion"
        If CInt(ArrSection(1)) <> 0 Then strResult = strResult & " " & ArrSectionCn(1) & " billion"
        If CInt(ArrSection(2)) <> 0 Then strResult = strResult & " " & ArrSectionCn(2) & " million"
        If CInt(ArrSection(3)) <> 0 Then strResult = strResult & " " & ArrSectionCn(3) & " thousand"
        If CInt(ArrSection(4)) <> 0 Then strResult = strResult & " " & ArrSectionCn(4)

        ' A fraction of "00" is skipped by the CInt test. A one-digit fraction is padded so that
        ' 0.5 reads fifty cents, not five. After an integer part the cents follow ' and cents';
        ' alone they read 'fifty cents'.
        If Not String.IsNullOrEmpty(strDecimals) AndAlso CInt(strDecimals) <> 0 Then
            If strDecimals.Length = 1 Then strDecimals &= "0"
            If strDecimals.Length = 2 Then
                If strResult <> "" Then
                    strResult &= " and cents " & ToEnglishNumberWord(CInt(strDecimals))
                Else
                    strResult = ToEnglishNumberWord(CInt(strDecimals)) & " cents"
                End If
            Else  '小数点后面大于2位数
                If strResult <> "" Then
                    strResult &= " and cents"
                Else
                    strResult = "zero cents"
                End If

                For I = 1 To strDecimals.Length
                    strResult &= " " & ToEnglishNumberWord(CInt(Mid(strDecimals, I, 1)))
                Next

            End If

        End If

        strResult = Trim(strResult)

        ' Zero input gives an empty string. Otherwise the sign word and 'only' are added and the
        ' phrase is upper-cased, so 1.5 gives 'ONE AND CENTS FIFTY ONLY'.
        If strResult <> "" Then
            If isNegative Then strResult = "negative" & " " & strResult
            ToEnglishCurrencyWords = UCase(strResult & " " & "only")
        Else
            ToEnglishCurrencyWords = ""
        End If
        Exit Function

L0:
        ' Only the error text is shown, and the result is never assigned, so the caller receives
        ' Nothing.
        Call ExcelHost.ShowExclamation(Err.Description, "ESF_mnyToUSCap")
    End Function

    ''2021-3-29
    '将1到99的整数转换为英文单词
    Private Shared Function ToEnglishNumberWord(ByVal Number As Integer) As String

        Dim strOnes As String = ""
        ' Ones(0) is filled but not returned. Zero and any value outside 1 to 99 yield an empty
        ' string.
        Dim Ones(99) As String
        Ones(0) = "zero"
        Ones(1) = "one"
        Ones(2) = "two"
        Ones(3) = "three"
        Ones(4) = "four"
        Ones(5) = "five"
        Ones(6) = "six"
        Ones(7) = "seven"
        Ones(8) = "eight"
        Ones(9) = "nine"
        Ones(10) = "ten"
        Ones(11) = "eleven"
        Ones(12) = "twelve"
        Ones(13) = "thirteen"
        Ones(14) = "fourteen"
        Ones(15) = "fifteen"
        Ones(16) = "sixteen"
        Ones(17) = "seventeen"
        Ones(18) = "eighteen"
        Ones(19) = "nineteen"
        Ones(20) = "twenty"
        Ones(21) = "twenty one"
        Ones(22) = "twenty two"
        Ones(23) = "twenty three"
        Ones(24) = "twenty four"
        Ones(25) = "twenty five"
        Ones(26) = "twenty six"
        Ones(27) = "twenty seven"
        Ones(28) = "twenty eight"
        Ones(29) = "twenty nine"
        Ones(30) = "thirty"
        Ones(31) = "thirty one"
        Ones(32) = "thirty two"
        Ones(33) = "thirty three"
        Ones(34) = "thirty four"
        Ones(35) = "thirty five"
        Ones(36) = "thirty six"
        Ones(37) = "thirty seven"
        Ones(38) = "thirty eight"
        Ones(39) = "thirty nine"
        Ones(40) = "forty"
        Ones(41) = "forty one"
        Ones(42) = "forty two"
        Ones(43) = "forty three"
        Ones(44) = "forty four"
        Ones(45) = "forty five"
        Ones(46) = "forty six"
        Ones(47) = "forty seven"
        Ones(48) = "forty eight"
        Ones(49) = "forty nine"
        Ones(50) = "fifty"
        Ones(51) = "fifty one"
        Ones(52) = "fifty two"
        Ones(53) = "fifty three"
        Ones(54) = "fifty four"
        Ones(55) = "fifty five"
        Ones(56) = "fifty six"
        Ones(57) = "fifty seven"
        Ones(58) = "fifty eight"
        Ones(59) = "fifty nine"
        Ones(60) = "sixty"
        Ones(61) = "sixty one"
        Ones(62) = "sixty two"
        Ones(63) = "sixty three"
        Ones(64) = "sixty four"
        Ones(65) = "sixty five"
        Ones(66) = "sixty six"
        Ones(67) = "sixty seven"
        Ones(68) = "sixty eight"
        Ones(69) = "sixty nine"
        Ones(70) = "seventy"
        Ones(71) = "seventy one"
        Ones(72) = "seventy two"
        Ones(73) = "seventy three"
        Ones(74) = "seventy four"
        Ones(75) = "seventy five"
        Ones(76) = "seventy six"
        Ones(77) = "seventy seven"
        Ones(78) = "seventy eight"
        Ones(79) = "seventy nine"
        Ones(80) = "eighty"
        Ones(81) = "eighty one"
        Ones(82) = "eighty two"
        Ones(83) = "eighty three"
        Ones(84) = "eighty four"
        Ones(85) = "eighty five"
        Ones(86) = "eighty six"
        Ones(87) = "eighty seven"
        Ones(88) = "eighty eight"
        Ones(89) = "eighty nine"
        Ones(90) = "ninety"
        Ones(91) = "ninety one"
        Ones(92) = "ninety two"
        Ones(93) = "ninety three"
        Ones(94) = "ninety four"
        Ones(95) = "ninety five"
        Ones(96) = "ninety six"
        Ones(97) = "ninety seven"
        Ones(98) = "ninety eight"
        Ones(99) = "ninety nine"

        If (Number > 0 And Number < 100) Then strOnes = Ones(Number)
        Return strOnes

    End Function

#End Region

    ''' <summary>
    ''' Output has exactly one character per input character within the first LengthTotal
    ''' characters. Chinese characters become their initial and other characters pass through
    ''' unchanged. Empty, blank or Nothing text returns empty.
    ''' </summary>
    Friend Shared Function ToPinyinInitials(ByVal strText As String, Optional ByVal LengthTotal As Integer = 0) As String
        ''2017-9-7
        '获取字符串中汉字的拼音首字母
        If Trim(strText) = "" Then Return ""
        Dim objChineseChar As ChineseChar
        Dim intI As Integer
        Dim strChar As String = ""
        Dim strPinyin As String = ""
        Dim strText1 As String

        ' A missing, zero or negative LengthTotal means the whole string, and a larger one is
        ' clamped, so Mid never reads past the end.
        If LengthTotal <= 0 Then LengthTotal = Len(strText)
        If LengthTotal > Len(strText) Then LengthTotal = Len(strText)

        For intI = 1 To LengthTotal

            ' The Try wraps each character separately, so a character the library rejects keeps
            ' its original form without stopping the rest of the string.
            Try
                strChar = Mid(strText, intI, 1)
                ' The override table is checked first. The library is consulted only when the
                ' table returns empty.
                strText1 = GetFixedInitial(strChar)

                If strText1 = "" Then
                    objChineseChar = New ChineseChar(CChar(strChar))
                    ' Only the first reading listed by the library is used, and its first letter
                    ' becomes the initial. An empty reading falls back to the character itself.
                    strText1 = objChineseChar.Pinyins.Item(0).ToString
                    If Not String.IsNullOrEmpty(strText1) Then
                        strText1 = strText1.Substring(0, 1)
                    Else
                        strText1 = strChar
                    End If
                End If
            Catch ex As Exception
                strText1 = strChar
            End Try

            strPinyin = strPinyin & strText1
        Next

        Return strPinyin
    End Function

    ''' <summary>
    ''' An exact single-character match returns a fixed upper-case initial. Any other input returns
    ''' empty, which ToPinyinInitials treats as the signal to ask the library.
    ''' </summary>
    Private Shared Function GetFixedInitial(ByVal strT As String) As String
        '获取小典型误差（如:合川必须用H而不能用h）
        Dim strText As String = ""

        If strT = "合" Then
            strText = "H"
        ElseIf strT = "期" Then
            strText = "Q"
        ElseIf strT = "广" Then
            strText = "G"
        ElseIf strT = "无" Then
            strText = "W"
        ElseIf strT = "石" Then
            strText = "S"
        ElseIf strT = "其" Then
            strText = "Q"
        ElseIf strT = "区" Then
            strText = "Q"
        ElseIf strT = "单" Then
            strText = "D"
        ElseIf strT = "家" Then
            strText = "J"
        ElseIf strT = "红" Then
            strText = "H"
        ElseIf strT = "邢" Then
            strText = "X"
        ElseIf strT = "强" Then
            strText = "Q"
        ElseIf strT = "厂" Then
            strText = "C"
        ElseIf strT = "招" Then
            strText = "Z"
        ElseIf strT = "贾" Then
            strText = "J"
        ElseIf strT = "许" Then
            strText = "X"
        ElseIf strT = "奇" Then
            strText = "Q"
        ElseIf strT = "系" Then
            strText = "X"
        ElseIf strT = "齐" Then
            strText = "Q"
        ElseIf strT = "种" Then
            strText = "Z"
        ElseIf strT = "耙" Then
            strText = "P"
        ElseIf strT = "万" Then
            strText = "W"
        ElseIf strT = "殖" Then
            strText = "Z"
        ElseIf strT = "选" Then
            strText = "X"
        ElseIf strT = "骑" Then
            strText = "Q"
        ElseIf strT = "适" Then
            strText = "S"
        ElseIf strT = "弄" Then
            strText = "N"
        ElseIf strT = "鸟" Then
            strText = "N"
        ElseIf strT = "炔" Then
            strText = "Q"
        ElseIf strT = "蜗" Then
            strText = "W"
        ElseIf strT = "虾" Then
            strText = "X"
        End If

        Return strText
    End Function

#Region "Base64"
    ''' <summary>
    ''' Blank, empty or Nothing input returns empty. Other text is encoded untrimmed, so leading and
    ''' trailing spaces are kept; for example, 'Hi' becomes 'SGk='.
    ''' </summary>
    Friend Shared Function ToBase64(ByVal strText As String) As String
        '2019-4-26
        'Base64 编码
        If Trim(strText) = "" Then Return ""
        Dim strReturn As String
        Try
            strReturn = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(strText))
        Catch ex As Exception
            ' After the message, the unassigned strReturn is returned, so the caller receives
            ' Nothing.
            Call ExcelHost.ShowExclamation(ex.Message, "ESF_Base64")
        End Try

        Return strReturn
    End Function

#End Region
End Class
