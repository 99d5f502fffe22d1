' Stands in for ES2012.exe, the product's main client. The add-in starts it from its own folder to log in
' (EsXlAddInHost.LaunchLoginProcess) with the command line 1 "<workbook>" and, for an automatic login,
' "<id>" <model type> "<address>" "<database>" "<user>". Its login screen is not part of this stand-in: it says
' what it was asked. The session it would hand back comes through connectBase (see connectBase.vb).
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 OrElse args(0) <> "1" Then
            Console.WriteLine("ES2012: not started by the add-in: " & String.Join(" ", args))
            Return 1
        End If
        Console.WriteLine("ES2012: asked to log in for the workbook """ & args(1) & """")
        If args.Length >= 7 Then
            Console.WriteLine("ES2012: automatic login: id """ & args(2) & """, model type " & args(3) & ", address """ & args(4) &
                              """, database """ & args(5) & """, user """ & args(6) & """")
        End If
        Return 0
    End Function
End Module
