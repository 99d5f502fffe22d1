' The example's "state" command: what a person sees of the ribbon, of the windows the add-in leaves open and of the status bar.
Imports System.Windows.Forms
Imports System.Xml
Imports Microsoft.Office.Core
Imports Microsoft.VisualBasic.CompilerServices

Partial Module Example
    ''' <summary>A ribbon control as a person sees it: shown (it and the group and tab holding it, by the getVisible each names) and
    ''' enabled (by its getEnabled); with no id, the windows open that need no answer (not modal), with their texts, and Excel's status bar.</summary>
    Private Sub State(ByVal id As String)
        If id = "" Then
            For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso Not x.Modal)
                Say("[" & f.Text & "] " & String.Join(" | ", Texts(f)))
            Next
            Say("status bar: " & Shown(m_app.StatusBar))
            Return
        End If
        Dim e = If(TryCast(m_ribbonXml.SelectSingleNode("//*[@id='" & id & "' or @idMso='" & id & "']"), XmlElement), FindControl(id))
        If e Is Nothing Then
            Say("no control " & id)
            Return
        End If
        Dim seen = True
        For Each n As XmlElement In e.SelectNodes("ancestor-or-self::*[@getVisible]")
            seen = seen AndAlso Ask(n, "getVisible")
        Next
        Say(id & ": " & If(seen, "shown", "hidden") & If(e.HasAttribute("getEnabled"), If(Ask(e, "getEnabled"), ", enabled", ", disabled"), ""))
    End Sub

    Private Function Ask(ByVal e As XmlElement, ByVal callback As String) As Boolean
        Dim id = If(e.HasAttribute("id"), e.GetAttribute("id"), e.GetAttribute("idMso"))
        Return CBool(NewLateBinding.LateGet(m_addIn, Nothing, e.GetAttribute(callback), {New RibbonControl(id)}, Nothing, Nothing, Nothing))
    End Function
End Module
