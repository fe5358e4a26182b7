' Reads and changes the Caps, Num and Scroll Lock toggle states through user32. SetState checks
' the state with IsOn and sends one key press and release only when a change is needed. It then
' waits and reads the state again to report success.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>Windows toggle-lock state for Caps, Num, and Scroll Lock.</summary>
Friend NotInheritable Class KeyboardLocks
    Private Const KeyEventExtended As UInteger = &H1UI
    Private Const KeyEventKeyUp As UInteger = &H2UI

    <DllImport("user32.dll", EntryPoint:="GetKeyState", SetLastError:=True)>
    Private Shared Function GetKeyState(virtualKey As Integer) As Short
    End Function

    <DllImport("user32.dll", EntryPoint:="keybd_event", SetLastError:=True)>
    Private Shared Sub keybd_event(virtualKey As Byte,
                                   scanCode As Byte,
                                   flags As UInteger,
                                   extraInfo As UIntPtr)
    End Sub

    Public Shared Function IsOn(key As KeyboardLock) As Boolean
        ' The low-order bit of GetKeyState is the toggle state, so 1 means the lock is on.
        Return (GetKeyState(key) And 1) <> 0
    End Function

    Public Shared Function SetState(key As KeyboardLock,
                                    enabled As Boolean) As Boolean
        If IsOn(key) = enabled Then Return True
        ' Num and Scroll Lock are sent with the extended-key flag, Caps Lock without it.
        Dim extended As UInteger = If(key = KeyboardLock.CapsLock, 0UI, KeyEventExtended)
        keybd_event(CByte(key), 0, extended, UIntPtr.Zero)
        keybd_event(CByte(key), 0, extended Or KeyEventKeyUp, UIntPtr.Zero)
        ' Gives the synthesized keys time to take effect before the state is read back.
        Thread.Sleep(80)
        Return IsOn(key) = enabled
    End Function
End Class

Friend Enum KeyboardLock
    CapsLock = 20
    NumLock = 144
    ScrollLock = 145
End Enum
