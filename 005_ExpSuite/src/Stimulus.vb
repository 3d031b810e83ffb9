Option Strict Off
Option Explicit On

''' <summary>Stimulus generation of this experiment.</summary>
Module Stimulus
    ''' <summary>Set when the run has to wait after a break.</summary>
    Public gblnWaitAfterBreak As Boolean

    Public Function CreateStimulus(ByVal lRow As Integer, ByVal lOrd As Integer, ByRef szLeft As String, ByRef szRight As String, ByVal lOrd2 As Integer) As String
        Return "CreateStimulus: not implemented yet."
    End Function
End Module
