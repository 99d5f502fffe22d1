' Keeps the host's IRibbonUI in a shared field that SetRibbon fills; until then every method
' returns without doing anything. Callers pass a control id or an XML node to request a refresh.
' On hosts from version 14 on, single controls are invalidated; on older hosts the whole ribbon is
' invalidated instead.
Imports Microsoft.Office.Core

Friend Class RibbonHost
    Private Shared m_ribbonUI As IRibbonUI

    Friend Shared Sub SetRibbon(ByVal ribbonUI As IRibbonUI)
        m_ribbonUI = ribbonUI
        ActivateRibbonTab()
    End Sub

    Friend Shared Sub ActivateRibbonTab()

        If m_ribbonUI Is Nothing Then
            Exit Sub
        End If
        ' Both branches of this test run the same steps: on version 14 and above the tab is
        ' activated by a late-bound call through CObj, otherwise by sending a key sequence to the
        ' active ribbon tab.
        If Not ExcelHost.FullCalcOnStart Then
            If (m_ribbonUI IsNot Nothing) AndAlso ExcelHost.IsVer14AndAbove Then
                CObj(m_ribbonUI).ActivateTab("tab_0")
            Else
                KeyboardHelper.SendKeysKeepingToggles(KeyboardHelper.KeySendTarget.kActiveRibbonTab, "%S{F6}", Nothing)
            End If
        Else

            If ExcelHost.IsVer14AndAbove Then
                CObj(m_ribbonUI).ActivateTab("tab_0")
            Else
                KeyboardHelper.SendKeysKeepingToggles(KeyboardHelper.KeySendTarget.kActiveRibbonTab, "%S{F6}", Nothing)
            End If
        End If

    End Sub

    Friend Shared Sub InvalidateControl(ByVal i_controlID As String)
        If m_ribbonUI Is Nothing Then
            Exit Sub
        End If
        ' An id that CustomUIState knows is a custom control and is invalidated by id; any other
        ' id is treated as a built-in control. An empty id, or an older host, invalidates the
        ' whole ribbon.
        If ExcelHost.IsVer14AndAbove AndAlso Not String.IsNullOrEmpty(i_controlID) Then
            Dim node As Xml.XmlElement = CustomUIState.getNode(i_controlID)
            If node IsNot Nothing Then
                m_ribbonUI.InvalidateControl(i_controlID)
            Else
                CObj(m_ribbonUI).InvalidateControlMso(i_controlID)
            End If
        Else
            m_ribbonUI.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' On version 14 and above node must not be Nothing, because its id attribute is read directly.
    ''' </summary>
    Friend Shared Sub InvalidateControl(ByVal node As Xml.XmlElement)
        If m_ribbonUI Is Nothing Then
            Exit Sub
        End If
        If ExcelHost.IsVer14AndAbove Then
            m_ribbonUI.InvalidateControl(node.GetAttribute("id"))
        Else
            m_ribbonUI.Invalidate()
        End If
    End Sub

End Class
