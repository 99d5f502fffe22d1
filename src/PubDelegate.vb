''' <summary>
''' Delegates shared by the add-in's asynchronous calls.
''' </summary>
Public Module PubDelegate

    Public Delegate Sub ArgCallback(Of T)(ByVal arg As T)

    ''' <summary>
    ''' Hands on an update of a shared case: case id, update number and update stack.
    ''' </summary>
    Public Delegate Sub UpdateStackHandler(Of T1, T2, T3)(ByVal arg1 As T1, ByVal arg2 As T2, ByVal arg3 As T3)

End Module
