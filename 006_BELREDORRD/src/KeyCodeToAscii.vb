Imports System.Runtime.InteropServices
Public Class KeyCodeToAscii

    <DllImport("User32.dll", EntryPoint:="ToAscii")> _
    Public Shared Function ToAscii(ByVal uVirtKey As Integer, ByVal uScanCode As Integer, ByVal lpbKeyState() As Byte, ByVal lpChar() As Byte, ByVal uFlags As Integer) As Integer
    End Function

    <DllImport("User32.dll", EntryPoint:="GetKeyboardState")> _
    Public Shared Function GetKeyboardState(ByVal pbKeyState() As Byte) As Integer
    End Function

    ''' <summary>
    ''' Returns the character for the key under the current shift and lock state, or 0 when ToAscii
    ''' does not yield exactly one character.
    ''' </summary>
    Public Shared Function GetAsciiCharacter(ByVal uVirtKey As Integer) As Integer

        Dim k(255) As Byte
        Call GetKeyboardState(k)
        ' Two bytes because ToAscii can write two characters, as after a dead key.
        Dim s(1) As Byte

        If ToAscii(uVirtKey, 0, k, s, 0) = 1 Then
            Return Convert.ToInt32(Convert.ToChar(s(0)))
        Else
            Dim c As Char = Nothing
            Return Convert.ToInt32(c)
        End If
    End Function


End Class
