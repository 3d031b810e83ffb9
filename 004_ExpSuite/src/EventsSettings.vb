Option Strict Off
Option Explicit On

''' <summary>Callbacks of the settings form for this experiment.</summary>
Module EventsSettings
    Public Sub OnLoad()
    End Sub

    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
    End Sub

    Public Sub OnSet()
    End Sub

    Public Sub OnOutputDeviceChange(ByVal lOld As Integer, ByVal lNew As Integer)
    End Sub
End Module
