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

    ''' <summary>
    ''' After OK: the item list gets the columns the applied type writes. The F0 types (1, 3) track "Delta F0";
    ''' the adaptive types (2, 3) start from "Start Value Delta ITD/F0" and record "ReversalVec", "Thr" and "Std".
    ''' </summary>
    Public Sub OnSet()
        Dim szParam As String = IIf(INISettings.glExpType = 1 Or INISettings.glExpType = 3, "F0", "ITD")
        If ItemList.ColIndex("Delta " & szParam) < 0 Then ItemList.AddCol("Delta " & szParam, clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked + clsItemList.ItemListFlags.ifHidden)
        If INISettings.glExpType < 2 Then Exit Sub
        If ItemList.ColIndex("Start Value Delta " & szParam) < 0 Then ItemList.AddCol("Start Value Delta " & szParam, clsItemList.ItemListFlags.ifDouble + clsItemList.ItemListFlags.ifDefaultChecked)
        If ItemList.ColIndex("ReversalVec") < 0 Then ItemList.AddCol("ReversalVec", clsItemList.ItemListFlags.ifRecording + clsItemList.ItemListFlags.ifHidden)
        For Each szCol As String In {"Thr", "Std"}
            If ItemList.ColIndex(szCol) < 0 Then ItemList.AddCol(szCol, clsItemList.ItemListFlags.ifNumeric)
        Next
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
