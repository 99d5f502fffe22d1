' Internal contract with two members: one shows a list at screen coordinates for a cell and
' returns the selection, filter, data type and tab style through ByRef arguments; the other
' applies property text with an operator.
Imports ESCore3
Imports ESCore.Utils

Interface IExcelAddinBridge
    Function DisplayControlList(ByVal x As Integer, ByVal y As Integer, ByVal row As Integer, ByVal col As Integer, ByVal height As Integer, ByRef selection As Integer, ByRef filter As String, Optional ByRef dataType As CESEnum_BaseType = CESEnum_BaseType.String, Optional ByRef tabStyle As ESClient10.CESEnum_TabStyle = CType(0, ESClient10.CESEnum_TabStyle)) As Boolean
    Sub SetPopupProperty(ByVal propertyText As String, ByVal operation As ESClient10.xlOperator)
End Interface
