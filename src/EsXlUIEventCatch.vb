' Creates an EsXlUI.ESXlUIEvent in the constructor and handles its events by forwarding each one
' to the shared main objects. The paper-size and enable-Excel handlers return their result through
' a ByRef argument that the raiser reads back.
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Public Class EsXlUIEventCatch

    Private WithEvents m_oESxlUIEvent As EsXlUI.ESXlUIEvent

    Public Sub New()
        Me.m_oESxlUIEvent = New EsXlUI.ESXlUIEvent
    End Sub

    Private Sub cESM_ReLogin() Handles m_oESxlUIEvent.ReLogin
        Call ESXlMain.ReLogin()
    End Sub

    Private Sub cESM_OpenCellSelector(ByRef i_Value As String) Handles m_oESxlUIEvent.OpenCellSelector
        Call SharedState.XlMain.OpenCellSelector(i_Value)
    End Sub

    ''' <summary>
    ''' The integer from the event is cast to Excel's XlPaperSize enumeration before being checked.
    ''' </summary>
    Public Sub OnIsSupportPaperSize(ByVal paperNo As Integer, ByRef ans As Boolean) Handles m_oESxlUIEvent.IsSupportPaperSize
        ans = SharedState.Operator.IsSupportPaperSize(CType(paperNo, Microsoft.Office.Interop.Excel.XlPaperSize))
    End Sub
    Public Sub OnEnableExcel(ByVal enable As Boolean, ByRef ans As Boolean) Handles m_oESxlUIEvent.EnableExcel
        ans = SharedState.Operator.EnableExcel(enable)
    End Sub
End Class
