''' <summary>
''' Several names share values: esByNo, esbylogin and esByPattern are all 3, and esByAlias and
''' esByRt are both 4.
''' </summary>
Public Enum CESEnum_KeyName
    esById = 1
    esbyname = 2

    esByNo = 3
    esbylogin = 3
    esByAlias = 4
    esByRt = 4
    esByPattern = 3
    esByObjId = 5
End Enum
