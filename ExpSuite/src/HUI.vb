Option Strict Off
Option Explicit On

''' <summary>Human user interface devices: the gamepad, read through the Windows joystick API (winmm).</summary>
Module HUI
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> Private Structure JOYINFOEX
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwXpos As Integer
        Public dwYpos As Integer
        Public dwZpos As Integer
        Public dwRpos As Integer
        Public dwUpos As Integer
        Public dwVpos As Integer
        Public dwButtons As Integer
        Public dwButtonNumber As Integer
        Public dwPOV As Integer
        Public dwReserved1 As Integer
        Public dwReserved2 As Integer
    End Structure

    Private Const JOY_RETURNALL As Integer = &HFF
    Private Const JOYSTICKID1 As Integer = 0

    Private Declare Function joyGetPosEx Lib "winmm.dll" (ByVal uJoyID As Integer, ByRef pji As JOYINFOEX) As Integer

    ''' <summary>Set once the joystick API itself is missing: no gamepad is asked again.</summary>
    Private mszNoApi As String = ""

    ''' <summary>Reads the first gamepad. False, with the reason in szError, where none answers.</summary>
    Private Function ReadPad(ByRef ji As JOYINFOEX, ByRef szError As String) As Boolean
        If Len(mszNoApi) Then
            szError = mszNoApi
            Return False
        End If
        ji.dwSize = Runtime.InteropServices.Marshal.SizeOf(GetType(JOYINFOEX))
        ji.dwFlags = JOY_RETURNALL
        Try
            Dim lRet As Integer = joyGetPosEx(JOYSTICKID1, ji)
            If lRet = 0 Then Return True
            szError = "No gamepad answers (joystick error " & TStr(lRet) & ")."
        Catch ex As Exception When TypeOf ex Is DllNotFoundException Or TypeOf ex Is EntryPointNotFoundException
            mszNoApi = "No gamepad: the Windows joystick API (winmm.dll) is missing on this machine."
            szError = mszNoApi
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 1 when the gamepad's MODE is on: MODE moves the direction pad onto the X/Y axes, which then stand
    ''' more than a quarter of their range off centre. 0 otherwise; where no gamepad answers, 0 and the
    ''' reason in szError.
    ''' </summary>
    Public Function IsModeEnabled(ByRef szError As String) As Integer
        Dim ji As JOYINFOEX
        If Not ReadPad(ji, szError) Then Return 0
        Return If(Math.Abs(ji.dwXpos - 32767) > 16384 Or Math.Abs(ji.dwYpos - 32767) > 16384, 1, 0)
    End Function

    ''' <summary>The buttons the gamepad holds now (bit n = button n); False where no gamepad answers.</summary>
    Friend Function GetButtons(ByRef lButtons As Integer) As Boolean
        Dim ji As JOYINFOEX
        If Not ReadPad(ji, "") Then Return False
        lButtons = ji.dwButtons
        Return True
    End Function
End Module
