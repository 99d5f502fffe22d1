''' <summary>
''' 简单表格 
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class XlTable
    Private m_iTabId As Integer
    Private m_sTabName As String
    Private m_sLocalName As String
    ' 表格类别
    Private m_iStyle As CESEnum_TabStyle
    '
    ' 表格范围
    Private m_oRng0 As XlRange
    Private m_oRng As XlRange
    ' 记录数
    Private m_iRecNum0 As Integer
    ''' <summary>
    ''' Working record count. InitRng sets it equal to the initial count above; after that it
    ''' changes independently.
    ''' </summary>
    Private m_iRecNum As Integer
    Private m_iStep As Integer
    Private m_iSheetId As Integer
    Private m_bIsCross As Boolean   '是不是将本表作为交叉表
    ' 字段集合
    Private m_oCFlds As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Stored as 1 or 0 and exposed through ExtDownward and ExtRightward; any other value reads as
    ''' False.
    ''' </summary>
    Private m_iExtendable As Integer
    Private m_iExtendable1 As Integer
    '
    ' 表中所有字段的名称列表。
    ' 表结构产生之后，这个不发生变化。
    Private m_sFlds As String
    ' 已经插入到的最大记录数，这个随着表数据的变化而发生变化。
    Private m_iMaxRn As Integer
    Private m_bCreated As Boolean
    ''' 是否有效
    Private m_bStatus As Boolean
    '
    ' 主要用于加载历史表时，保存原来的字段数，出现在任务表
    Private m_iFldCount As Integer
    '
    ' 只用于 HIS_query表
    ' 定义此表需要输入
    '
    Private m_bRequired As Boolean
    Public Property Required As Boolean
        Get
            Required = m_bRequired
        End Get
        Set(ByVal Value As Boolean)
            m_bRequired = Value
        End Set
    End Property

    Public Property Created As Boolean
        Get
            Created = m_bCreated
        End Get
        Set(ByVal Value As Boolean)
            m_bCreated = Value
        End Set
    End Property

    ' 表ID
    Public Property TabId() As Integer
        Get
            TabId = m_iTabId
        End Get
        Set(ByVal Value As Integer)
            ' Also sets LocalName to "T" followed by the id, e.g. 12 gives "T12", replacing any
            ' earlier LocalName. Setting LocalName afterwards replaces it in turn.
            m_iTabId = Value
            m_sLocalName = "T" & Value
        End Set
    End Property
    ' 表名
    Public Property TabName() As String
        Get
            TabName = m_sTabName
        End Get
        Set(ByVal Value As String)
            m_sTabName = Value
        End Set
    End Property
    ' (本地)表名 , 
    ' "T"&tabid
    Public Property LocalName() As String
        Get
            LocalName = m_sLocalName
        End Get
        Set(ByVal Value As String)
            m_sLocalName = Value
        End Set
    End Property
    ' 表格式
    Public Property Style() As CESEnum_TabStyle
        Get
            Style = m_iStyle
        End Get
        Set(ByVal Value As CESEnum_TabStyle)
            m_iStyle = Value
        End Set
    End Property
    ' 工作表：Sheet?
    '
    Public Property SheetId() As Integer
        Get
            SheetId = m_iSheetId
        End Get
        Set(ByVal Value As Integer)
            m_iSheetId = Value
        End Set
    End Property
    ' 初始范围
    Public Property OriginalRange() As XlRange
        Get
            OriginalRange = m_oRng0
        End Get
        Set(ByVal Value As XlRange)
            ' The range object is stored by reference, so later changes made through the caller's
            ' object also change this table's range.
            m_oRng0 = Value
        End Set
    End Property
    ' 最大范围
    Public Property CurrentRange() As XlRange
        Get
            CurrentRange = m_oRng
        End Get
        Set(ByVal Value As XlRange)
            ' Shared by reference the same way as OriginalRange. InitRng writes into whichever
            ' object is held here at the time.
            m_oRng = Value
        End Set
    End Property

    ' 记录数(初始值)
    Public Property RecNum0() As Integer
        Get
            RecNum0 = m_iRecNum0
        End Get
        Set(ByVal Value As Integer)

            m_iRecNum0 = Value
        End Set
    End Property
    ' 记录数：在数据操作中使用
    ' 记录数随着数据的变化而发生变化
    Public Property RecNum() As Integer
        Get
            RecNum = m_iRecNum

        End Get
        Set(ByVal Value As Integer)
            m_iRecNum = Value
        End Set
    End Property


    ' 在按行（向下）扩展时，每一行占用多少列
    Friend Property [Step]() As Integer
        Get
            [Step] = m_iStep
        End Get
        Set(ByVal Value As Integer)
            m_iStep = Value
        End Set
    End Property

    ' 字段个数，这个是确定下来之后，不发生变化的
    Public ReadOnly Property FieldNum() As Integer
        Get
            ' Counts the fields added through AddFld.
            FieldNum = m_oCFlds.Count
        End Get
    End Property

    ' 考虑到表结构发生变化时，需要加载历史文件，并以此创建虚拟表格，加载历史文件的内容
    ' 所以引入m_iFieldCount
    ' 这个数量不是表实际保存的数量！！！！！
    Public Property FieldCount As Integer
        Get
            ' Falls back to the real field count only when no value was set and the table is
            ' valid. With three fields and nothing assigned, this gives 3 when Status is True and
            ' 0 when Status is False.
            If m_iFldCount = 0 And m_bStatus Then FieldCount = m_oCFlds.Count Else FieldCount = m_iFldCount
        End Get
        Set(ByVal Value As Integer)
            m_iFldCount = Value
        End Set
    End Property
    ' index: 索引，用来获取字段（行标）
    ' 这个用字段代号获取,
    '
    Default Public ReadOnly Property Item(ByVal index) As XlField
        Get
            ' Errors are suppressed, so a missing key or an out-of-range position returns Nothing
            ' instead of throwing. The untyped index can be a 1-based position or the key given by
            ' AddFld.
            On Error Resume Next
            Item = m_oCFlds.Item(index)
        End Get
    End Property
    ' 是不是跨域表格
    Public Property IsCross As Boolean
        Get
            IsCross = m_bIsCross
        End Get
        Set(ByVal Value As Boolean)
            m_bIsCross = Value
        End Set
    End Property
    ' 向下扩展
    Public Property ExtDownward As Boolean
        Get
            ExtDownward = (m_iExtendable = 1)
        End Get
        Set(ByVal Value As Boolean)
            ' Stored as 1 or 0; the getter above reads True only for 1.
            m_iExtendable = IIf(Value, 1, 0)
        End Set
    End Property
    ' 向右扩展
    Public Property ExtRightward() As Boolean
        Get
            ExtRightward = (m_iExtendable1 = 1)
        End Get
        Set(ByVal Value As Boolean)
            m_iExtendable1 = IIf(Value, 1, 0)
        End Set
    End Property
    '
    ' 已经插入的最大记录数
    Public Property MaxRn() As Integer
        Get
            MaxRn = m_iMaxRn
        End Get
        Set(ByVal value As Integer)
            m_iMaxRn = value
        End Set
    End Property

    ' 字段列表
    Public Property FldsList As String
        Get
            FldsList = m_sFlds
        End Get
        Set(ByVal value As String)
            m_sFlds = value
        End Set
    End Property
    ' TRUE: VALID
    ' FALSE: NOT VALID
    ' 记录是否有效。
    '
    Public Property Status As Boolean
        Get
            Status = m_bStatus
        End Get
        Set(ByVal value As Boolean)
            m_bStatus = value
        End Set
    End Property

    Public Sub AddFld(ByVal itm As XlField)
        ' The field's LocalName is the collection key, so Item can find the field by that name.
        ' Adding a second field with the same key makes Collection.Add throw.
        m_oCFlds.Add(itm, itm.LocalName)
    End Sub

    ''' <summary>
    ''' 新建一个表对象
    ''' 设置缺省属性：有效
    ''' 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Both ranges start as separate objects, and Status starts True so FieldCount falls back
        ' to the field count.
        m_oRng0 = New XlRange
        m_oRng = New XlRange
        m_oCFlds = New Collection
        m_bStatus = True

    End Sub
    Public Sub InitRng(ByVal r1_ As Integer, ByVal c1_ As Integer, ByVal r2_ As Integer, ByVal c2_ As Integer)
        ' Both ranges get the same coordinates but stay separate objects. The sheet comes from
        ' SheetId, which must be set first, because a value of 0 or less leaves each range's sheet
        ' unchanged.
        m_oRng0.SetRng(r1_, c1_, r2_, c2_, m_iSheetId)
        m_oRng.SetRng(r1_, c1_, r2_, c2_, m_iSheetId)
        ' The initial record count depends on Style, so Style must be set before this call. simple
        ' gives 1, byRow gives the row span (rows 3 to 7 give 5) and byCol the column span; any
        ' other style keeps the previous count.
        If m_iStyle = CESEnum_TabStyle.simple Then
            m_iRecNum0 = 1
        ElseIf m_iStyle = CESEnum_TabStyle.byRow Then
            m_iRecNum0 = r2_ - r1_ + 1
        ElseIf m_iStyle = CESEnum_TabStyle.byCol Then
            m_iRecNum0 = c2_ - c1_ + 1
        End If
        ' The working count restarts from the initial one on every call.
        m_iRecNum = m_iRecNum0
    End Sub
End Class
