Option Strict Off
Option Explicit On

''' <summary>Human user interface devices: the gamepad, read through the Windows joystick API.</summary>
Module HUI
    Public Function IsModeEnabled(ByRef szError As String) As Integer
        Return 0
    End Function
End Module
