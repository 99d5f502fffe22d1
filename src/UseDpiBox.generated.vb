'''<summary>
'''A wrapper around a single value.
'''</summary>
'''<typeparam name="T0">Type of the wrapped value</typeparam>
<Global.System.Diagnostics.DebuggerDisplayAttribute("useDpi={useDpi}")>
Friend NotInheritable Class UseDpiBox(Of T0)
    ''' <summary>
    ''' Wrapped value; any T0 is accepted, whether a value type or a reference type.
    ''' </summary>
    Private _useDpi As T0
    Public Sub New(ByVal value As T0)
        Me._useDpi = value
    End Sub
    ''' <summary>
    ''' Builds "{ useDpi = x }" from the value's own ToString; for example, False gives "{ useDpi =
    ''' False }".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        sb.Append("{ ")
        sb.AppendFormat("{0} = {1} ", "useDpi", Me._useDpi)
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Gets or replaces the wrapped value; the box itself stays the same object, so callers holding
    ''' it see updates.
    ''' </summary>
    Public Property useDpi() As T0
        Get
            Return Me._useDpi
        End Get
        Set(value As T0)
            Me._useDpi = value
        End Set
    End Property
End Class
