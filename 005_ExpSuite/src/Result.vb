Option Strict Off
Option Explicit On

''' <summary>Results of this experiment: the threshold of an item and the entries of the result list.</summary>
Module Result
    ''' <summary>Track column of each experiment type (pitch, ITD, level) and its axis label.</summary>
    Private ReadOnly aszTrack() As String = {"T_diff", "T_ITD", "LevDiff"}
    Private ReadOnly aszTrackLabel() As String = {"T_diff (Weber fraction)", "T_ITD (µs)", "LevDiff (dB)"}

    ''' <summary>Number of draws of "Test Randomizer".</summary>
    Private Const RANDOMIZER_DRAWS As Integer = 1000

    ''' <summary>
    ''' Writes Thr, the geometric mean, and Std, the geometric standard deviation (exp of the sample standard
    ''' deviation of the logarithms), of the last "ReversalsCounted" (constant 4) entries of ReversalVec of row
    ''' lRow (all entries when there are fewer). Both stay empty when there is no entry or one is not positive.
    ''' </summary>
    Public Sub CalcGeoMeanStd(ByVal lRow As Integer)
        Dim asz() As String = Split(Trim(ItemList.Item(lRow, "ReversalVec")), " ")
        Dim lN As Integer = Math.Min(CInt(Val(INISettings.gconstExp(4).varValue)), If(asz(0) = "", 0, asz.Length))
        ItemList.Item(lRow, "Thr") = ""
        ItemList.Item(lRow, "Std") = ""
        If lN < 1 Then Exit Sub
        Dim dThr, dStd As Double
        If Not GeoMeanStd(asz.Skip(asz.Length - lN).Select(Function(sz) Val(sz)).ToArray(), dThr, dStd) Then Exit Sub
        ItemList.Item(lRow, "Thr") = TStr(Math.Round(dThr, 5))
        ItemList.Item(lRow, "Std") = TStr(Math.Round(dStd, 5))
    End Sub

    ''' <summary>"Re-Calc THR &amp; Std": recalculates Thr and Std of every finished item (finished OK, or with MaxReversals reversals).</summary>
    Public Function ReCalcTHRStd() As String
        Dim szFailed As String = ""
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            Dim szRev As String = Trim(ItemList.Item(lRow, "ReversalVec"))
            If ItemList.ItemStatus(lRow) = clsItemList.Status.FinishedOK Or
               (szRev <> "" AndAlso Split(szRev, " ").Length >= Val(INISettings.gconstExp(3).varValue)) Then
                CalcGeoMeanStd(lRow)
                If ItemList.Item(lRow, "Thr") = "" Then szFailed &= " " & TStr(lRow + 1)
            End If
        Next
        If szFailed <> "" Then Return "Re-Calc THR & Std: no threshold (ReversalVec empty or not positive) for item(s)" & szFailed & "."
        frmMain.SetStatus("Thr and Std recalculated.")
        Return ""
    End Function

    ''' <summary>"Plot Staircase": the track of the selected item, trial by trial, with its reversals marked.</summary>
    Public Function PlotStaircase() As String
        Dim lRow As Integer = ItemList.ItemIndex
        Dim lType As Integer = INISettings.glExpType
        Dim szTrack As String = Trim(ItemList.Item(lRow, aszTrack(lType)))
        If szTrack = "" Then Return "Plot Staircase: item " & TStr(lRow + 1) & " has no " & aszTrack(lType) & " track."
        Dim adY() As Double = Split(szTrack, " ").Select(Function(sz) Val(sz)).ToArray()
        Dim adX() As Double = Enumerable.Range(1, adY.Length).Select(Function(l) CDbl(l)).ToArray()
        ' A reversal is an answer after the familiarization trials whose correctness differs from the one before.
        Dim aszCorrect() As String = Split(Trim(ItemList.Item(lRow, "Correct")), " ")
        Dim lFam As Integer = CInt(Val(INISettings.gconstExp(19).varValue))
        Dim adRX As New List(Of Double), adRY As New List(Of Double)
        For lX As Integer = Math.Max(1, lFam + 1) To Math.Min(aszCorrect.Length, adY.Length) - 1
            If aszCorrect(lX) <> aszCorrect(lX - 1) Then
                adRX.Add(lX + 1)
                adRY.Add(adY(lX))
            End If
        Next
        Dim frm As frmPlot = frmPlot.NewPlot("Staircase of item " & TStr(lRow + 1), "Trial", aszTrackLabel(lType))
        frm.AddSeries(aszTrack(lType), adX, adY)
        frm.AddSeries("Reversals", adRX.ToArray, adRY.ToArray, True)
        frm.Show()
        Return ""
    End Function

    ''' <summary>"Show Results": Thr and Std of every item.</summary>
    Public Function ShowResults() As String
        If ItemList.ItemCount = 0 Then Return "Show Results: the item list is empty."
        Dim sb As New Text.StringBuilder
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            sb.AppendLine("Item " & TStr(lRow + 1) & ": Thr = " & ItemList.Item(lRow, "Thr") & ", Std = " & ItemList.Item(lRow, "Std"))
        Next
        MsgBox(sb.ToString, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Show Results")
        Return ""
    End Function

    ''' <summary>
    ''' "Test Randomizer": draws the random order of the current experiment type as OnStartExperiment does
    ''' (a new Guid-seeded generator per trial) RANDOMIZER_DRAWS times and shows how often each outcome came.
    ''' </summary>
    Public Function TestRandomizer() As String
        Dim dictCount As New SortedDictionary(Of String, Integer)
        For lX As Integer = 1 To RANDOMIZER_DRAWS
            Dim rndGen As New Random(Guid.NewGuid.GetHashCode)
            Dim szKey As String
            Select Case INISettings.glExpType
                Case 1
                    szKey = "direction " & TStr(If(rndGen.Next(0, 2) = 0, -1, 1))
                Case 2
                    szKey = "ord_t " & TStr(If(rndGen.NextDouble > 0.5, 2, 1)) & ", ord_m " & TStr(If(rndGen.NextDouble > 0.5, 2, 1))
                Case Else
                    szKey = "ord " & TStr(If(rndGen.NextDouble > 0.5, 2, 1))
            End Select
            dictCount(szKey) = If(dictCount.ContainsKey(szKey), dictCount(szKey), 0) + 1
        Next
        Dim szText As String = TStr(RANDOMIZER_DRAWS) & " draws, " & gszExpTypeNames(INISettings.glExpType) & ":"
        For Each kv In dictCount
            szText &= vbCrLf & kv.Key & ": " & TStr(kv.Value)
        Next
        MsgBox(szText, MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "Test Randomizer")
        Return ""
    End Function
End Module
