Option Strict Off
Option Explicit On

''' <summary>Callbacks of the settings form for this experiment.</summary>
Module EventsSettings
    ''' <summary>When the form loads: the strategy variable is editable as the current output device needs it.</summary>
    Public Sub OnLoad()
        SetStrategyVariable(INISettings.gStimOutput)
    End Sub

    ''' <summary>Nothing here depends on the type before it is applied (see OnSet).</summary>
    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
    End Sub

    ''' <summary>
    ''' After OK: the item list gets the columns the applied type writes. Types 1 and 3 place the sources by
    ''' their ITD columns instead of the azimuths; the constant types 2 and 3 keep fixed levels ("T Amp",
    ''' "M1 Amp", "M2 Amp") and one response per item ("Response").
    ''' </summary>
    Public Sub OnSet()
        Dim lFlags As clsItemList.ItemListFlags = clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifVectorized
        If INISettings.glExpType = 1 Or INISettings.glExpType = 3 Then
            For Each szCol As String In {"T ITD", "M1 ITD", "M2 ITD"}
                If ItemList.ColIndex(szCol) < 0 Then ItemList.AddCol(szCol, lFlags)
            Next
        End If
        If INISettings.glExpType = 2 Or INISettings.glExpType = 3 Then
            For Each szCol As String In {"T Amp", "M1 Amp", "M2 Amp"}
                If ItemList.ColIndex(szCol) < 0 Then ItemList.AddCol(szCol, clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifAmp, "dB", -120, 120)
            Next
            If ItemList.ColIndex("Response") < 0 Then ItemList.AddCol("Response", clsItemList.ItemListFlags.ifInteger)
        End If
    End Sub

    ''' <summary>
    ''' A new output device: the electric and vocoder modes need the stimulation strategies (variable 9) and a
    ''' restart of the CI mode before the next electric stimulus, as OnConnect sets it; acoustic modes need neither.
    ''' </summary>
    Public Sub OnOutputDeviceChange(ByVal lOld As Integer, ByVal lNew As Integer)
        If lOld = lNew Then Exit Sub
        bRestartCImode = SetStrategyVariable(lNew)
    End Sub

    ''' <summary>Enables the strategy variable for the electric and vocoder modes, disables it otherwise; returns whether enabled.</summary>
    Private Function SetStrategyVariable(ByVal lOutput As Integer) As Boolean
        Select Case lOutput
            Case STIM.GENMODE.genElectricalRIB, STIM.GENMODE.genElectricalNIC, STIM.GENMODE.genElectricalRIB2, STIM.GENMODE.genVocoder
                INISettings.gvarExp(9).Flags = INISettings.gvarExp(9).Flags And Not VariableFlags.vfDisabled
                Return True
        End Select
        INISettings.gvarExp(9).Flags = INISettings.gvarExp(9).Flags Or VariableFlags.vfDisabled
        Return False
    End Function
End Module
