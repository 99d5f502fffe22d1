Imports System.Windows.Forms

''' <summary>
''' Text on the clipboard.
''' </summary>
Friend Module CesClipBoard

    ''' <summary>
    ''' The clipboard's text, or "" when it holds none.
    ''' </summary>
    Friend Function GetClipBoardString() As String
        If Not Clipboard.ContainsText() Then Return ""
        Return Clipboard.GetText()
    End Function

    ''' <summary>
    ''' Puts ss on the clipboard; an empty ss clears it.
    ''' </summary>
    Friend Sub SetClipBoardString(ByVal ss As String)
        If String.IsNullOrEmpty(ss) Then
            Clipboard.Clear()
        Else
            Clipboard.SetText(ss)
        End If
    End Sub

    Friend Function GetClipboardText() As String
        Return GetClipBoardString()
    End Function

    Friend Sub SetClipboardText(ByVal clipText As String)
        SetClipBoardString(clipText)
    End Sub

End Module
