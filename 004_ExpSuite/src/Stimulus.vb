Option Strict Off
Option Explicit On

''' <summary>Stimulus generation of this experiment.</summary>
Module Stimulus
    Public bRestartSofa As Boolean
    Public bReloadStim As Boolean
    Public bRestartCImode As Boolean
    ''' <summary>Number of reversals that ends an adaptive item (the "MaxReversals" constant).</summary>
    Public glNta As Integer

    Public Function CreateStimulus(ByVal lRow As Integer, ByRef szL1 As String, ByRef szR1 As String, ByRef szL2 As String, ByRef szR2 As String, ByRef sAmp As Single, ByRef szErr As String) As String
        Return "CreateStimulus: not implemented yet."
    End Function
End Module
