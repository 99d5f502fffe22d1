' Checks and cleans user-entered names. StripSpecialChars drops punctuation and spaces, then
' TrimControlChars removes control characters. ValidateName rejects names containing special
' characters, names over width 256, and reserved words, reporting through its ByRef message.
' ValidateTableName adds length and system-name rules on top of it. ValidateRequiredTextBox cleans
' a text box and prompts when it is left empty.
Imports ESCommonDef
Imports CLDBCommon
Imports CESEnum

Module ValidationHelper
    ''' <summary>
    ''' The same characters serve as the default set in StripSpecialChars.
    ''' </summary>
    Public Const SpecialCharacters As String = "%^&*()+\=-:'<>?;[]{}/.,"""

    ''' <summary>
    ''' Has 26 slots. IsReservedWord searches each slot for "/NAME/", so each entry is expected to
    ''' hold slash-delimited words.
    ''' </summary>
    Public ReservedWords(25) As String

    Public Function StripSpecialChars(ByVal text As String, Optional ByVal chars As String = "") As String

        Dim i As Integer
        Dim length As Integer
        Dim result As String
        Dim ch As String
        Dim kept As String = ""

        If chars = "" Then chars = "%^&*()+\=-:'<>?;[]{}/.,"""
        length = Len(text)
        For i = 1 To length
            ch = Mid(text, i, 1)
            ' Spaces are removed anywhere in the text, not only at the ends. "a b.c" becomes
            ' "abc".
            If InStr(1, chars, ch) = 0 And ch <> " " Then
                kept = kept & ch
            End If
        Next i

        result = TrimControlChars(kept)
        Return result
    End Function

    Public Function TrimControlChars(ByVal text As String) As String

        Dim result As String
        Dim trimmed As String

        trimmed = Trim(text)
        ' Trim only removes spaces at the ends, while backspace, tab, LF and CR are removed
        ' anywhere in the text.
        trimmed = Replace(trimmed, Chr(8), "")
        trimmed = Replace(trimmed, Chr(9), "")
        trimmed = Replace(trimmed, Chr(10), "")
        trimmed = Replace(trimmed, Chr(13), "")
        result = trimmed
        Return result
    End Function

    ''' <summary>
    ''' Returns False with ValidateName's message when the basic check fails. Names of three
    ''' characters or fewer pass without the prefix and suffix checks, so "ES_" itself is accepted.
    ''' </summary>
    Public Function ValidateTableName(ByVal name As String, ByRef message As String) As Boolean

        Dim isValid As Boolean
        Dim upperName As String
        Dim result As Boolean
        result = False

        isValid = ValidateName(name, message)

        ' 如果名称不合法，不再作其他检验
        If Not isValid Then Exit Function

        upperName = UCase(name)
        If Len(upperName) <= 3 Then
            result = True
        ElseIf Len(upperName) > 31 Then
            message = Localizer.GetLangItem("R76", "表名的长度不能超过31")
        ElseIf Left(upperName, 3) = "ES_" Then
            message = Localizer.GetLangItem("R70", "您自己定义的表名请不要以 ES_开头，以免和系统表重名")
        ElseIf Right(upperName, 3) = "_WI" Or Right(upperName, 4) = "_BAK" Then
            message = Localizer.GetLangItem("R71", "您自己定义的表名请不要以 _wi 或 _bak 结尾，以免和系统表重名")
        Else
            result = True
        End If

        Return result

    End Function

    ''' <summary>
    ''' Stops at the first special character and reports it in the message. Characters above code
    ''' 255 count double toward the 256 limit, so "表a" has width 3. The message is left unchanged on
    ''' success.
    ''' </summary>
    Public Function ValidateName(ByVal name As String, ByRef message As String) As Boolean

        Dim i As Integer
        Dim width As Integer
        Dim length As Integer
        Dim ch As String
        Dim isValid As Boolean

        length = Len(name)
        width = 0
        For i = 1 To length
            ch = Mid(name, i, 1)
            If InStr(1, SpecialCharacters, ch) > 0 Then
                message = ErrorControl.ErrMsg(100, name, ch)
                Exit Function
            End If

            ' 通过asc码判断字符，汉字字符占2位
            If AscW(ch) > 255 Or AscW(ch) < 0 Then
                width = width + 2
            Else
                width = width + 1
            End If
        Next i

        ' ES库才作这样的限定
        If width > 256 Then
            message = ErrorControl.ErrMsg(51, name)
        Else
            If IsReservedWord(name) Then
                message = ErrorControl.ErrMsg(55, name)
            Else
                isValid = True
            End If
        End If

        Return isValid

    End Function

    Private Function IsReservedWord(ByVal name As String) As Boolean

        Dim i As Integer
        Dim found As Boolean

        found = False
        For i = 0 To 25
            ' The name is trimmed and upper-cased, and it only matches as a whole word between
            ' slashes.
            If InStr(1, UCase(ReservedWords(i)), "/" & UCase(Trim(name)) & "/") > 0 Then
                found = True
                Exit For
            End If
        Next i

        Return found
    End Function

    ''' <summary>
    ''' A disabled or hidden box is neither cleaned nor focused but is still checked for emptiness.
    ''' ASCII and full-width colons are removed from the caption in the prompt.
    ''' </summary>
    Public Function ValidateRequiredTextBox(ByVal textBox As MetroFramework.Controls.MetroTextBox, ByVal caption As String) As Boolean

        Dim canFocus As Boolean
        Dim flag As Integer
        If Not textBox.Enabled OrElse Not textBox.Visible Then
            flag = 0
        Else
            flag = 1
        End If

        ' The integer converts to Boolean, so 1 becomes True and 0 becomes False.
        canFocus = flag

        If canFocus Then textBox.Text = StripSpecialChars(textBox.Text)
        If textBox.Text = "" Then

            ErrorControl.EchoMsg(Localizer.GetLangItem("R72", "请输入") & caption.Replace(":", "").Replace("：", ""))

            If canFocus Then

                textBox.Focus()

            End If
            Return False
        Else
            Return True

        End If

    End Function
End Module
