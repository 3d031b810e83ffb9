Option Strict Off
Option Explicit On

''' <summary>Callbacks of the settings form for this experiment.</summary>
Module EventsSettings
    ''' <summary>Nothing to prepare when the form loads.</summary>
    Public Sub OnLoad()
    End Sub

    ''' <summary>Nothing here depends on the type before it is applied (see OnSet).</summary>
    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
    End Sub

    ''' <summary>After OK: nothing more to do; OnLoad declares the columns of every type.</summary>
    Public Sub OnSet()
    End Sub

    ''' <summary>
    ''' A new output device: the electric and vocoder modes need a restart of the CI mode before the next
    ''' electric stimulus, as OnConnect sets it; the acoustic modes do not.
    ''' </summary>
    Public Sub OnOutputDeviceChange(ByVal lOld As Integer, ByVal lNew As Integer)
        If lOld = lNew Then Exit Sub
        bRestartCImode = lNew >= STIM.GENMODE.genElectricalRIB
    End Sub
End Module
