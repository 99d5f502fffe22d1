''' <summary>
''' 将单元格地址定位转换为实际的定位
''' 
''' </summary>
''' <remarks></remarks>
Friend Class CellAddress
    ''' <summary>
    ''' Default row limit shared by every caller in the process. TryParseCell, TryParseR1C1Cell,
    ''' TryParseA1Cell and TryParseRcCell (through TryParseRcPart) accept rows only from 1 up to
    ''' this value.
    ''' </summary>
    Private Shared s_iMaxRow As Integer = 1048576
    ''' <summary>
    ''' The property is write-only, so callers can change the limit but cannot read it back. Because
    ''' the field is Shared, a new value applies to every later parse, not just to one caller.
    ''' </summary>
    Public Shared WriteOnly Property MaxRows() As Integer
        Set(ByVal Value As Integer)
            s_iMaxRow = Value
        End Set
    End Property

    ''' <summary>
    ''' 列最大限制
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared s_iMaxCol As Integer = 65535
    ''' <summary>
    ''' Replaces the shared column limit. R1C1 parsing and TryParseA1Cell reject columns above it.
    ''' When it is exactly 256, ColumnLettersToNumber also refuses letter strings longer than two
    ''' characters. TryParseCell itself only checks that the column is positive.
    ''' </summary>
    Public Shared WriteOnly Property MaxCols() As Integer
        Set(ByVal Value As Integer)
            s_iMaxCol = Value
        End Set
    End Property

    ''' <summary>
    ''' 单个单元格定位
    ''' </summary>
    ''' <param name="Rng"></param>
    ''' <param name="R"></param>
    ''' <param name="C"></param>
    ''' <param name="n_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParseCell(ByVal Rng As String, ByRef R As Integer, _
                                        ByRef C As Integer, Optional ByRef n_ErrMsg As String = "") As Boolean
        Dim s1 As String
        Dim i As Integer, ln As Integer
        Dim sC1 As String
        Dim sR1 As String
        Dim S As String
        Try
            ' Every "$" sign is removed, so "$B$3" and "B3" parse the same way here; only
            ' TryParseA1Cell keeps absolute markers apart.
            S = Replace(Rng, "$", "")
            ln = Len(S)
            ' Here the message is appended to whatever n_ErrMsg already holds, while the later
            ' failures in this method overwrite it.
            If ln = 0 Then
                n_ErrMsg = n_ErrMsg & ESClient10.ErrorControl.GetErrMsg(Localizer.LoadText("R31101", "单元或区域地址 @ 无效。"), Rng)
                TryParseCell = False
                Exit Function
            End If
            sC1 = ""
            sR1 = ""
            ' 获取行号，列号
            For i = 1 To ln
                ' Splits the text at the first digit. Every character before it becomes the column
                ' text and everything from it onward becomes the row text. "AB12" gives "AB" and
                ' "12", while "A1B" gives row text "1B", which fails the numeric check below.
                s1 = Mid(S, i, 1)
                If IsNumeric(s1) Then
                    sR1 = Mid(S, i)
                    Exit For
                Else
                    sC1 = sC1 & s1
                End If
            Next
            ' R is cleared before validation, so on a row failure the caller sees 0 rather than a
            ' stale row; C stays untouched until the column step.
            R = 0

            ' Text with no digit at all, such as "AB", takes the Else branch and reaches the
            ' LineNumErr label.
            If Trim(sR1) <> "" Then
                If Not IsNumeric(sR1) Then
                    GoTo LineNumErr
                Else
                    ' IsNumeric accepts decimals such as "1.5", so a decimal point is rejected
                    ' separately to keep row numbers whole.
                    If InStr(sR1, ".") <> 0 Then
                        GoTo LineNumErr
                    End If
                End If
                ' A digit string too large for Integer makes CInt throw, and the Catch then
                ' reports the exception message instead of this range message.
                If CInt(sR1) < 1 Or CInt(sR1) > s_iMaxRow Then
                    n_ErrMsg = ESClient10.ErrorControl.GetErrMsg(Localizer.LoadText("R31104"), "1~" & s_iMaxRow)
                    TryParseCell = False
                    Exit Function
                End If
                R = CInt(sR1)

            Else
' Reached both from the Else branch and by GoTo from the two checks above, so every malformed row
' text ends with the same message.
LineNumErr:
                n_ErrMsg = Localizer.LoadText("R31103", "行号错误")
                TryParseCell = False
                Exit Function
            End If

            ' Digits with no letters, such as "12", leave the column text empty;
            ' ColumnLettersToNumber then returns 0 and the cell is rejected below.
            C = ColumnLettersToNumber(sC1, n_ErrMsg)
            If C <= 0 Then
                ' The default column message is used only when ColumnLettersToNumber left n_ErrMsg
                ' empty, so its more specific message is kept.
                If n_ErrMsg = "" Then
                    n_ErrMsg = Localizer.LoadText("R31105")
                End If
                TryParseCell = False
                Exit Function
            End If
            TryParseCell = True
        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' 将Excel的定位方式转换成程序内部定位方式
    ''' 将以字母表示的列号转换为数值列号  
    ''' </summary>
    ''' <param name="c_Col"></param>
    ''' <param name="n_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ColumnLettersToNumber(ByVal c_Col As String, Optional ByRef n_ErrMsg As String = "") As Integer
        Dim s1 As String
        Dim i As Integer
        Dim ColNum As Integer
        Dim S As String
        Dim ln As Integer
        Try
            ' Upper-casing makes "ab" and "AB" give the same number, and "$" is stripped here too,
            ' so callers may pass either form.
            S = UCase(Replace(c_Col, "$", ""))

            If Trim(S) = "" Then
                ' Blank input returns 0 without a message. Callers such as TryParseCell and
                ' TryParseA1Cell treat this as failure through their "<= 0" checks.
                ColumnLettersToNumber = 0
                Exit Function
            End If

            ' 是不是数值型
            ' 用于适配现有的测试用例及相关程序
            If IsNumeric(S) Then
                ' An all-digit string is taken as the column number itself, e.g. "3" gives 3,
                ' skipping both the length check and the letter conversion.
                ColumnLettersToNumber = CInt(S)
                Exit Function
            End If
            ' 
            ln = Len(S)
            ' The two-letter limit only applies when the shared column limit is exactly 256; with
            ' any other limit there is no length check here.
            If ln > 2 AndAlso s_iMaxCol = 256 Then
                n_ErrMsg = n_ErrMsg & ESClient10.ErrorControl.GetErrMsg(Localizer.LoadText("R31102"), S)
                ColumnLettersToNumber = -1
                Exit Function
            End If
            ColNum = 0
            For i = 1 To ln
                s1 = Mid(S, i, 1)
                ' Reads the letters as base-26 digits with A=1 through Z=26 and no zero digit.
                ' "AB" gives 1, then 1*26+2 = 28, and "ZZ" gives 26*26+26 = 702. A long enough
                ' string overflows Integer and lands in the Catch, which returns -1.
                ColNum = ColNum * 26 + (AscW(s1) - 64)
            Next
            ColumnLettersToNumber = ColNum
        Catch ex As Exception
            n_ErrMsg = ex.Message
            ColumnLettersToNumber = -1
        End Try
    End Function
    ''' <summary>
    ''' 将数值列号转换为A1定位方式
    ''' </summary>
    ''' <param name="colnum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NumberToColumnLetters(ByVal colnum As Integer) As String
        Dim i As Integer, cnum As Integer, c As Integer
        ' Inverse of ColumnLettersToNumber: each pass peels off the lowest base-26 letter,
        ' building the text from right to left. For 28, 28 Mod 26 = 2 gives "B" and cnum becomes
        ' (28-2)\26 = 1; the loop stops and "A" is prepended, giving "AB".
        i = colnum
        NumberToColumnLetters = ""
        c = Asc("A")
        cnum = i
        Do While cnum > 26
            i = cnum Mod 26
            ' With no zero digit, a remainder of 0 stands for "Z". For 52 this gives "Z", then
            ' cnum (52-26)\26 = 1, and the result "AZ".
            If i = 0 Then i = 26
            cnum = (cnum - i) \ 26
            NumberToColumnLetters = ChrW(c + i - 1) & NumberToColumnLetters
        Loop
        ' Values from 1 to 26 skip the loop and produce a single letter here.
        NumberToColumnLetters = ChrW(c + cnum - 1) & NumberToColumnLetters
    End Function

    Public Shared Function FormatCellAddress(ByVal r_ As Integer, ByVal c_ As Integer) As String
        ' Column letters come first, then the row, e.g. row 12 and column 28 give "AB12".
        Return NumberToColumnLetters(c_) & CStr(r_)
    End Function

    ''' <summary>
    ''' 将区域地址分解成为起始位置和终止位置
    ''' </summary>
    ''' <param name="Rng"></param>
    ''' <param name="r1"></param>
    ''' <param name="c1"></param>
    ''' <param name="r2"></param>
    ''' <param name="c2"></param>
    ''' <param name="n_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParseRange(ByVal Rng As String, ByRef r1 As Integer, _
                                               ByRef c1 As Integer, ByRef r2 As Integer, _
                                               ByRef c2 As Integer, Optional ByRef n_ErrMsg As String = "") As Boolean
        Dim S1 As String
        Dim S2 As String
        Dim i As Integer
        Try
            ' Only the first colon splits the text. With no colon both halves are the same cell,
            ' so a single address yields r1 = r2 and c1 = c2.
            i = InStr(Rng, ":")
            If i = 0 Then
                S1 = Rng
                S2 = S1
            Else
                S1 = Mid(Rng, 1, i - 1)
                S2 = Mid(Rng, i + 1)
            End If
            '
            If Not TryParseCell(S1, r1, c1, n_ErrMsg) Then
                TryParseRange = False
                Exit Function
            End If
            If Not TryParseCell(S2, r2, c2, n_ErrMsg) Then
                TryParseRange = False
                Exit Function
            End If

            Dim iT As Integer
            ' Rows and columns are swapped independently, so the result is always top-left and
            ' bottom-right: "A5:C1" gives rows 1 to 5 and columns 1 to 3.
            If r1 > r2 Then iT = r1 : r1 = r2 : r2 = iT
            If c1 > c2 Then iT = c1 : c1 = c2 : c2 = iT

            TryParseRange = True

        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' 检查两个单元格区域是否相交
    ''' 地址无效时返回true
    ''' </summary>
    ''' <param name="S1">单元格范围描述</param>
    ''' <param name="S2">单元格范围描述</param>
    ''' <param name="n_ErrMsg"></param>
    ''' <returns>相交返回true,否则返回false</returns>
    ''' <remarks></remarks>
    Public Shared Function RangesIntersect(ByVal S1 As String, ByVal S2 As String, _
                                                Optional ByRef n_ErrMsg As String = "") As Boolean
        Dim s3 As String
        Dim s4 As String
        Dim i As Integer, ir1 As Integer, ic1 As Integer, ir2 As Integer, ic2 As Integer
        Dim x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer
        Dim R1 As Integer
        '
        Dim bRet As Boolean
        bRet = False

        ' s4 receives the first corner and s3 the second; a lone cell is used for both.
        s3 = S1
        i = InStr(s3, ":")
        If i = 0 Then
            s4 = s3 : s3 = s3
        Else
            s4 = Mid(s3, 1, i - 1) : s3 = Mid(s3, i + 1)
        End If
        ' 取左上角单元格
        If Not TryParseCell(s4, ir1, ic1, n_ErrMsg) Then
            ' Every parse failure returns True, so a True result alone does not tell the caller
            ' whether both addresses were valid; n_ErrMsg carries the reason.
            Return True
        End If
        ' 取右下角单元格
        If Not TryParseCell(s3, ir2, ic2, n_ErrMsg) Then
            Return True
        End If
        ' ReOrder x1,y1,x2,y2

        If ir1 > ir2 Then R1 = ir1 : ir1 = ir2 : ir2 = R1
        If ic1 > ic2 Then R1 = ic1 : ic1 = ic2 : ic2 = R1

        ' Get Y
        s3 = S2
        ' The second address is split the same way, with x holding its rows and y its columns.
        i = InStr(s3, ":")
        If i = 0 Then
            s4 = s3 : s3 = s3
        Else
            s4 = Mid(s3, 1, i - 1) : s3 = Mid(s3, i + 1)
        End If
        ' 取左上角单元格
        If Not TryParseCell(s4, x1, y1, n_ErrMsg) Then
            Return True
        End If
        ' 取右下角单元格
        If Not TryParseCell(s3, x2, y2, n_ErrMsg) Then
            Return True
        End If
        ' ReOrder x1,y1,x2,y2
        If x1 > x2 Then R1 = x1 : x1 = x2 : x2 = R1
        If y1 > y2 Then R1 = y1 : y1 = y2 : y2 = R1
        ' S1 region and S2 region overlap
        If x2 >= ir1 And x1 <= ir2 And y2 >= ic1 And y1 <= ic2 Then
            ' Two closed intervals overlap on an axis when each one's end is at or after the
            ' other's start, and both axes must overlap. "A1:B2" and "B2:C3" share B2, so this
            ' line is reached. "A1:A2" against "B1" fails because column 2 lies past column 1.
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' 将R1C1形式的单元格地址解读成为行号和列号
    ''' </summary>
    ''' <param name="Rng">R1C1形式的单元格地址</param>
    ''' <param name="R">单元行号</param>
    ''' <param name="C">单元列号</param>
    ''' <param name="n_ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParseR1C1Cell(ByVal Rng As String, ByRef R As Integer, _
                                        ByRef C As Integer, Optional ByRef n_ErrMsg As String = "") As Boolean
        Dim i As Integer
        Try
            ' Leading and trailing spaces are trimmed. Every failure below returns False without a
            ' message; n_ErrMsg is set only when an exception is caught.
            Rng = Trim(Rng)
            If Rng = "" Then
                Return False
            End If
            Dim sR As String = ""
            Dim sC As String = ""
            If UCase(Left(Rng, 1)) <> "R" Then
                Return False
            End If
            ' The text is cut at the first "C": for "R3C5" the row text is "3" and the column text
            ' "5", giving R = 3 and C = 5. Bracketed offsets such as "R[1]C" fail the numeric
            ' checks; TryParseRcCell handles those.
            i = InStr(Rng, "C")
            If i = 0 Then
                Return False
            End If
            sR = Left(Rng, i - 1)
            sC = Mid(Rng, i)
            Dim sColNum As String
            Dim sRowNum As String = Mid(sR, 2)
            sColNum = Mid(sC, 2)
            If Not IsNumeric(sRowNum) Then
                Return False
            End If
            If InStr(sRowNum, ".") <> 0 Then
                Return False
            End If
            ' Unlike TryParseCell, this method checks both parts against the shared limits,
            ' including the column against the column limit.
            If CInt(sRowNum) < 1 Or CInt(sRowNum) > s_iMaxRow Then
                Return False
            End If
            If Not IsNumeric(sColNum) Then
                Return False
            End If
            If InStr(sColNum, ".") <> 0 Then
                Return False
            End If
            If CInt(sColNum) < 1 Or CInt(sColNum) > s_iMaxCol Then
                Return False
            End If
            ' R and C are assigned only after every check passes, so on failure they keep the
            ' caller's values.
            R = CInt(sRowNum)
            C = CInt(sColNum)
            Return True
        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将R1C1形式的区域地址分解成为起始位置和终止位置
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function TryParseR1C1Range(ByVal Rng As String, ByRef r1 As Integer, _
                                               ByRef c1 As Integer, ByRef r2 As Integer, _
                                               ByRef c2 As Integer, Optional ByRef n_ErrMsg As String = "") As Boolean
        Dim S1 As String
        Dim S2 As String
        Dim i As Integer
        Try
            ' Same split and corner ordering as TryParseRange, but each half must be in R1C1 form;
            ' "R5C3:R1C1" gives rows 1 to 5 and columns 1 to 3.
            i = InStr(Rng, ":")
            If i = 0 Then
                S1 = Rng
                S2 = S1
            Else
                S1 = Mid(Rng, 1, i - 1)
                S2 = Mid(Rng, i + 1)
            End If
            If Not TryParseR1C1Cell(S1, r1, c1, n_ErrMsg) Then
                TryParseR1C1Range = False
                Exit Function
            End If
            If Not TryParseR1C1Cell(S2, r2, c2, n_ErrMsg) Then
                TryParseR1C1Range = False
                Exit Function
            End If

            Dim iT As Integer
            If r1 > r2 Then iT = r1 : r1 = r2 : r2 = iT
            If c1 > c2 Then iT = c1 : c1 = c2 : c2 = iT

            TryParseR1C1Range = True

        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 解读R1C1地址中的行或列部分，例如 "3" 或 "[-2]"
    ''' </summary>
    ''' <param name="sPart">行或列部分，相对偏移时返回带符号的偏移量</param>
    ''' <param name="iValue">当前行或列，返回实际行或列</param>
    ''' <param name="iMax">最大值</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TryParseRcPart(ByRef sPart As String, ByRef iValue As Integer, ByVal iMax As Integer) As Boolean
        ' sPart is rewritten into the normalized text later stored as RowText or ColumnText. An
        ' empty part becomes "0" and leaves iValue at the current position.
        If Trim(sPart) = "" Then
            sPart = CStr(0)
        ElseIf Left(sPart, 1) = "[" And Right(sPart, 1) = "]" Then
            sPart = Mid(sPart, 2, Len(sPart) - 2)
            If Not IsNumeric(sPart) Then
                Return False
            End If
            ' A bracketed part is an offset from the current value: "[-2]" with iValue 5 gives 3,
            ' and "[3]" gives 8. There is no Try block here, so an overflow in CInt reaches the
            ' caller, where TryParseRcCell catches it.
            iValue = CInt(CDbl(sPart) + iValue)
            If CDbl(sPart) > 0 Then
                ' A "+" is added only to positive offsets. Negative ones already carry "-", and
                ' "[0]" stays "0".
                sPart = "+" & sPart
            End If
        Else
            If Not IsNumeric(sPart) Then
                Return False
            End If
            If InStr(sPart, ".") <> 0 Then
                Return False
            End If
            ' A plain number is absolute: it must be whole and within 1 to iMax. It then replaces
            ' iValue and keeps its text without a sign.
            If CInt(sPart) < 1 Or CInt(sPart) > iMax Then
                Return False
            End If
            iValue = CInt(sPart)
        End If
        Return True
    End Function

    ''' <summary>
    ''' 将区域地址（A1或R1C1形式）分解为起始单元格和终止单元格
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function TryParseAddressPair(ByVal sAddr As String, ByVal iCurRow As Integer, _
                                               ByVal iCurCol As Integer, ByRef oCell1 As CellRef, _
                                               ByRef oCell2 As CellRef, Optional ByRef n_ErrMsg As String = "", _
                                               Optional ByVal iOffsetRow As Integer = 0, Optional ByVal iOffsetCol As Integer = 0) As Boolean
        Dim bRet As Boolean
        Try
            bRet = False
            ' Both cells start zeroed. CellRef is a Structure, so the assignment to oCell2 copies
            ' the values. A part that is absent (no colon, or nothing before it) stays 0 with
            ' empty text. Unlike TryParseRange, a lone address leaves the second cell empty.
            oCell1.RowText = ""
            oCell1.ColumnText = ""
            oCell1.Row = 0
            oCell1.Column = 0
            oCell2 = oCell1
            Dim i As Integer = InStr(sAddr, ":")
            Dim S2 As String, S1 As String
            If i = 0 Then
                S1 = sAddr
                S2 = ""
            Else
                S1 = Mid(sAddr, 1, i - 1)
                S2 = Mid(sAddr, i + 1)
            End If
            If S1 <> "" Then
                ' Only an upper-case leading "R" tries R1C1 parsing; if that fails, A1 parsing is used.
                If Left(S1, 1) = "R" AndAlso TryParseRcCell(S1, iCurRow, iCurCol, oCell1, n_ErrMsg) Then
                    ' R1C1形式
                ElseIf Not TryParseA1Cell(S1, iCurRow, iCurCol, oCell1, n_ErrMsg, iOffsetRow, iOffsetCol) Then
                    Return False
                End If
            End If
            ' The second half follows the same R1C1-then-A1 order. iOffsetRow and iOffsetCol only
            ' affect A1 parsing.
            If S2 <> "" Then
                If Left(S2, 1) = "R" AndAlso TryParseRcCell(S2, iCurRow, iCurCol, oCell2, n_ErrMsg) Then
                    ' R1C1形式
                ElseIf Not TryParseA1Cell(S2, iCurRow, iCurCol, oCell2, n_ErrMsg, iOffsetRow, iOffsetCol) Then
                    Return False
                End If
            End If
            ' The cells are swapped whole, so each cell's texts stay with its coordinates, when
            ' the second lies above or left of the first. A second cell left at 0 is never moved
            ' ahead. For "B5:A1" the first cell becomes A1.
            If (oCell2.Row < oCell1.Row And oCell2.Row > 0) Or (oCell2.Column < oCell1.Column And oCell2.Column > 0) Then
                Dim oTmp As CellRef = oCell1
                oCell1 = oCell2
                oCell2 = oTmp
            End If
            bRet = True
        Catch ex As Exception
            n_ErrMsg = ex.Message
            bRet = False
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' 解读R1C1形式的单元格地址（可含相对偏移，如 R[1]C[-2]）
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function TryParseRcCell(ByVal sAddr As String, ByVal iCurRow As Integer, _
                                          ByVal iCurCol As Integer, ByRef oCell As CellRef, _
                                          Optional ByRef n_ErrMsg As String = "") As Boolean
        Try
            ' Same R/C split as TryParseR1C1Cell, but each part goes through TryParseRcPart, so
            ' both absolute and bracketed relative forms are accepted.
            sAddr = Trim(sAddr)
            If sAddr = "" Then
                Return False
            End If
            Dim i As Integer
            Dim sR As String = ""
            Dim sC As String = ""
            If UCase(Left(sAddr, 1)) <> "R" Then
                Return False
            End If
            i = InStr(sAddr, "C")
            If i = 0 Then
                Return False
            End If
            sR = Left(sAddr, i - 1)
            sC = Mid(sAddr, i)
            Dim sColPart As String
            Dim sRowPart As String = Mid(sR, 2)
            sColPart = Mid(sC, 2)
            ' iCurRow and iCurCol are ByVal copies that TryParseRcPart turns into the resolved
            ' position. At current cell (5, 5), "R[1]C[-2]" gives row 6 with text "+1" and column
            ' 3 with text "-2". "RC" gives row 5 and column 5, both with text "0".
            If Not TryParseRcPart(sRowPart, iCurRow, s_iMaxRow) Then
                Return False
            End If
            If Not TryParseRcPart(sColPart, iCurCol, s_iMaxCol) Then
                Return False
            End If
            ' oCell is written only after both parts succeed, so a failed parse leaves it as it
            ' was, which lets TryParseAddressPair fall back to A1 parsing.
            oCell.RowText = sRowPart
            oCell.ColumnText = sColPart
            oCell.Row = iCurRow
            oCell.Column = iCurCol
            Return True
        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 解读A1形式的单元格地址，并求出相对当前单元格的偏移
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function TryParseA1Cell(ByVal sAddr As String, ByVal iCurRow As Integer, _
                                          ByVal iCurCol As Integer, ByRef oCell As CellRef, _
                                          Optional ByRef n_ErrMsg As String = "", _
                                          Optional ByVal iOffsetRow As Integer = 0, Optional ByVal iOffsetCol As Integer = 0) As Boolean
        Dim bColAbs As Boolean, bRowAbs As Boolean
        Dim iCol As Integer
        Dim s1 As String
        Dim i As Integer, ln As Integer, iRow As Integer
        Dim S As String, sC1 As String, sR1 As String
        Try
            S = sAddr
            bRowAbs = False
            bColAbs = False
            ' A leading "$" marks the column as absolute and is dropped.
            If Left(S, 1) = "$" Then
                bColAbs = True
                S = Mid(S, 2)
            End If
            ' Any "$" left marks the row as absolute, and S is then rebuilt from the original text
            ' with every "$" removed. "$B$3" is absolute in both parts, "B$3" only in the row and
            ' "$B3" only in the column.
            If InStr(S, "$") > 0 Then
                bRowAbs = True
                S = Replace(sAddr, "$", "")
            End If
            ln = Len(S)
            If ln = 0 Then
                Return False
            End If
            sC1 = ""
            sR1 = ""
            ' 获取行号，列号
            For i = 1 To ln
                ' Same letter/digit split as TryParseCell. Failures below return False, and
                ' n_ErrMsg is set only by ColumnLettersToNumber or the Catch.
                s1 = Mid(S, i, 1)
                If IsNumeric(s1) Then
                    sR1 = Mid(S, i)
                    Exit For
                Else
                    sC1 = sC1 & s1
                End If
            Next
            iRow = 0
            If Trim(sR1) = "" Then
                Return False
            End If
            If Not IsNumeric(sR1) Then
                Return False
            End If
            If InStr(sR1, ".") <> 0 Then
                Return False
            End If
            If CInt(sR1) < 1 Or CInt(sR1) > s_iMaxRow Then
                Return False
            End If
            iRow = CInt(sR1)
            If iRow > s_iMaxRow Then
                Return False
            End If
            iCol = ColumnLettersToNumber(sC1, n_ErrMsg)
            ' Unlike TryParseCell, this method also checks the column against the shared column
            ' limit.
            If iCol <= 0 Or iCol > s_iMaxCol Then
                Return False
            End If
            ' Offsets apply only to relative parts, and only when the shifted value stays
            ' positive; otherwise the value is kept without error. With offset -1, "B3" becomes
            ' column 1, while offset -5 leaves column 2.
            If Not bColAbs And Not (iOffsetCol = 0) And iCol + iOffsetCol > 0 Then
                iCol = iCol + iOffsetCol
            End If
            If Not bRowAbs And Not (iOffsetRow = 0) And iRow + iOffsetRow > 0 Then
                iRow = iRow + iOffsetRow
            End If
            ' The texts use the same encoding as TryParseRcPart. An absolute part stores its
            ' number; a relative part stores the signed distance from the current cell, measured
            ' after any offset. At current row 5, "B3" gives "-2", "B7" gives "+2", "B5" gives "0"
            ' and "B$3" gives "3".
            If bRowAbs Then
                oCell.RowText = CStr(iRow)
            ElseIf iRow = iCurRow Then
                oCell.RowText = "0"
            ElseIf iRow < iCurRow Then
                oCell.RowText = "-" & CStr(iCurRow - iRow)
            ElseIf iRow > iCurRow Then
                oCell.RowText = "+" & CStr(iRow - iCurRow)
            End If
            If bColAbs Then
                oCell.ColumnText = CStr(iCol)
            ElseIf iCol = iCurCol Then
                oCell.ColumnText = "0"
            ElseIf iCol < iCurCol Then
                oCell.ColumnText = "-" & CStr(iCurCol - iCol)
            ElseIf iCol > iCurCol Then
                oCell.ColumnText = "+" & CStr(iCol - iCurCol)
            End If
            ' Row and Column always hold the resolved absolute position, whatever the texts say.
            oCell.Row = iRow
            oCell.Column = iCol
            Return True
        Catch ex As Exception
            n_ErrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 将单元格地址转换为A1表示法
    ''' </summary>
    ''' <param name="r1_">起始行</param>
    ''' <param name="c1_">起始列</param>
    ''' <param name="r2_">终止行，默认为0，表示地址没有终止行</param>
    ''' <param name="c2_">终止列，默认为0，表示地址没有终止列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatRange(ByVal r1_ As Integer, ByVal c1_ As Integer, Optional ByVal r2_ As Integer = 0, Optional ByVal c2_ As Integer = 0) As String
        ' A single cell is returned when the end equals the start or either end is 0, the default.
        ' (1, 1, 3, 2) gives "A1:B3". The corners are not reordered.
        If (r1_ = r2_ And c1_ = c2_) Or (r2_ = 0) Or (c2_ = 0) Then
            Return FormatCellAddress(r1_, c1_)
        Else
            Return FormatCellAddress(r1_, c1_) & ":" & FormatCellAddress(r2_, c2_)
        End If
    End Function

    Public Shared Function FormatAbsoluteCell(ByVal r_ As Integer, ByVal c_ As Integer) As String
        ' Both parts carry "$", e.g. row 3 and column 2 give "$B$3".
        Return "$" & NumberToColumnLetters(c_) & "$" & CStr(r_)
    End Function

    Public Shared Function FormatAbsoluteRange(ByVal r1_ As Integer, ByVal c1_ As Integer, Optional ByVal r2_ As Integer = 0, Optional ByVal c2_ As Integer = 0) As String
        ' An end of 0 in either coordinate yields one cell.
        If r2_ = 0 Or c2_ = 0 Then
            Return FormatAbsoluteCell(r1_, c1_)
        End If
        ' Unlike FormatRange, an equal start and end still produce a pair, e.g. "$A$1:$A$1".
        Return FormatAbsoluteCell(r1_, c1_) & ":" & FormatAbsoluteCell(r2_, c2_)
    End Function

    ''' <summary>
    ''' Row and Column are 1-based resolved positions. RowText and ColumnText hold either an
    ''' absolute number or a signed offset ("0", "+n", "-n") from the current cell, as filled in by
    ''' TryParseRcCell and TryParseA1Cell.
    ''' </summary>
    Public Structure CellRef
        Public Row As Integer
        Public Column As Integer
        Public RowText As String
        Public ColumnText As String
    End Structure

End Class
