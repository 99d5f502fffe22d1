''' <summary>
''' Strings of the add-in's case and template messages (see ResourceExternal.LoadResString for the keys).
''' </summary>
Friend Module Localizer

    ''' <summary>
    ''' The string of resource key, a name such as "R28600" or a resource number; defaultV when there is none.
    ''' </summary>
    Friend Function LoadText(ByVal key As Object, Optional ByVal defaultV As String = Nothing) As String
        Return ResourceExternal.LoadResString(CStr(key), defaultV)
    End Function

    Friend Function GetText(ByVal key As String, ByVal defaultV As String) As String
        Return ResourceExternal.LoadResString(key, defaultV)
    End Function

    Friend Function GetLangItem(ByVal key As String, ByVal defaultV As String) As String
        Return ResourceExternal.LoadResString(key, defaultV)
    End Function

    ''' <summary>
    ''' The message of resource number: 28616 reads "R28616".
    ''' </summary>
    Friend Function GetMessage(ByVal number As Integer) As String
        Return ResourceExternal.LoadResString(CStr(number))
    End Function

    ''' <summary>
    ''' The Chinese string of resource key (the neutral resources are written in Chinese), whatever
    ''' the user interface culture.
    ''' </summary>
    Friend Function GetChnMsg(ByVal key As String) As String
        Return ResourceExternal.LoadResString(key, Nothing, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' fmt with each "@" replaced in turn by the next of params.
    ''' </summary>
    Friend Function FormatText(ByVal fmt As String, ByVal ParamArray params() As Object) As String
        Return LocalizedText.FormatText(fmt, params)
    End Function

End Module
