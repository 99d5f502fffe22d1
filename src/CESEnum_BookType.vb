''' <summary>
''' BkNone is -1, so an unset value of this type means BkGeneral, not none.
''' </summary>
Public Enum CESEnum_BookType
    BkNone = -1
    ''' <summary>
    ''' 正常模板书
    ''' </summary>
    ''' <remarks></remarks>
    BkGeneral = 0
    ''' <summary>
    ''' 临时模板书
    ''' </summary>
    ''' <remarks></remarks>
    BkTmp = 1
    ''' <summary>
    ''' 有案件号的案件书
    ''' </summary>
    ''' <remarks></remarks>
    BkCase = 2

End Enum
