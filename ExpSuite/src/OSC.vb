Option Strict Off
Option Explicit On

''' <summary>OSC 1.0 messages (address, type tags, int32, float32, string) for the output server.</summary>
Module OSC
    ''' <summary>Splits the first element off the address szCmd into szBase; szCmd keeps the rest.</summary>
    Public Sub SeparateCommand(ByRef szCmd As String, ByRef szBase As String)
    End Sub
End Module
