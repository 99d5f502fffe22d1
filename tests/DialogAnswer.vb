Imports System.Windows.Forms

''' <summary>
''' Answers the dialogs a job opens, as a user would: waits for the job's first open form, hands it to
''' read, then closes it.
''' </summary>
Friend Module DialogAnswer

    Friend Sub Run(ByVal job As Action, ByVal read As Action(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               If Application.OpenForms.Count = 0 Then Return
                               t.Stop()
                               Dim f As Form = Application.OpenForms(0)
                               read(f)
                               f.Close()
                           End Sub
        t.Start()
        job()
        t.Dispose()
    End Sub

End Module
