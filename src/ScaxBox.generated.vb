'''<summary>
'''A wrapper around a single value.
'''</summary>
'''<typeparam name="T0">Type of the wrapped value</typeparam>
<Global.System.Diagnostics.DebuggerDisplayAttribute("scax={ScaxValue}")>
Friend NotInheritable Class ScaxBox(Of T0)
    ''' <summary>
    ''' Storage for the wrapped value; the debugger shows it through ScaxValue, while ToString
    ''' labels it "scax".
    ''' </summary>
    Private _scax As T0
    Public Sub New(ByVal value As T0)
        Me._scax = value
    End Sub
    ''' <summary>
    ''' Produces "{ scax = x }"; for example, True gives "{ scax = True }", and a Nothing value
    ''' prints as empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        sb.Append("{ ")
        sb.AppendFormat("{0} = {1} ", "scax", Me._scax)
        sb.Append("}")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Reads and writes the single field; because the box is a class, a change is visible to
    ''' everyone sharing it.
    ''' </summary>
    Public Property ScaxValue() As T0
        Get
            Return Me._scax
        End Get
        Set(value As T0)
            Me._scax = value
        End Set
    End Property
End Class
