'''<summary>
'''A wrapper around a single value.
'''</summary>
'''<typeparam name="T0">Type of the wrapped value</typeparam>
<Global.System.Diagnostics.DebuggerDisplayAttribute("xlhost={XlHostValue}")>
Friend NotInheritable Class XlHostBox(Of T0)
    ''' <summary>
    ''' Wrapped value; the debugger shows it through XlHostValue, while ToString prints it under the
    ''' label xlhost.
    ''' </summary>
    Private _xlhost As T0
    Public Sub New(ByVal value As T0)
        Me._xlhost = value
    End Sub
    ''' <summary>
    ''' Yields "{ xlhost = x }" using the value's ToString; a Nothing value leaves an empty slot
    ''' after the equals sign.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        sb.Append("{ ")
        sb.AppendFormat("{0} = {1} ", "xlhost", Me._xlhost)
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Replaces or returns the stored value; since the box is shared by reference, a set here is
    ''' seen by every holder.
    ''' </summary>
    Public Property XlHostValue() As T0
        Get
            Return Me._xlhost
        End Get
        Set(value As T0)
            Me._xlhost = value
        End Set
    End Property
End Class
