''' <summary>
''' Strings of the add-in's forms and messages, and the screen resolution their layout is scaled by.
''' </summary>
Friend Module LocalizedText

    ''' <summary>
    ''' The string of resource key (see ResourceExternal.LoadResString); defaultV when there is none.
    ''' </summary>
    Friend Function GetText(ByVal key As String, Optional ByVal defaultV As String = Nothing) As String
        Return ResourceExternal.LoadResString(key, defaultV)
    End Function

    ''' <summary>
    ''' The string of resource key for a form's caption; defaultV when there is none.
    ''' </summary>
    Friend Function GetFormText(ByVal key As String, ByVal defaultV As String) As String
        Return ResourceExternal.LoadResString(key, defaultV)
    End Function

    ''' <summary>
    ''' fmt with each "@" replaced in turn by the next of params: ("@ of @", 1, 2) gives "1 of 2".
    ''' </summary>
    Friend Function FormatText(ByVal fmt As String, ByVal ParamArray params() As Object) As String
        Dim result As String = fmt
        Dim start As Integer = 0
        For Each p As Object In params
            Dim pos As Integer = result.IndexOf("@"c, start)
            If pos < 0 Then Exit For
            result = result.Substring(0, pos) & CStr(p) & result.Substring(pos + 1)
            start = pos + Len(CStr(p))
        Next
        Return result
    End Function

    ''' <summary>
    ''' How many times the screen's resolution is the standard 96 dots per inch (1 at 96, 2 at 192).
    ''' </summary>
    Friend ReadOnly Property DpiScale As Single
        Get
            Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return g.DpiX / 96
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Horizontal dots per inch of the screen as MetroFramework.DpiHelper.GetDpi last found it; 0 before.
    ''' </summary>
    Friend ReadOnly Property ScreenDpiX As Single
        Get
            Return MetroFramework.DpiHelper.DpiX
        End Get
    End Property

    ''' <summary>
    ''' Vertical dots per inch of the screen as MetroFramework.DpiHelper.GetDpi last found it; 0 before.
    ''' </summary>
    Friend ReadOnly Property ScreenDpiY As Single
        Get
            Return MetroFramework.DpiHelper.DpiY
        End Get
    End Property

End Module
