' Sends keystrokes through Windows Forms SendKeys while undoing any change they cause to NumLock,
' CapsLock or ScrollLock. SendKeysKeepingToggles snapshots the keyboard state and hands the actual
' sending to SendKeysMaybeWait. It then reads the state again, and for each of the three lock keys
' whose state byte differs, it synthesizes one press and release through keybd_event to flip that
' key back. The target only decides whether messages are pumped after sending.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Friend Module KeyboardHelper
    Private Const VK_NUMLOCK As Integer = &H90
    Private Const VK_SCROLL As Integer = &H91
    Private Const VK_CAPITAL As Integer = &H14
    Private Const KEYEVENTF_EXTENDEDKEY As Integer = &H1
    Private Const KEYEVENTF_KEYUP As Integer = &H2
    '
    ' This allows passing the general Windows Keyboard event
    '
    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)

    '
    ' This allows passing the key state from the DLL
    '
    <DllImport("user32.dll", EntryPoint:="GetKeyboardState")>
    Private Function GetKeyboardState(ByVal pbKeyState() As Byte) As Boolean
    End Function


    Public Enum KeySendTarget
        kEnter
        kTab
        kEsc

        '返回功能区获得焦点的选项卡（仅供查询不能更改焦点）
        kActiveRibbonTab
    End Enum
    Public Declare Function MapVirtualKeyA Lib "user32" (ByVal uCode As Integer, ByVal uMapType As Integer) As Integer
    Public Declare Function VkKeyScanA Lib "user32" (ByVal ch As Byte) As Integer
    '
    '
    Public Sub SendKeysKeepingToggles(ByVal target As KeySendTarget, ByVal keys As String, Optional ByVal wait As Object = Nothing)
        Dim oldState As Byte()
        Dim newState As Byte()
        On Error Resume Next
        ' GetKeyboardState fills 256 entries indexed by virtual-key code; New Byte(256) allocates
        ' 257, which is enough.
        oldState = New Byte(256) {}
        newState = New Byte(256) {}
        ' Save the current keyboard state, including the NumLock key in Keystate(144).
        Dim succeeded As Boolean = GetKeyboardState(oldState)
        If wait Is Nothing Then
            SendKeysMaybeWait(target, keys)
        Else '等效于SendKeys keys,wait 模式
            SendKeysMaybeWait(target, keys, CBool(wait))
        End If
        ' Read the keyboard state again after sending the keys.
        succeeded = GetKeyboardState(newState)
        ' The whole state byte is compared, so a difference in the pressed bit also triggers a
        ' flip, not only the toggle bit.
        If oldState(&H90) <> newState(&H90) Then
            ' Flags 1 then 3 mean extended-key down then extended-key up, making one full press
            ' that toggles the lock back.
            keybd_event(&H90, &H45, 1, 0)
            keybd_event(&H90, &H45, 3, 0)
        End If
        If oldState(&H14) <> newState(&H14) Then
            keybd_event(&H14, &H45, 1, 0)
            keybd_event(&H14, &H45, 3, 0)
        End If
        If oldState(&H91) <> newState(&H91) Then
            keybd_event(&H91, &H45, 1, 0)
            keybd_event(&H91, &H45, 3, 0)
        End If
        Return
    End Sub

    Public Sub SendKeysMaybeWait(ByVal target As KeySendTarget, ByVal keys As String, Optional ByVal wait As Object = Nothing)
        ' SendWait blocks until the keys have been processed; Send only queues them.
        If Not (wait Is Nothing) AndAlso CBool(wait) Then
            Windows.Forms.SendKeys.SendWait(keys)
        Else
            Windows.Forms.SendKeys.Send(keys)
        End If
        ' For every target except kActiveRibbonTab, DoEvents lets queued keystrokes be processed
        ' before the caller continues.
        If target <> KeySendTarget.kActiveRibbonTab Then  'There may be some enter other than excel's application window
            System.Windows.Forms.Application.DoEvents()
        End If
    End Sub
End Module
