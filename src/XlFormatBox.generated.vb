'''<summary>
'''A wrapper around a single value.
'''</summary>
'''<typeparam name="T0">Type of the wrapped value</typeparam>
<Global.System.Diagnostics.DebuggerDisplayAttribute("xlformat={xlformat}")>
Friend NotInheritable Class XlFormatBox(Of T0)
    ''' <summary>
    ''' Wrapped value; the debugger display and ToString both label it xlformat.
    ''' </summary>
    Private _xlformat As T0
    Public Sub New(ByVal value As T0)
        Me._xlformat = value
    End Sub
    ''' <summary>
    ''' Formats as "{ xlformat = x }"; for example, 51 yields "{ xlformat = 51 }", and Nothing
    ''' leaves the value part empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        sb.Append("{ ")
        sb.AppendFormat("{0} = {1} ", "xlformat", Me._xlformat)
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Plain get and set over the one field, with no validation, so any T0 value, including
    ''' Nothing, is stored as given.
    ''' </summary>
    Public Property xlformat() As T0
        Get
            Return Me._xlformat
        End Get
        Set(value As T0)
            Me._xlformat = value
        End Set
    End Property
End Class
