''' <summary>
''' 描述表格单元范围的类（内部表示采用1,2,3.。。）
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Public Class XlRange
    ' 起始行，起始列，终止行，终止列
    ' 起始行，起始列是左上角位置，终止行，终止列是右下角位置
    Public Row1 As Integer
    Public Column1 As Integer
    Public Row2 As Integer
    Public Column2 As Integer
    ''' 单元格范围所在的工作表，内部存取采用序号（工作表序号）
    Public sheetIdx As Integer

    ''' <summary>
    ''' 设置单元格范围
    ''' </summary>
    ''' <param name="r1_">起始行</param>
    ''' <param name="c1_">起始列</param>
    ''' <param name="r2_">终止行，若未给出则假定区域只有一行，终止行=起始行</param>
    ''' <param name="c2_">终止列，若未给出则假定区域只有一列，终止列=起始列</param>
    ''' <param name="sheetIdx_">所在的工作表</param>
    ''' <remarks></remarks>
    Public Sub SetRng(ByVal r1_ As Integer, ByVal c1_ As Integer, Optional ByVal r2_ As Integer = -1, Optional ByVal c2_ As Integer = -1, Optional ByVal sheetIdx_ As Integer = -1)
        ' A start value of 0 or less leaves the current start unchanged, and so does a sheet index
        ' of 0 or less. A negative end (the default) copies the start after it is updated, so
        ' SetRng(3, 2) gives a one-cell range at row 3, column 2. An end of 0 is stored as 0.
        If r1_ > 0 Then Row1 = r1_
        If c1_ > 0 Then Column1 = c1_
        If r2_ < 0 Then
            Row2 = Row1
        Else
            Row2 = r2_
        End If
        If c2_ < 0 Then
            Column2 = Column1
        Else
            Column2 = c2_
        End If
        If sheetIdx_ > 0 Then sheetIdx = sheetIdx_
    End Sub
    ''' <summary>
    ''' 获取单元格范围信息
    ''' </summary>
    ''' <param name="r1_">起始行</param>
    ''' <param name="c1_">起始列</param>
    ''' <param name="r2_">终止行</param>
    ''' <param name="c2_">终止列</param>
    ''' <param name="sheetIdx_">所在工作表.</param>
    ''' <remarks></remarks>
    Public Sub GetRngInfo(ByRef r1_ As Integer, ByRef c1_ As Integer, Optional ByRef r2_ As Integer = 0, Optional ByRef c2_ As Integer = 0, Optional ByRef sheetIdx_ As Integer = 0)
        r1_ = Row1
        c1_ = Column1
        r2_ = Row2
        c2_ = Column2
        sheetIdx_ = sheetIdx
    End Sub

    Public Function Clone() As XlRange
        Dim b As New XlRange()
        ' Copies through SetRng, so the new object has its own fields, and later changes to either
        ' range do not affect the other.
        b.SetRng(Row1, Column1, Row2, Column2, sheetIdx)
        Clone = b
    End Function
End Class
