Option Strict Off
Option Explicit On

''' <summary>Configuration of the ITD / SIPI / rhythm experiment: its types and the stimulus timing.</summary>
Module Config
    ''' <summary>Experiment types (values of INISettings.glExpType); the mono type is the smallest.</summary>
    Public Const gexpITD_Mono_AM_SIPI As Integer = 0
    Public Const gexpITD_Bi_AM_SIPI As Integer = 1
    Public Const gexpRhythm As Integer = 2

    ''' <summary>Stimulus duration, ramps and buffer, in ms.</summary>
    Public gStimDur As Double = 300
    Public gOnRampDur As Double = 10
    Public gOffRampDur As Double = 10
    Public gStimBuffer As Double = 100
End Module
