''' <summary>
''' Xlsm and Xlsb take implicit values 2 and 3, following Xls = 1.
''' </summary>
Public Enum CESEnum_fileFormat
    Xlsx = 0
    Xls = 1
    ''' <summary>
    ''' supports large file but slow when open
    ''' </summary>
    ''' <remarks></remarks>
    Xlsm
    Xlsb
End Enum
