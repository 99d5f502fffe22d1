Imports System.Threading

''' <summary>
''' The engine of the add-in (SharedState.XlMain): made by the host when the login program hands over
''' its connectBase object, it holds the session and the open books and joins the add-in's jobs to
''' CaseBook, TempSheetTable, the operator and the data library.
''' </summary>
Public Class ESXlMain
    Private m_connectBase As Object
    Private m_syncContext As SynchronizationContext

    Public Sub New(ByVal connectBase As Object)
        m_connectBase = connectBase
    End Sub

    Public Sub Init(ByVal conn As CESTypeConnState, ByVal cmdXml As String, ByVal scax As String, ByVal xlHost As Integer, ByVal xlFormat As Integer, ByVal appPath As String, ByVal useDpi As Boolean, ByVal dpi As Single, ByVal oper As xlOperator)
    End Sub

    Public Property SyncContext As SynchronizationContext
        Get
            Return m_syncContext
        End Get
        Set(ByVal value As SynchronizationContext)
            m_syncContext = value
        End Set
    End Property

    Public Sub Invoke(ByVal callback As SendOrPostCallback, ByVal state As Object, ByVal async As Boolean)
    End Sub

    Public ReadOnly Property TabVisible As Boolean
    Public ReadOnly Property Security As Boolean
    Public ReadOnly Property IsDesigner As Boolean
    Public ReadOnly Property TmpLists As String = ""
    Public ReadOnly Property CaseLists As String = ""
    Public ReadOnly Property ShortCutLists As String = ""
    Public ReadOnly Property MoveDirect As Integer
    Public ReadOnly Property StatusBar As String = ""
    Public ReadOnly Property HideEditBox As Boolean
    Public ReadOnly Property IsLocalHost As Boolean
    Public ReadOnly Property Server As String = ""
    Public ReadOnly Property Port As Integer
    Public ReadOnly Property DB As String = ""
    Public ReadOnly Property UserLogin As String = ""

    Public Sub OnDisconnect()
    End Sub

    Public Sub CloseExcel()
    End Sub

    Public Shared Sub ReLogin()
    End Sub

    Public Sub CloseAiDlg()
    End Sub

    Public Sub UpdateGlobalVariable()
    End Sub

    Public Sub FillDataByCmdLogin(ByVal datasNode As String)
    End Sub
End Class
