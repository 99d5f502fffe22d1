Partial Public Class ESXlMain

    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal bShortCut As Boolean)
    End Sub

    Public Sub NewCase(ByVal rtId As String, ByVal rtName As String, ByVal isNextOne As Boolean, ByVal keyOfLastbook As String, ByVal isCaxForm As Boolean, ByVal needRestoreWorkBench As Boolean, ByVal rcId As String, ByVal caller As Object, ByVal bannerId As Integer, ByVal recent As Boolean, ByVal srcBook As Object)
    End Sub

    Public Function NewReport(ByVal rtKey As String, ByVal closePre As Boolean, ByVal keyType As Integer) As Boolean
    End Function

    Public Sub OpenCase(ByVal rcId As String, ByVal isReadonly As Boolean, ByVal wiId As String, ByVal hideSpec As String, ByVal isCaxForm As Boolean, ByVal recent As Boolean, ByVal caller As Object, ByVal noCheckAuth As Boolean, ByVal isPreview As Boolean, ByVal bannerId As Integer, ByVal isHidden As Boolean, ByVal externalRules As String, ByVal activate As Boolean, ByVal canUpd As Boolean, ByVal canRedo As Boolean, ByVal showWi As Boolean, ByVal forceRefresh As Boolean, ByVal isAudit As Boolean)
    End Sub

    Public Sub CaseCopyNew(ByVal fromActive As Boolean)
    End Sub

    Public Sub ResaveCase(ByVal rcId As String, ByRef succeed As Boolean)
    End Sub

    Public Sub OpenWi(ByVal rcId As String, ByVal wiId As String, ByVal redo As Boolean)
    End Sub

    Public Sub DealWi(ByVal rcId As String, ByVal wiId As String, ByVal bannerId As Integer)
    End Sub

    Public Function ReturnWi_VBA(ByRef errMsg As String) As Boolean
    End Function

    Public Sub OpenTmp(ByVal rtId As String, ByVal rtName As String)
    End Sub

    Public Sub TmpNew(ByVal classId As Integer)
    End Sub

    Public Function TmpIsOpen(ByVal rtId As String) As String
        Return ""
    End Function

    Public Sub SetActivateBookByRtId(ByVal rtId As String)
    End Sub

    Public Function CheckBookOpen() As Boolean
    End Function

    Public ReadOnly Property EsBookCount As Integer
        Get
        End Get
    End Property

    Public ReadOnly Property HasShowDialog As Boolean
        Get
        End Get
    End Property

    Public Function FileInBooks(ByVal fullName As String) As Boolean
    End Function

    Public Function IsNotCaseBook(ByVal fullName As String) As Boolean
    End Function

    Public Function GetState(ByRef bookType As Integer, ByRef isReadOnly As Boolean) As Boolean
    End Function

    Public Function GetLockState() As Boolean
    End Function

    Public Sub OnWorkbookActivate(ByVal fullName As String, ByVal name As String)
    End Sub

    Public Sub OnSheetActivate(ByVal sheetId As Integer)
    End Sub

    Public Sub OnClose(ByVal fullName As String)
    End Sub

    Public Sub AfterClose(ByVal fullName As String)
    End Sub

    Public Sub CloseNonModalWnd(ByVal fullName As String)
    End Sub
End Class
