Option Strict Off
Option Explicit On

''' <summary>Output of the stimuli through the audio output server, and the trigger box.</summary>
Module Output
    ''' <summary>Connects to the output server: asks for its status; its answer calls Events.OnConnect. Returns "" or an error text.</summary>
    Public Function Connect() As String
        Return ""
    End Function

    ''' <summary>Disconnects from the output server.</summary>
    Public Sub Disconnect()
    End Sub

    Public Sub Send(ByVal szCmd As String, ByVal ParamArray varArgs() As Object)
    End Sub

    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, Optional ByVal lX1 As Integer = 0, Optional ByVal lX2 As Integer = 0) As String
        Return ""
    End Function

    Public Function StartStimulation(Optional ByVal blnX As Boolean = False) As String
        Return ""
    End Function

    Public Function WaitForReady(ByVal lTimeOut As Integer, Optional ByVal lX As Integer = 0) As String
        Return ""
    End Function

    Public Function GetStimulusDuration(ByVal szFile As String, Optional ByRef lSignalDuration As Integer = 0) As Integer
        Return -1
    End Function

    Public Sub SendToTriggerbox(ByVal lCode As Integer)
    End Sub

    ''' <summary>Plays the error sound where the machine has one.</summary>
    Public Sub PlayWaveOnError()
    End Sub
End Module
