' Stands in for the entities, collections and filters of the maker's data library (ESIntefaces). An entity's
' properties are the columns of its table in the store (Store.sql); repositories fill them by name.
Imports System.Xml

Namespace ESIntefaces
    Public Interface IESList
        ReadOnly Property ItemType As Type
        Sub AddItem(ByVal item As Object)
    End Interface

    ''' <summary>
    ''' A list kept in order and by key (0-based): Item takes a position, or a key when given a String.
    ''' Items added without a key are keyed by their KeyName property.
    ''' </summary>
    Public Class ESList(Of T)
        Implements IESList, IEnumerable
        Protected ReadOnly Items As New List(Of T)
        Protected ReadOnly Keys As New List(Of String)
        Protected Overridable ReadOnly Property KeyName As String
            Get
                Return "Name"
            End Get
        End Property

        Public ReadOnly Property ItemType As Type Implements IESList.ItemType
            Get
                Return GetType(T)
            End Get
        End Property
        Public Sub AddItem(ByVal item As Object) Implements IESList.AddItem
            Dim p = GetType(T).GetProperty(KeyName)
            Add(If(p Is Nothing, CStr(Items.Count), CStr(p.GetValue(item, Nothing))), CType(item, T))
        End Sub
        Public Sub Add(ByVal key As Object, ByVal item As T, Optional ByVal before As Integer = 0)
            Keys.Add(CStr(key))
            Items.Add(item)
        End Sub
        Public Sub AddRange(ByVal list As IEnumerable(Of T))
            For Each i In list
                AddItem(i)
            Next
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Object) As T
            Get
                If TypeOf index Is String Then
                    Dim i = IndexOfKey(CStr(index))
                    Return If(i < 0, Nothing, Items(i))
                End If
                Return Items(CInt(index))
            End Get
        End Property
        Private Function IndexOfKey(ByVal key As String) As Integer
            Return Keys.FindIndex(Function(k) String.Equals(k, key, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function ContainsKey(ByVal key As Object) As Boolean
            Return IndexOfKey(CStr(key)) >= 0
        End Function
        Public Function Exists(ByVal key As Object) As Boolean
            Return ContainsKey(key)
        End Function
        Public Sub Remove(ByVal key As Object)
            Dim i = IndexOfKey(CStr(key))
            If i < 0 Then Exit Sub
            Keys.RemoveAt(i)
            Items.RemoveAt(i)
        End Sub
        Public Sub Clear()
            Keys.Clear()
            Items.Clear()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function ToArray() As T()
            Return Items.ToArray()
        End Function
        Public Function Find(ByVal match As Predicate(Of T)) As T
            Return Items.Find(match)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A record of a list whose items the add-in only passes on (id, name and owner).</summary>
    Public Class ESItem
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property ParentId As Integer
    End Class

    Public Class ESDept
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property ParentId As Integer
        Public Property IsOuter As Boolean
    End Class
    Public Class ESRole
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property BuiltIn As Boolean
    End Class
    Public Class ESUser
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property LoginName As String = ""
        Public Property DeptId As Integer
        Public Property OrgId As Integer
        Public Property UserType As Integer
        Public Property IsDesigner As Boolean
        Public Property LinkId As String = ""
    End Class
    Public Class ESDepts : Inherits ESList(Of ESDept) : End Class
    Public Class ESRoles : Inherits ESList(Of ESRole) : End Class
    Public Class ESUsers : Inherits ESList(Of ESUser) : End Class
    Public Class ESRoleGroups : Inherits ESList(Of ESItem) : End Class
    Public Class ESRoleClasses : Inherits ESList(Of ESItem) : End Class
    Public Class ESDataDomains : Inherits ESList(Of ESItem) : End Class
    Public Class ESDBFields : Inherits ESList(Of ESItem) : End Class
    Public Class ESDBTables : Inherits ESList(Of ESItem) : End Class
    Public Class ESStdDropdowns : Inherits ESList(Of ESItem) : End Class
    Public Class ESStdFormControls : Inherits ESList(Of ESItem) : End Class
    Public Class ESStdLists : Inherits ESList(Of ESItem) : End Class
    Public Class ESWebApis : Inherits ESList(Of ESItem) : End Class
    Public Class ESStdTree : Inherits ESItem : End Class
    Public Class ESStdTrees : Inherits ESList(Of ESStdTree) : End Class
    Public Class ESFillStds : Inherits ESList(Of ESItem) : End Class
    Public Class ESStd2dBarCodes : Inherits ESList(Of ESStd2dBarCode) : End Class
    Public Class ESTmpWords : Inherits ESList(Of ESItem) : End Class
    Public Class ESTmpClasss : Inherits ESList(Of ESItem) : End Class
    Public Class cMenus : Inherits ESList(Of ESItem) : End Class
    Public Class cBOs : Inherits ESList(Of ESItem) : End Class
    Public Class cESBanners : Inherits ESList(Of ESItem) : End Class
    Public Class cESDataSources : Inherits ESList(Of ESItem) : End Class
    Public Class ESStdClass : Inherits ESList(Of ESItem) : End Class
    Public Class ESWebApiClass : Inherits ESList(Of ESItem) : End Class
    Public Class ESViewClass : Inherits ESList(Of ESItem) : End Class
    Public Class cRuleCadWriters : Inherits ESList(Of ESItem) : End Class

    Public Class ESStd2dBarCode
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property CodeType As Integer
        Public Property SplitChars As String = ""
    End Class

    Public Class cTmp
        Public Property RtId As String = ""
        Public Property Name As String = ""
        Public Property RtName As String = ""
        Public Property ClassId As Integer
        Public Property QryOnly As Boolean
        Public Property FileFormat As Integer
        Public Property HasWorkflow As Boolean
        Public Property DesignerId As Integer
        Public Property Prop As New cTmpProp
    End Class
    Public Class cTmps : Inherits ESList(Of cTmp) : End Class
    Public Class cTmpProp
        Public Property RtId As String = ""
        Public Property ProtectPwd As String = ""
        Public Property ProtectType As CESEnum_ProtectType
        Public Property ProtectOnOpen As Boolean
        Public Property LockFormula As Boolean
        Public Property SelLockedCell As Boolean
        Public Property SetFormat As Boolean
        Public Property CalculationFormula As Boolean
        Public Property CalculationFormulaUpd As Boolean
        Public Property SaveFile As Boolean
        Public Property TimingSave As Boolean
        Public Property TimingSaveInterval As Integer
        Public Property TimingSaveIntervalUnit As CESEnum_TimeUnit
        Public Property AutoSaveFillRtfIds As String = ""
        Public Property MergeLink As Boolean
        Public Property CheckValid As Boolean
    End Class
    Public Class cTmpOpGroup
        Public Property Id As Integer
        Public Property RtId As String = ""
        Public Property TId As Integer
        Public Property Name As String = ""
        Public Property Ops As String = ""
    End Class

    Public Class cUserTmpAcl
        Public Property UserId As Integer
        Public Property RtId As String = ""
        Public Property create As Boolean
        Public Property export As Boolean
        Public Property print As Boolean
        Public Property saveLocal As Boolean
        Public Property deleteDetail As Boolean
    End Class

    Public Class ESSheetProp
        Public Property RtId As String = ""
        Public Property Sh As Integer
        Public Property PropType As Integer
        Public Property PropName As String = ""
        Public Property PropValue1 As String = ""
        Public Property PropValue2 As String = ""
        Public Property DisplayValue As String = ""
        Public Sub Reset()
            PropName = "" : PropValue1 = "" : PropValue2 = "" : DisplayValue = ""
        End Sub
    End Class

    ''' <summary>A sheet's watermark: the text, whose field references ("T3.F2") the add-in fills in.</summary>
    Public Class ESWaterMarking
        Public Property Word As String = ""
        Public Function ToXml(Optional ByVal p1 As Boolean = False) As String
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateElement("WaterMarking")).Attributes.Append(doc.CreateAttribute("word")).Value = Word
            Return doc.OuterXml
        End Function
    End Class

    Public Class ESSignRcInfo
        Public Property RtfId As Object
        Public Property RtId As Object
        Public Property RttId As Object
        Public Property SignId As Object
        Public Property changed As Object
    End Class
    Public Class ESSignRcInfos : Inherits ESList(Of ESSignRcInfo) : End Class

    ' Filters: the add-in sets them, the repositories read them.
    Public Class CESType_FilterRule
        Public Property Ids As String = ""
        Public Property Names As String = ""
        Public Property Op As String = ""
        Public Property rtIds As String = ""
        ''' <summary>Rule types wanted, a comma list ("" for any).</summary>
        Public Property RuleType As String = ""
        Public Property SuperRuleType As Integer = -1
        Public Property wftId As Integer
        Public Property ContainDisabled As Boolean
    End Class
    Public Class CESType_FilterDropdown
        Public Property ClassId As Integer
        Public Property DesignerId As Integer
        Public Property Name As String = ""
        Public Property NotMultiFlds As Boolean
        Public Property stdType As Integer = -1
        Public Property StdTypeIsExcludeFilter As Boolean
        Public Property StdTypes As String = ""
    End Class
    Public Class CESType_FilterWebApi
        Public Property ClassId As Integer
        Public Property DesignerId As Integer
    End Class
    Public Class CESType_FilterObj
        Public Property ObjTypes As String = ""
        Public Property OpType As Integer
        Public Property rtClassId As Integer
        Public Property UserId As Integer
    End Class
    Public Class CESType_FilterTable
        Public Property Name As String = ""
    End Class
    Public Class CESType_FilterRtTable
        Public Property RtId As String = ""
    End Class
    Public Class CESType_DataFilterCond
        Public Property CondList As New List(Of CESType_DataFilterCondItem)
    End Class
    Public Class CESType_DataFilterCondItem
        Public Property op As Object
        Public Property TName As Object
        Public Property FName As Object
        Public Property v As Object
        Public Property v1 As Object
        Public Property DateValueType As Object
        Public Property BaseType As Object
        Public Property LeftBracket As Object
        Public Property RightBracket As Object
        Public Property Logic As Object
    End Class
    Public Class CESType_AclRule
        Public Property RWScope As Integer
        Public Property RWDeptSet As String = ""
        Public Property RWRoleSet As String = ""
        Public Property DesignAllUserIds As String = ""
    End Class
    Public Class CESType_LoginRule
    End Class
    ''' <summary>A user's options: ribbon tab and security mode, Enter direction (0 right, 1 down), status bar
    ''' text, formula bar, and the templates of the shortcut bar (comma list of RtId).</summary>
    Public Class CESType_UserOption
        Public Property UserId As Integer
        Public Property TabVisible As Boolean = True
        Public Property Security As Boolean
        Public Property MoveDirect As Integer = 1
        Public Property StatusBar As String = ""
        Public Property HideEditBox As Boolean
        Public Property ShortCuts As String = ""
    End Class
End Namespace
