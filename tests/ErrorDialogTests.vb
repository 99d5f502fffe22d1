Imports System.Windows.Forms
Imports Xunit
Imports ESClient10

Public Class ErrorDialogTests

    <Fact>
    Public Sub ErrorDialogShowsNumberAndDescription()
        Dim detail As String = Nothing
        ' DialogAnswer.Run takes two delegates; the second receives the shown form, and Find with
        ' True also searches nested controls for txtDetail.
        DialogAnswer.Run(Sub() ErrorControl.EchoError(-1, "Sheet1 is missing", "Open case"),
                         Sub(f) detail = f.Controls.Find("txtDetail", True)(0).Text)
        ' Each labelled line, the last one included, ends with CRLF.
        Assert.Equal("错误代码：-1" & vbCrLf & "错误描述：Sheet1 is missing" & vbCrLf, detail)
    End Sub

End Class
