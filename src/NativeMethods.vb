Imports Microsoft.Win32
Imports System.Windows.Forms

''' <summary>
''' The registry and window calls the add-in makes. The Windows functions of the same names are not to
''' be had under Mono: these do the same work with managed code, the registry through
''' Microsoft.Win32.Registry and windows through the program's Windows Forms windows. Registry handles
''' are numbers this class hands out for the keys it opened.
''' </summary>
Friend NotInheritable Class NativeMethods

    Private Const ERROR_SUCCESS As Integer = 0
    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Private Const ERROR_NO_MORE_ITEMS As Integer = 259
    Private Const GWL_STYLE As Integer = -16
    Private Const WS_MAXIMIZE As Integer = &H1000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_MINIMIZE As Integer = &H20000000
    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOMOVE As UInteger = 2

    Friend Shared ReadOnly HKEY_CURRENT_USER As IntPtr = New IntPtr(&H80000001)

    Private Shared ReadOnly s_keys As New Dictionary(Of Integer, RegistryKey)
    Private Shared s_nextKey As Integer = 1

    Friend Enum ShowWindowCommands
        Hide = 0
        Normal = 1
        ShowMinimized = 2
        Maximize = 3
        Show = 5
        Minimize = 6
        Restore = 9
    End Enum

    Private Sub New()
    End Sub

    Private Shared Function KeyOf(ByVal hKey As IntPtr) As RegistryKey
        If hKey = HKEY_CURRENT_USER Then Return Registry.CurrentUser
        Dim key As RegistryKey = Nothing
        s_keys.TryGetValue(hKey.ToInt32(), key)
        Return key
    End Function

    ''' <summary>
    ''' Opens subKey of hKey (for writing when samDesired asks for more than reading) into phkResult.
    ''' </summary>
    Friend Shared Function RegOpenKeyEx(ByVal hKey As IntPtr, ByVal subKey As String, ByVal options As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
        Dim parent As RegistryKey = KeyOf(hKey)
        If parent Is Nothing Then Return ERROR_INVALID_HANDLE
        Dim key As RegistryKey = parent.OpenSubKey(subKey, samDesired <> &H20019)
        If key Is Nothing Then Return ERROR_FILE_NOT_FOUND
        phkResult = s_nextKey
        s_nextKey += 1
        s_keys.Add(phkResult, key)
        Return ERROR_SUCCESS
    End Function

    ''' <summary>
    ''' The name of value number index of the key into lpValueName, its length into lpcValueName;
    ''' ERROR_NO_MORE_ITEMS past the last.
    ''' </summary>
    Friend Shared Function RegEnumValue(ByVal hKey As Integer, ByVal index As Integer, ByVal lpValueName As Text.StringBuilder, ByRef lpcValueName As Integer, ByVal reserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
        Dim key As RegistryKey = KeyOf(New IntPtr(hKey))
        If key Is Nothing Then Return ERROR_INVALID_HANDLE
        Dim names As String() = key.GetValueNames()
        If index < 0 OrElse index >= names.Length Then Return ERROR_NO_MORE_ITEMS
        lpValueName.Length = 0
        lpValueName.Append(names(index))
        lpcValueName = names(index).Length
        Return ERROR_SUCCESS
    End Function

    Friend Shared Function RegDeleteValue(ByVal hKey As IntPtr, ByVal valueName As String) As Integer
        Dim key As RegistryKey = KeyOf(hKey)
        If key Is Nothing Then Return ERROR_INVALID_HANDLE
        If key.GetValue(valueName) Is Nothing Then Return ERROR_FILE_NOT_FOUND
        key.DeleteValue(valueName)
        Return ERROR_SUCCESS
    End Function

    Private Shared Function FormOf(ByVal hWnd As IntPtr) As Form
        Return TryCast(Control.FromHandle(hWnd), Form)
    End Function

    ''' <summary>
    ''' The active form of this program, IntPtr.Zero when none is active.
    ''' </summary>
    Friend Shared Function GetForegroundWindow() As IntPtr
        Dim f As Form = Form.ActiveForm
        If f Is Nothing Then Return IntPtr.Zero
        Return f.Handle
    End Function

    ''' <summary>
    ''' For GWL_STYLE, the visible, minimized and maximized bits of the form; 0 otherwise.
    ''' </summary>
    Friend Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
        Dim f As Form = FormOf(hWnd)
        If f Is Nothing OrElse nIndex <> GWL_STYLE Then Return 0
        Dim style As Integer = 0
        If f.Visible Then style = style Or WS_VISIBLE
        If f.WindowState = FormWindowState.Minimized Then style = style Or WS_MINIMIZE
        If f.WindowState = FormWindowState.Maximized Then style = style Or WS_MAXIMIZE
        Return style
    End Function

    Friend Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As ShowWindowCommands) As Boolean
        Dim f As Form = FormOf(hWnd)
        If f Is Nothing Then Return False
        Dim wasVisible As Boolean = f.Visible
        Select Case nCmdShow
            Case ShowWindowCommands.Hide : f.Hide()
            Case ShowWindowCommands.Minimize, ShowWindowCommands.ShowMinimized : f.WindowState = FormWindowState.Minimized
            Case ShowWindowCommands.Maximize : f.WindowState = FormWindowState.Maximized
            Case ShowWindowCommands.Normal, ShowWindowCommands.Restore : f.WindowState = FormWindowState.Normal : f.Show()
            Case Else : f.Show()
        End Select
        Return wasVisible
    End Function

    ''' <summary>
    ''' hWndInsertAfter -1 makes the form topmost, -2 not topmost; the position and size change unless
    ''' uFlags holds SWP_NOMOVE or SWP_NOSIZE.
    ''' </summary>
    Friend Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
        Dim f As Form = FormOf(hWnd)
        If f Is Nothing Then Return False
        If hWndInsertAfter = New IntPtr(-1) Then f.TopMost = True
        If hWndInsertAfter = New IntPtr(-2) Then f.TopMost = False
        If (uFlags And SWP_NOMOVE) = 0 Then f.Location = New Drawing.Point(x, y)
        If (uFlags And SWP_NOSIZE) = 0 Then f.Size = New Drawing.Size(cx, cy)
        Return True
    End Function

    Friend Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
        Dim f As Form = FormOf(hWnd)
        If f Is Nothing Then Return False
        f.Activate()
        Return True
    End Function

End Class
