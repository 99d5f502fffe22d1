Partial Public Class ESXlMain

    Public Function SaveCase(ByVal beforeClose As Boolean, ByVal noForm As Boolean, ByVal askFillNext As Boolean, ByVal tempSave As Boolean, ByRef errMsg As String, ByVal resave As Boolean) As Boolean
    End Function

    Public Sub OnSave(ByVal fullName As String, ByRef cancel As Boolean)
    End Sub

    Public Sub SaveLocal(ByVal path As String)
    End Sub

    Public Function CaseSaveAs(ByVal filePath As String, ByVal rtId As String, ByVal rtName As String, ByRef nextWfts As String) As String
        Return ""
    End Function

    Public Sub SaveAsRep(ByVal rcId As String, ByVal nameType As String, ByVal num As Integer, ByRef caseName As String, ByVal fileType As CESEnum_ExportFileType, ByVal quiet As Boolean, ByVal waterMarkXml As String)
    End Sub

    Public Sub RaiseOnTime(ByVal due As Date, ByVal fullPath As String)
    End Sub

    Public Sub RaiseOnTimingSave(ByVal due As Date, ByVal fullPath As String)
    End Sub
End Class
