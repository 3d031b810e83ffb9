Option Strict Off
Option Explicit On

''' <summary>
''' Results of the speech test: the SRT of an adaptive track and the entries of the result list
''' ("Plot Staircase", "(Re)Calc SRT").
''' </summary>
Module Result
    ''' <summary>
    ''' Writes the SRT of row lRow: the mean target level (T AMPS entry of the trial) at the trials where
    ''' OnStartExperiment counted a turnaround; "" when the track has none.
    ''' </summary>
    Public Sub CalcSRT(ByVal lRow As Integer)
        Dim adLevel() As Double = Levels(lRow, "T AMPS")
        Dim alTurn As List(Of Integer) = Turnarounds(lRow).FindAll(Function(lX) lX < adLevel.Length)

        If alTurn.Count = 0 Then
            ItemList.Item(lRow, "SRT") = ""
        Else
            ItemList.Item(lRow, "SRT") = TStr(Math.Round(alTurn.Average(Function(lX) adLevel(lX)), 2))
        End If
    End Sub

    ''' <summary>The entries of column szCol of row lRow as numbers, one per trial.</summary>
    Private Function Levels(ByVal lRow As Integer, ByVal szCol As String) As Double()
        Dim szCell As String = Trim(ItemList.Item(lRow, szCol))
        If Len(szCell) = 0 Then Return New Double() {}
        Return Split(szCell, " ").Select(Function(szX) Val(szX)).ToArray()
    End Function

    ''' <summary>
    ''' The trials (0-based) of row lRow at which a turnaround was counted: the proportion of correct
    ''' words (CORRECT entry / words tested) crosses 0.5 against the previous trial: below it after at
    ''' or above, above it after at or below, or at it after not at it. The words tested are 4 for
    ''' "2 3 4 5" or an empty condition, else the entries of RESPONSE CONDITION.
    ''' </summary>
    Private Function Turnarounds(ByVal lRow As Integer) As List(Of Integer)
        Dim adCorrect() As Double = Levels(lRow, "CORRECT")
        Dim szCond As String = Trim(ItemList.Item(lRow, "RESPONSE CONDITION"))
        Dim lWords As Integer = 4
        Dim dP, dC As Double
        Dim alTurn As New List(Of Integer)

        If szCond <> "" And szCond <> "2 3 4 5" Then lWords = UBound(Split(szCond, " ")) + 1
        For lX As Integer = 1 To adCorrect.Length - 1
            dP = adCorrect(lX - 1) / lWords
            dC = adCorrect(lX) / lWords
            If (dC < 0.5 And dP >= 0.5) Or (dC > 0.5 And dP <= 0.5) Or (dC = 0.5 And dP <> 0.5) Then alTurn.Add(lX)
        Next
        Return alTurn
    End Function

    ''' <summary>
    ''' Result list entry "Plot Staircase": plots the levels of the current item per trial (target and
    ''' maskers) with its turnarounds marked. Returns "" or an error text.
    ''' </summary>
    Public Function PlotStaircase() As String
        Dim lRow As Integer = ItemList.ItemIndex
        Dim adLevel() As Double
        Dim alTurn As List(Of Integer)
        Dim frm As frmPlot

        If lRow < 0 Or lRow >= ItemList.ItemCount Then Return "No item selected."
        adLevel = Levels(lRow, "T AMPS")
        If adLevel.Length = 0 Then Return "Item " & TStr(lRow + 1) & " has no staircase yet."
        frm = frmPlot.NewPlot("Staircase of item " & TStr(lRow + 1), "Trial", "Level (dB)")
        For Each szSig As String In New String() {"T", "M1", "M2"}
            Dim adY() As Double = Levels(lRow, szSig & " AMPS")
            If adY.Length > 0 Then frm.AddSeries(szSig, Enumerable.Range(1, adY.Length).Select(Function(lX) CDbl(lX)).ToArray(), adY)
        Next
        alTurn = Turnarounds(lRow).FindAll(Function(lX) lX < adLevel.Length)
        frm.AddSeries("Turnarounds", alTurn.Select(Function(lX) CDbl(lX + 1)).ToArray(), alTurn.Select(Function(lX) adLevel(lX)).ToArray(), True)
        frm.Show()
        Return ""
    End Function

    ''' <summary>
    ''' Result list entry "(Re)Calc SRT": calculates the SRT of every finished item again (adaptive
    ''' types). Returns "" or an error text.
    ''' </summary>
    Public Function ReCalcSRT() As String
        Dim lN As Integer
        If INISettings.glExpType > 1 Then Return "The SRT is calculated in the adaptive experiment types only."
        For lRow As Integer = 0 To ItemList.ItemCount - 1
            If ItemList.ItemStatus(lRow) = clsItemList.Status.FinishedOK Then
                CalcSRT(lRow)
                lN += 1
            End If
        Next
        frmMain.SetStatus("SRT calculated for " & TStr(lN) & " items.")
        Return ""
    End Function
End Module
