'''<summary>
'''A wrapper around a single value.
'''</summary>
'''<typeparam name="T0">Type of the wrapped value</typeparam>
<Global.System.Diagnostics.DebuggerDisplayAttribute("fDpi={fDpi}")>
Friend NotInheritable Class FDpiBox(Of T0)
    ''' <summary>
    ''' Holds the wrapped value; T0 has no constraint, so it may be a value type or a reference
    ''' type.
    ''' </summary>
    Private _fDpi As T0
    Public Sub New(ByVal value As T0)
        Me._fDpi = value
    End Sub
    ''' <summary>
    ''' Returns "{ fDpi = x }", so 96 gives "{ fDpi = 96 }", and a Nothing value prints as an empty
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        sb.Append("{ ")
        sb.AppendFormat("{0} = {1} ", "fDpi", Me._fDpi)
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' The setter replaces the value in place, so every holder of this box reference sees the
    ''' change.
    ''' </summary>
    Public Property fDpi() As T0
        Get
            Return Me._fDpi
        End Get
        Set(value As T0)
            Me._fDpi = value
        End Set
    End Property
End Class
