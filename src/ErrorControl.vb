''' <summary>
''' Shows errors and messages to the user and builds parameterized error text. Every EchoError
''' overload funnels into one method that ends the waiting state, reduces the error number and then
''' either passes connection-closed cases to HandleConnectionClosed or shows frmPub_EchoError. The
''' EchoMsg overloads fill in buttons, icon and default button and end in one method that calls
''' MessageBox.Show, owned by a window when a handle is given. Message text comes from LocalizedText
''' keys, and GetErrMsg, GetErrMsg1 and ErrMsg fill its "@" placeholders in order. RaiseError adds
''' vbObjectError to the number, and EchoError subtracts it again before its own check.
''' </summary>
Public Class ErrorControl

    Public Shared Function Push(ByVal itm As String, ByVal stack As String) As String
        ' Puts the item on top of a newline-separated stack string: Push("b", "a") gives "b" &
        ' vbCrLf & "a", and an empty stack gives just the item.
        Return itm & IIf(stack = "", "", vbCrLf & stack).ToString()
    End Function

    Public Shared Sub AssignErr(ByVal errInfo As CesError, ByVal errNumber As Integer, ByVal errPara As String, ByVal errSource As String)
        errInfo.SetError(errNumber, errPara, errSource)
    End Sub

    Public Shared Function EchoError(ByVal errNumber As Integer, Optional ByVal errDesc As String = "", Optional ByVal errSource As String = "", Optional ByVal notLogout As Boolean = True, Optional ByVal hwnd As Integer = 0) As Boolean
        Return EchoError(hwnd, errNumber, errDesc, errSource, notLogout, False)
    End Function

    Public Shared Function EchoError(ByVal hwnd As Integer, ByVal errNumber As Integer, Optional ByVal errDesc As String = "", Optional ByVal errSource As String = "", Optional ByVal notLogout As Boolean = True, Optional ByVal isTopMost As Boolean = False) As Boolean
        ' The waiting state is ended before either path runs, so no dialog appears while it is
        ' still active.
        EsXlUI.CesControl.EndWaiting()
        Dim frm As frmPub_EchoError
        Dim intNumber As Integer
        ' Numbers just above vbObjectError are reduced to their offset, so vbObjectError + 513 is
        ' checked as 513. The reduced value is used only for the connection test, and the dialog
        ' still receives the original errNumber.
        If errNumber < 0 And errNumber > vbObjectError Then
            intNumber = errNumber - vbObjectError
        Else
            intNumber = errNumber
        End If
        ' Error 40208, or a description that contains the R8302 or R8303 text, takes the
        ' connection-closed path and the function returns False. With notLogout False, the R56
        ' message is not shown first.
        If intNumber = 40208 OrElse CheckConnClose_(errDesc) Then
            If notLogout Then
                EchoMsg(hwnd, LocalizedText.GetText("R56"))
            End If
            HandleConnectionClosed(notLogout)
        Else
            Dim strSource As String = GetCaption(errSource)
            frm = New frmPub_EchoError
            frm.ShowAndReturn(errNumber, errDesc, strSource, hwnd)
            frm = Nothing
            ' True means the error dialog was shown.
            Return True
        End If
        Return False
    End Function

    Private Shared Sub HandleConnectionClosed(ByVal notLogout As Boolean)
    End Sub

    Public Shared Function CheckConnClose_(ByVal errDesc As String) As Boolean
        Return InStr(1, errDesc, LocalizedText.GetText("R8302")) > 0 OrElse InStr(1, errDesc, LocalizedText.GetText("R8303")) > 0
    End Function

    Public Shared Function EchoMsg(ByVal msg As String) As DialogResult
        Return EchoMsg(msg, "")
    End Function

    Public Shared Function EchoMsg(ByVal hwnd As Integer, ByVal msg As String) As DialogResult
        Return EchoMsg(hwnd, msg, "")
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal isExclamation As Boolean) As DialogResult
        Return EchoMsg(msg, isExclamation, "")
    End Function

    Public Shared Function EchoMsg(ByVal hwnd As Integer, ByVal msg As String, ByVal isExclamation As Boolean) As DialogResult
        Return EchoMsg(hwnd, msg, isExclamation, "")
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal source As String) As DialogResult
        ' Overloads without an icon choice use OK, the Asterisk icon and Button1 as default, and a
        ' hwnd of 0 means the box has no owner window.
        Return EchoMsg(0, msg, MessageBoxButtons.OK, source, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(ByVal hwnd As Integer, ByVal msg As String, ByVal source As String) As DialogResult
        Return EchoMsg(hwnd, msg, MessageBoxButtons.OK, source, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal isExclamation As Boolean, ByVal source As String) As DialogResult
        ' isExclamation switches only the icon, showing Exclamation instead of Asterisk.
        Return EchoMsg(0, msg, MessageBoxButtons.OK, source, CType(IIf(isExclamation, MessageBoxIcon.Exclamation, MessageBoxIcon.Asterisk), MessageBoxIcon), MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(ByVal hwnd As Integer, ByVal msg As String, ByVal isExclamation As Boolean, ByVal source As String) As DialogResult
        Return EchoMsg(hwnd, msg, MessageBoxButtons.OK, source, CType(IIf(isExclamation, MessageBoxIcon.Exclamation, MessageBoxIcon.Asterisk), MessageBoxIcon), MessageBoxDefaultButton.Button1)
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal buttons As MessageBoxButtons) As DialogResult
        Return EchoMsg(msg, buttons, "")
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Return EchoMsg(msg, buttons, "", MessageBoxIcon.Question, defaultButton)
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal buttons As MessageBoxButtons, ByVal source As String) As DialogResult
        ' Overloads that take buttons default to the Question icon and Button2, so with YesNo the
        ' No button has the focus and a stray Enter declines.
        Return EchoMsg(0, msg, buttons, source, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
    End Function

    Public Shared Function EchoMsg(ByVal msg As String, ByVal buttons As MessageBoxButtons, ByVal source As String, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Return EchoMsg(0, msg, buttons, source, icon, defaultButton)
    End Function

    Public Shared Function EchoMsg(ByVal hwnd As Integer, ByVal msg As String, ByVal buttons As MessageBoxButtons, ByVal source As String, ByVal icon As MessageBoxIcon, ByVal defaultButton As MessageBoxDefaultButton) As DialogResult
        Dim result As DialogResult
        Dim strCaption As String = GetCaption(source)
        If hwnd = 0 Then
            ' A nonzero handle is wrapped in WindowWrapper so that the message box is owned by
            ' that window.
            result = MessageBox.Show(msg, strCaption, buttons, icon, defaultButton)
        Else
            result = MessageBox.Show(New WindowWrapper(CType(hwnd, IntPtr)), msg, strCaption, buttons, icon, defaultButton)
        End If
        Return result
    End Function

    Private Shared Function GetCaption(ByVal source As String) As String
        Return source
    End Function

    Public Shared Sub EchoError(ByVal obj As ICesError, Optional ByVal hwnd As Integer = 0)
        EchoError(obj.ErrNumber, obj.ErrDescription, obj.Source, True, hwnd)
    End Sub

    Public Shared Sub EchoError(ByVal obj As Object, Optional ByVal hwnd As Integer = 0)
        ' The members are read late-bound, so any object that has errNumber and errDescription
        ' works, and the source is left empty.
        EchoError(obj.errNumber, obj.errDescription, hwnd:=hwnd)
    End Sub

    Public Shared Sub EchoError(ByVal e As Exception, Optional ByVal errNum As Integer = -1, Optional ByVal source As String = "", Optional ByVal hwnd As Integer = 0)
        ' errNum defaults to -1, which EchoError reduces by vbObjectError to a value other than
        ' 40208. With the default number, only the message text can trigger the connection-closed
        ' path.
        EchoError(errNum, e.Message, source, True, hwnd)
    End Sub

    Public Shared Function QuestionStyle() As MessageBoxButtons
        Return MessageBoxButtons.YesNo
    End Function

    Public Shared Function GetErrMsgFromRes(ByVal resNum As String, ByVal defaultV As String, ByVal ParamArray params() As Object) As String
        Dim strMsg As String = LocalizedText.GetText(resNum, defaultV)
        Return GetErrMsg(strMsg, params)
    End Function

    Public Shared Function GetErrMsg(ByVal errMsg As String, ByVal ParamArray params() As Object) As String
        Dim i, intUpper, intPos, intStart As Integer
        Dim strMsg As String = errMsg
        ' With no parameters, the ParamArray is empty, UBound is -1 and the text comes back
        ' unchanged.
        If IsArray(params) Then
            intUpper = UBound(params, 1)
            For i = 0 To intUpper
                intPos = InStr(intStart + 1, strMsg, "@")
                If intPos <= 0 Then Exit For
                ' Each pass replaces the next "@" after the last inserted parameter with the
                ' bracketed parameter: "@ of @" with ("A", "B") gives "[A] of [B]". Extra
                ' parameters are dropped and extra "@" stay literal.
                strMsg = Mid(strMsg, 1, intPos - 1) & "[" & params(i) & "]" & Mid(strMsg, intPos + 1)
                ' Continuing after the inserted text keeps an "@" inside a parameter from being
                ' replaced. With "@ of @" and "A", intStart becomes 1 + 3 - 1 = 3, so the next
                ' search starts at 4.
                intStart = intPos + Len("[" & params(i) & "]") - 1
            Next
        End If
        Return strMsg
    End Function

    Public Shared Function GetErrMsg1(ByVal errMsg As String, ByVal ParamArray params() As Object) As String
        Dim i, intUpper, intPos, intStart As Integer
        Dim strMsg As String = errMsg
        If IsArray(params) Then
            intUpper = UBound(params, 1)
            For i = 0 To intUpper
                intPos = InStr(intStart + 1, strMsg, "@")
                If intPos <= 0 Then Exit For
                ' Works like GetErrMsg but without brackets. "@-@" with ("x@", "y") gives "x@-y",
                ' because the search resumes after the inserted "x@".
                strMsg = Mid(strMsg, 1, intPos - 1) & params(i) & Mid(strMsg, intPos + 1)
                intStart = intPos + Len("" & params(i)) - 1
            Next
        End If
        Return strMsg
    End Function

    Public Shared Sub RaiseError(ByVal errNumber As Integer, ByVal errSource As String, ByVal ParamArray params() As Object)
        Dim strMsg As String = GetErrMsg(LocalizedText.GetText(CStr(errNumber)), params)
        ' The message is the resource text keyed by the plain number, with parameters filled in
        ' bracket form, and the raised number has vbObjectError added.
        Err.Raise(vbObjectError + errNumber, errSource, strMsg)
    End Sub

    Public Shared Function ErrMsg(ByVal number As Integer, ByVal ParamArray params() As Object) As String
        On Error Resume Next
        Dim blnNoRes As Boolean
        Dim i, intUpper, intPos, intStart As Integer
        ErrMsg = LocalizedText.GetText(CStr(number))
        ' If the resource lookup raises an error, On Error Resume Next lets execution continue and
        ' the number itself becomes the message.
        If Err.Number <> 0 Then
            ErrMsg = CStr(number)
            blnNoRes = True
        End If
        If IsArray(params) Then
            intUpper = UBound(params, 1)
            For i = 0 To intUpper
                If blnNoRes Then
                    ' With no resource, the first parameter replaces the number and the rest are
                    ' joined with commas, so ErrMsg(5, "a", "b") gives "a,b". With no parameters,
                    ' the result stays "5".
                    ErrMsg = IIf(i = 0, "", ErrMsg & ",") & params(i)
                Else
                    ' With a resource, placeholders are filled in bracket form as in GetErrMsg,
                    ' and filling stops at the first parameter that finds no "@" left.
                    intPos = InStr(intStart + 1, ErrMsg, "@")
                    If intPos > 0 Then
                        ErrMsg = Mid(ErrMsg, 1, intPos - 1) & "[" & params(i) & "]" & Mid(ErrMsg, intPos + 1)
                        intStart = intPos + Len("[" & params(i) & "]") - 1
                    Else
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    Public Shared Sub EchoCustomMsg(ByVal msg As String)
        Dim frm As New frmPub_EchoMsg
        frm.ShowAndReturn(msg)
        frm = Nothing
    End Sub
End Class
