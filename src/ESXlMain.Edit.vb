Imports Microsoft.Office.Interop.Excel

Partial Public Class ESXlMain

    Public Sub SheetChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal sameMergeArea As Boolean)
    End Sub

    Public Sub SelectionChange(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, ByVal locked As Boolean, ByVal activate As Boolean)
    End Sub

    Public Sub SheetBeforeDoubleClick(ByVal sheetId As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer)
    End Sub

    Public Sub SheetBeforeRightClick(ByVal sh As Object, ByVal target As Range, ByRef cancel As Boolean)
    End Sub

    Public Sub SheetFollowHyperlink(ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer, ByVal closeAfterOpenLink As Boolean)
    End Sub

    Public Sub InsertRow(ByVal tabStyle As Integer, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
    End Sub

    Public Sub DeleteRC(ByVal tabStyle As Integer, ByVal sheetId As Integer, ByVal base As Integer, ByVal num As Integer)
    End Sub

    Public Sub AddLink(ByVal path As String, ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer)
    End Sub

    Public Sub AddPicture(ByVal path As String, ByVal sheetId As Integer, ByVal row As Integer, ByVal col As Integer)
    End Sub

    Public Sub PastePicFromClipboard()
    End Sub

    Public Sub OnCtrlV()
    End Sub

    Public Sub OnPasteVOnly()
    End Sub

    Public Sub AddInitData(ByVal fieldName As String, ByVal value As Object, ByVal bAdd As Boolean)
    End Sub

    Public Sub AddInitData(ByVal rtId As String, ByVal destFieldName As String, ByVal srcField As Object, ByVal isValue As Boolean)
    End Sub

    Public Function GetFieldAddress(ByVal fieldName As String, ByRef address As String, ByRef r1 As Integer, ByRef c1 As Integer, ByRef rowCount As Integer, ByRef colCount As Integer, ByRef sheetId As Integer) As Boolean
    End Function

    Public Function GetTmpFldNameByRng(ByVal bookName As String, ByVal sheetName As String, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer) As String
        Return ""
    End Function

    Public Sub OpenCellSelector(ByRef address As String)
    End Sub

    Public Function ProtectBook(ByVal pwd As String) As Boolean
    End Function

    Public Function UnProtectBook(ByVal pwd As String, ByVal forSave As Boolean) As Boolean
    End Function

    Public Sub FormControlEvent(ByVal sheetId As Integer, ByVal shapeName As String)
    End Sub

    Public Sub ShapeAction(ByVal sheetId As Integer, ByVal shapeName As String)
    End Sub

    Public Sub PopTree(ByVal treeName As String)
    End Sub
End Class
