''' <summary>
''' Lets a window handle, such as Excel's, own a Windows Forms dialog.
''' </summary>
Public Class WindowWrapper
    Implements System.Windows.Forms.IWin32Window

    Private ReadOnly m_hwnd As IntPtr

    Public Sub New(ByVal handle As IntPtr)
        m_hwnd = handle
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return m_hwnd
        End Get
    End Property

End Class
