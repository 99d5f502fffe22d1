''' <summary>
''' Path kinds given explicit values 1 to 10, so the default value 0 matches no member.
''' </summary>
Public Enum CESEnum_pathType
    ''' <summary>
    ''' 模板书临时保存到本地
    ''' </summary>
    ''' <remarks></remarks>
    SaveTmp2Local = 1
    SaveRep2Local = 2
    ExportForm = 3
    ExportData = 4
    ImportData = 5
    ExportTmpPath = 6
    ImportTmpPath = 7
    ExportTmpWordPath = 8
    CreateWordPath = 9

    BatchImportExcelPath = 10

End Enum
