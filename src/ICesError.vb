' Contract for an error value that exposes its code, description, origin, type, location and
' method as read-only properties, with IsOk and HasError giving a quick pass or fail test.
Imports System.ComponentModel

Public Interface ICesError
    ReadOnly Property ErrNumber() As Integer
    ''' <summary>
    ''' 错误详细描述；为了避免和其它现有属性冲突，这里属性名未用Description
    ''' </summary>
    ReadOnly Property ErrDescription() As String
    ReadOnly Property Source() As String
    ReadOnly Property ErrType() As Integer
    ''' <summary>
    ''' 客户端记录错误发生的位置，即文件名与行号；这种位置在客户端才有
    ''' </summary>
    ReadOnly Property ErrLocation() As String
    ReadOnly Property ErrMethodName() As String

    Overloads Function ToString() As String
    Function IsOk() As Boolean
    Function HasError() As Boolean
End Interface
