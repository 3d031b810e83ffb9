Option Strict Off
Option Explicit On

''' <summary>Results of this experiment: threshold and spread of the adaptive items, and the entries of the result list.</summary>
Module Result
    ''' <summary>
    ''' Writes "Thr" and "Std" of row lRow from the last "ReversalsCounted" reversals of "ReversalVec" (all of
    ''' them when there are fewer): the steps are geometric, so Thr is their geometric mean and Std their
    ''' geometric standard deviation (a factor). Returns "" or an error text.
    ''' </summary>
    Public Function CalcThrStdForItem(ByVal lRow As Integer) As String
        Dim asz() As String = Split(Trim(ItemList.Item(lRow, "ReversalVec")), " ")
        If Len(asz(0)) = 0 Then Return "Item " & TStr(lRow + 1) & " has no reversals."
        Dim lN As Integer = Math.Min(asz.Length, Math.Max(1, CInt(Val(ConstantValue("ReversalsCounted")))))
        Dim dThr, dStd As Double
        If Not GeoMeanStd(asz.Skip(asz.Length - lN).Select(Function(sz) Val(sz)).ToArray(), dThr, dStd) Then Return "Item " & TStr(lRow + 1) & ": the reversals must be positive."
        ItemList.Item(lRow, "Thr") = TStr(Math.Round(dThr, 4))
        ItemList.Item(lRow, "Std") = TStr(Math.Round(dStd, 4))
        Return ""
    End Function

    ''' <summary>"Re-Calc Thr &amp; Std": recalculates Thr and Std of every item that has reversals. Returns "" or the errors.</summary>
    Public Function ReCalcThrStd() As String
        Dim szErr As String = ""
        Dim lDone As Integer = 0
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            If Len(Trim(ItemList.Item(lRow, "ReversalVec"))) Then
                Dim szRet As String = CalcThrStdForItem(lRow)
                If Len(szRet) Then szErr &= szRet & vbCrLf Else lDone += 1
            End If
        Next
        If lDone = 0 And Len(szErr) = 0 Then Return "No item has reversals."
        frmMain.SetStatus("Thr & Std recalculated for " & TStr(lDone) & " items.")
        Return szErr
    End Function

    ''' <summary>
    ''' "Plot Staircase": plots the track of the selected item (Delta ITD or Delta F0 per trial) with its
    ''' reversals and, when calculated, its threshold. Returns "" or an error text.
    ''' </summary>
    Public Function PlotStaircase() As String
        Dim lRow As Integer = ItemList.ItemIndex
        Dim blnITD As Boolean = INISettings.glExpType Mod 2 = 0
        Dim szCol As String = If(blnITD, "Delta ITD", "Delta F0")
        Dim adY() As Double = Split(Trim(ItemList.Item(lRow, szCol)), " ").Where(Function(sz) Len(sz) > 0).Select(Function(sz) Val(sz)).ToArray()
        If adY.Length = 0 Then Return "Item " & TStr(lRow + 1) & " has no " & szCol & " track."
        Dim adX() As Double = Enumerable.Range(1, adY.Length).Select(Function(l) CDbl(l)).ToArray()
        Dim frm As frmPlot = frmPlot.NewPlot("Staircase of item " & TStr(lRow + 1), "Trial", szCol & If(blnITD, " (us)", " (cent)"))
        frm.AddSeries(szCol, adX, adY)
        ' A reversal is logged at trial t when its answer's correctness differs from trial t-1's.
        Dim asz() As String = Split(Trim(ItemList.Item(lRow, "Correct")), " ")
        Dim alRev As New List(Of Integer)
        For lX As Integer = 1 To Math.Min(asz.Length, adY.Length) - 1
            If asz(lX) <> asz(lX - 1) Then alRev.Add(lX)
        Next
        frm.AddSeries("Reversals", alRev.Select(Function(l) adX(l)).ToArray(), alRev.Select(Function(l) adY(l)).ToArray(), True)
        Dim szThr As String = ItemList.Item(lRow, "Thr")
        If Len(szThr) Then frm.AddSeries("Thr", {1.0, CDbl(adY.Length)}, {Val(szThr), Val(szThr)})
        frm.Show()
        Return ""
    End Function
End Module
