Partial Public Class ESXlMain

    Public Sub PrintReport(ByVal quiet As Boolean)
    End Sub

    Public Sub PrintRep(ByVal rcId As String, ByVal sheetName As String, ByVal useCustom As Boolean, ByVal printerName As String)
    End Sub

    Public Function CheckPrintTimes() As Boolean
    End Function

    Public Sub AfterPrint()
    End Sub

    Public Sub ExportExl(ByVal fileName As String, ByVal shNames As List(Of String), ByVal data As Object)
    End Sub

    Public Sub ExportExl2(ByVal fileName As String, ByVal shName As String, ByVal iSheet As Integer, ByVal data As Object, ByVal startRow As Integer)
    End Sub

    Public Sub ImportData(ByVal fileName As String, ByVal rcIds As String, ByRef shNames As List(Of String), ByRef data As Object)
    End Sub

    Public Function ReadXlsData(ByVal fileName As String, ByVal cursor As Integer, ByVal fetchSize As Integer, ByRef toTheEnd As Boolean) As Object
        Return Nothing
    End Function

    Public Function NewWordReport(ByVal rtKey As String, ByVal keyType As Integer) As Boolean
    End Function

    Public Sub AddWordParam(ByVal paramName As String, ByVal value As Object)
    End Sub
End Class
