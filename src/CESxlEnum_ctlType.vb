Public Enum CESxlEnum_ctlType
    ''' <summary>
    ''' Negative values mark hidden and read-only cells; -2, 1, 2, 7 and 8 are not members.
    ''' </summary>
    eXlHidden = -3 '隐藏cell 不锁有颜色 任何人都可见
    eXlReadOnly = -1    '只读的cell 不锁有颜色
    eXlGeneral = 0  '普通的cell可写 红色可选
    eXlDropDown = 3 'sql下拉  橙色可选
    eXlTree = 4 '字典
    eXlListSel = 5  ' 数据列表可选
    eXlDynamic = 6 '数据列表可选（联动后）
    eXlInfoCollection = 9   '信息采集器
    eXlPic = 10  '上传图片控件
    eXlLink = 11  '附件上传控件
    eXlDate = 12    '日期控件
    eXlSignature = 13 '手写签名
    eXlOCR = 14  'ocr控件
End Enum
