Partial Public Class ESXlMain

    Public Sub ButonClick(ByVal menuPara As Integer, ByVal op As String, ByVal n As Integer)
    End Sub
End Class
