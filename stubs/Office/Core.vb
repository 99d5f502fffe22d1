' Stands in for Office's shared object model (Microsoft.Office.Core: COM add-ins, command bars, the ribbon),
' the add-in connection interface (Extensibility), OLE pictures (stdole) and the VBA project model
' (Microsoft.Vbe.Interop), as Excel hands them to an add-in. Kept in memory.

Namespace Microsoft.Office.Core
    ''' <summary>The ribbon control a callback is made for.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
    End Interface

    ''' <summary>The loaded ribbon, handed to the add-in's onLoad callback.</summary>
    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
        Sub InvalidateControlMso(ControlID As String)
        Sub ActivateTab(ControlID As String)
    End Interface

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    ''' <summary>A ribbon control as the host passes it to a callback.</summary>
    Public Class RibbonControl
        Implements IRibbonControl
        Public Sub New(id As String, Optional tag As String = "")
            Me.Id = id : Me.Tag = tag
        End Sub
        Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
    End Class

    ''' <summary>The ribbon as the host keeps it: records which controls were invalidated and the active tab.</summary>
    Public Class RibbonUI
        Implements IRibbonUI
        Public ReadOnly Invalidated As New List(Of String)
        Public Property ActiveTab As String
        ''' <summary>
        ''' Only adds "*" to Invalidated, and no callback runs; in Office, invalidating makes the
        ''' host call the get callbacks of every control again.
        ''' </summary>
        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            Invalidated.Add("*")
        End Sub
        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            Invalidated.Add(ControlID)
        End Sub
        Public Sub InvalidateControlMso(ControlID As String) Implements IRibbonUI.InvalidateControlMso
            Invalidated.Add(ControlID)
        End Sub
        Public Sub ActivateTab(ControlID As String) Implements IRibbonUI.ActivateTab
            ActiveTab = ControlID
        End Sub
    End Class

    ''' <summary>A collection with Excel's 1-based, name-or-index default Item.</summary>
    Public Class OfficeList(Of T)
        Implements IEnumerable
        Friend ReadOnly List As New List(Of T)
        Private ReadOnly _key As Func(Of T, String)
        Friend Sub New(key As Func(Of T, String))
            _key = key
        End Sub
        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                If TypeOf Index Is String Then
                    For Each x In List
                        If String.Equals(_key(x), CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return x
                    Next
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= List.Count Then
                    Return List(CInt(Index) - 1)
                End If
                Throw New System.Runtime.InteropServices.COMException("Subscript out of range", &H8002000B)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Class COMAddIn
        Public Property ProgId As String
        Public Property Description As String
        ''' <summary>
        ''' A plain flag in this stub; in Office, setting Connect to True loads the add-in and calls
        ''' its OnConnection, and setting it to False disconnects it.
        ''' </summary>
        Public Property Connect As Boolean
        Public Property [Object] As Object
        Public Property Guid As String = System.Guid.NewGuid().ToString("B")
    End Class

    Public Class COMAddIns
        Inherits OfficeList(Of COMAddIn)
        Public Sub New()
            MyBase.New(Function(a) a.ProgId)
        End Sub
        ''' <summary>Registers a COM add-in with the host, as its installation does (Excel reads these from the registry).</summary>
        Public Function Register(progId As String, description As String) As COMAddIn
            Dim a As New COMAddIn With {.ProgId = progId, .Description = description}
            List.Add(a)
            Return a
        End Function
    End Class

    Public Class CommandBarControl
        Public Property Id As Integer = 1
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Parameter As String = ""
        Public Property BeginGroup As Boolean
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Style As MsoButtonStyle
        Public Property FaceId As Integer
        Public Property OnAction As String = ""
        Public Property Picture As stdole.IPictureDisp
        Public Property Parent As Object
        Public Sub Delete()
            Dim p = TryCast(Parent, CommandBarControls)
            If p IsNot Nothing Then p.List.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Event Click(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
        ''' <summary>Clicks the button: raises Click for its handlers.</summary>
        Public Sub Execute()
            Dim cancel As Boolean
            ' Only raises Click and ignores CancelDefault; unlike Office, no built-in action and
            ' no OnAction macro run.
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Inherits OfficeList(Of CommandBarControl)
        Public Sub New()
            MyBase.New(Function(c) c.Caption)
        End Sub
        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Parameter As Object = Nothing,
                            Optional Before As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBarControl
            Dim c As CommandBarControl = If(Type IsNot Nothing AndAlso CInt(Type) = MsoControlType.msoControlPopup, New CommandBarPopup, New CommandBarButton)
            ' Parent is the control collection here, which Delete relies on; in Office a control's
            ' Parent is the CommandBar that holds it.
            c.Parent = Me
            ' An Id only sets the number here, so the control keeps an empty Caption; Office gives
            ' a control added with a built-in Id that command's caption and action.
            If Id IsNot Nothing AndAlso Not TypeOf Id Is System.Reflection.Missing Then c.Id = CInt(Id)
            If Parameter IsNot Nothing AndAlso Not TypeOf Parameter Is System.Reflection.Missing Then c.Parameter = CStr(Parameter)
            If Before IsNot Nothing AndAlso Not TypeOf Before Is System.Reflection.Missing Then List.Insert(CInt(Before) - 1, c) Else List.Add(c)
            Return c
        End Function
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public Property Index As Integer
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New CommandBarControls
        Friend Bars As CommandBars
        Public Sub Delete()
            Bars.List.Remove(Me)
        End Sub
    End Class

    ''' <summary>Excel's command bars: the worksheet menu bar and the cell menu with its built-in Cut, Copy, Paste and Paste Special.</summary>
    Public Class CommandBars
        Inherits OfficeList(Of CommandBar)
        Public Property DisableCustomize As Object = False
        ''' <summary>The built-in commands run through ExecuteMso, in order.</summary>
        Public ReadOnly ExecutedMso As New List(Of String)
        Public Sub New()
            MyBase.New(Function(b) b.Name)
            Add("Worksheet Menu Bar", 6, True).Visible = True
            Dim cell = Add("Cell", 5)
            For Each b In {({21, "Cu&t"}), ({19, "&Copy"}), ({22, "&Paste"}), ({755, "Paste &Special..."})}
                cell.Controls.Add(MsoControlType.msoControlButton, b(0)).Caption = CStr(b(1))
            Next
        End Sub
        Public ReadOnly Property ActiveMenuBar As CommandBar
            Get
                Return List(0)
            End Get
        End Property
        Public Function Add(Optional Name As Object = Nothing, Optional Position As Object = Nothing, Optional MenuBar As Object = Nothing, Optional Temporary As Object = Nothing) As CommandBar
            Dim b As New CommandBar With {.Name = CStr(If(Name, "Custom " & (List.Count + 1))), .Bars = Me, .Index = List.Count + 1}
            List.Add(b)
            Return b
        End Function
        ''' <summary>
        ''' Type and Visible are ignored, so hidden controls are found too; in Office, Visible set
        ''' to True limits the search to visible controls.
        ''' </summary>
        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing, Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As CommandBarControl
            For Each b In List
                Dim c = Find(b.Controls, Id, Tag)
                If c IsNot Nothing Then Return c
            Next
            Return Nothing
        End Function
        Private Function Find(cs As CommandBarControls, id As Object, tag As Object) As CommandBarControl
            For Each c In cs.List
                If (id Is Nothing OrElse TypeOf id Is System.Reflection.Missing OrElse c.Id = CInt(id)) AndAlso
                   (tag Is Nothing OrElse TypeOf tag Is System.Reflection.Missing OrElse c.Tag = CStr(tag)) Then Return c
                If TypeOf c Is CommandBarPopup Then
                    Dim f = Find(DirectCast(c, CommandBarPopup).Controls, id, tag)
                    If f IsNot Nothing Then Return f
                End If
            Next
            Return Nothing
        End Function
        Public Sub ExecuteMso(idMso As String)
            ' Only records the name; Office runs the built-in command.
            ExecutedMso.Add(idMso)
        End Sub
    End Class
End Namespace

Namespace Extensibility
    Public Interface IDTExtensibility2
        Sub OnConnection(Application As Object, ConnectMode As ext_ConnectMode, AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(RemoveMode As ext_DisconnectMode, ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
    End Interface
End Namespace

Namespace stdole
    Public Interface IPictureDisp
    End Interface
End Namespace

Namespace Microsoft.Vbe.Interop
    Public Class CodeModule
        Public ReadOnly Property Text As New Text.StringBuilder
        ''' <summary>
        ''' Appends the text at the end here; Office inserts it at the top of the module, ahead of
        ''' any procedures.
        ''' </summary>
        Public Sub AddFromString(S As String)
            Text.AppendLine(S)
        End Sub
    End Class

    Public Class VBComponent
        Public Property Name As String
        Public Property Type As vbext_ComponentType
        Public ReadOnly Property CodeModule As New CodeModule
    End Class

    Public Class VBComponents
        Inherits Microsoft.Office.Core.OfficeList(Of VBComponent)
        Public Sub New()
            MyBase.New(Function(c) c.Name)
            List.Add(New VBComponent With {.Name = "ThisWorkbook", .Type = vbext_ComponentType.vbext_ct_Document})
        End Sub
        Public Function Add(ComponentType As vbext_ComponentType) As VBComponent
            Dim n = 1
            While List.Any(Function(c) c.Name = "Module" & n) : n += 1 : End While
            ' Every component type is named ModuleN here; Office names class modules Class1,
            ' Class2 and so on.
            Dim m As New VBComponent With {.Name = "Module" & n, .Type = ComponentType}
            List.Add(m)
            Return m
        End Function
    End Class

    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class
End Namespace
