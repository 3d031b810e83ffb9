Option Strict Off
Option Explicit On

''' <summary>Stimulus generation of this experiment.</summary>
Module Stimulus
    Public bRestartSofa As Boolean
    Public bRestartCImode As Boolean

    Public Function FillRandomSounds(ByVal lRow As Integer) As String
        Return "FillRandomSounds: not implemented yet."
    End Function

    Public Sub CreateStimulus(ByVal lRow As Integer, ByRef szOut0 As String, ByRef szOut1 As String, ByRef dScale As Double, ByRef szError As String)
        szError = "CreateStimulus: not implemented yet."
    End Sub
End Module
